namespace cfdiEltavoCancelacion.wcfAceptacionRechazo {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="wcfAceptacionRechazo.IAceptacionRechazo")]
    public interface IAceptacionRechazo {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAceptacionRechazo/Prueba", ReplyAction="http://tempuri.org/IAceptacionRechazo/PruebaResponse")]
        string Prueba(string Mensaje);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAceptacionRechazo/Prueba", ReplyAction="http://tempuri.org/IAceptacionRechazo/PruebaResponse")]
        System.Threading.Tasks.Task<string> PruebaAsync(string Mensaje);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAceptacionRechazo/AceptarRechazar", ReplyAction="http://tempuri.org/IAceptacionRechazo/AceptarRechazarResponse")]
        IResponse AceptarRechazar(IRequest request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAceptacionRechazo/AceptarRechazar", ReplyAction="http://tempuri.org/IAceptacionRechazo/AceptarRechazarResponse")]
        System.Threading.Tasks.Task<IResponse> AceptarRechazarAsync(IRequest request);
    }
}
