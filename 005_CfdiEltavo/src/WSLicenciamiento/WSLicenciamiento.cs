namespace CfdiEltavo.WSLicenciamiento {
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://eltavo.com/")]
    public class insertUserRequestBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public string idLic;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=1)]
        public string idAplicacion;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=2)]
        public string rfc;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=3)]
        public string usuario;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=4)]
        public string nombre;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=5)]
        public string password;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=6)]
        public string Ap;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=7)]
        public string Am;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=8)]
        public string Correo;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=9)]
        public string Cc;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=10)]
        public string Cco;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=11)]
        public string carga;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=12)]
        public string descarga;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=13)]
        public string ver;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=14)]
        public string aceptar;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=15)]
        public string rfcEmisor;
        
        public insertUserRequestBody() {
        }
        
        public insertUserRequestBody(
                    string idLic, 
                    string idAplicacion, 
                    string rfc, 
                    string usuario, 
                    string nombre, 
                    string password, 
                    string Ap, 
                    string Am, 
                    string Correo, 
                    string Cc, 
                    string Cco, 
                    string carga, 
                    string descarga, 
                    string ver, 
                    string aceptar, 
                    string rfcEmisor) {
            this.idLic = idLic;
            this.idAplicacion = idAplicacion;
            this.rfc = rfc;
            this.usuario = usuario;
            this.nombre = nombre;
            this.password = password;
            this.Ap = Ap;
            this.Am = Am;
            this.Correo = Correo;
            this.Cc = Cc;
            this.Cco = Cco;
            this.carga = carga;
            this.descarga = descarga;
            this.ver = ver;
            this.aceptar = aceptar;
            this.rfcEmisor = rfcEmisor;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    public class insertUserResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="insertUserResponse", Namespace="http://eltavo.com/", Order=0)]
        public CfdiEltavo.WSLicenciamiento.insertUserResponseBody Body;
        
        public insertUserResponse() {
        }
        
        public insertUserResponse(CfdiEltavo.WSLicenciamiento.insertUserResponseBody Body) {
            this.Body = Body;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://eltavo.com/")]
    public class insertUserResponseBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public CfdiEltavo.WSLicenciamiento.resUsuarios insertUserResult;
        
        public insertUserResponseBody() {
        }
        
        public insertUserResponseBody(CfdiEltavo.WSLicenciamiento.resUsuarios insertUserResult) {
            this.insertUserResult = insertUserResult;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    public class getImagenBienvenidaRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="getImagenBienvenida", Namespace="http://eltavo.com/", Order=0)]
        public CfdiEltavo.WSLicenciamiento.getImagenBienvenidaRequestBody Body;
        
        public getImagenBienvenidaRequest() {
        }
        
        public getImagenBienvenidaRequest(CfdiEltavo.WSLicenciamiento.getImagenBienvenidaRequestBody Body) {
            this.Body = Body;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://eltavo.com/")]
    public class getImagenBienvenidaRequestBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public string IdLic;
        
        public getImagenBienvenidaRequestBody() {
        }
        
        public getImagenBienvenidaRequestBody(string IdLic) {
            this.IdLic = IdLic;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    public class getImagenBienvenidaResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="getImagenBienvenidaResponse", Namespace="http://eltavo.com/", Order=0)]
        public CfdiEltavo.WSLicenciamiento.getImagenBienvenidaResponseBody Body;
        
        public getImagenBienvenidaResponse() {
        }
        
        public getImagenBienvenidaResponse(CfdiEltavo.WSLicenciamiento.getImagenBienvenidaResponseBody Body) {
            this.Body = Body;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://eltavo.com/")]
    public class getImagenBienvenidaResponseBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public CfdiEltavo.WSLicenciamiento.resImagen getImagenBienvenidaResult;
        
        public getImagenBienvenidaResponseBody() {
        }
        
        public getImagenBienvenidaResponseBody(CfdiEltavo.WSLicenciamiento.resImagen getImagenBienvenidaResult) {
            this.getImagenBienvenidaResult = getImagenBienvenidaResult;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    public class insertBienvenidaRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="insertBienvenida", Namespace="http://eltavo.com/", Order=0)]
        public CfdiEltavo.WSLicenciamiento.insertBienvenidaRequestBody Body;
        
        public insertBienvenidaRequest() {
        }
        
        public insertBienvenidaRequest(CfdiEltavo.WSLicenciamiento.insertBienvenidaRequestBody Body) {
            this.Body = Body;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://eltavo.com/")]
    public class insertBienvenidaRequestBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public string IdLic;
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=1)]
        public byte[] imagen;
        
        public insertBienvenidaRequestBody() {
        }
        
        public insertBienvenidaRequestBody(string IdLic, byte[] imagen) {
            this.IdLic = IdLic;
            this.imagen = imagen;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    public class insertBienvenidaResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Name="insertBienvenidaResponse", Namespace="http://eltavo.com/", Order=0)]
        public CfdiEltavo.WSLicenciamiento.insertBienvenidaResponseBody Body;
        
        public insertBienvenidaResponse() {
        }
        
        public insertBienvenidaResponse(CfdiEltavo.WSLicenciamiento.insertBienvenidaResponseBody Body) {
            this.Body = Body;
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.Runtime.Serialization.DataContractAttribute(Namespace="http://eltavo.com/")]
    public class insertBienvenidaResponseBody {
        
        [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue=false, Order=0)]
        public CfdiEltavo.WSLicenciamiento.resImagen insertBienvenidaResult;
        
        public insertBienvenidaResponseBody() {
        }
        
        public insertBienvenidaResponseBody(CfdiEltavo.WSLicenciamiento.resImagen insertBienvenidaResult) {
            this.insertBienvenidaResult = insertBienvenidaResult;
        }
    }
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public class Service1SoapClient : System.ServiceModel.ClientBase<CfdiEltavo.WSLicenciamiento.Service1Soap>, CfdiEltavo.WSLicenciamiento.Service1Soap {
        
        public Service1SoapClient() {
        }
        
        public Service1SoapClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public Service1SoapClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public Service1SoapClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public Service1SoapClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.testResponse CfdiEltavo.WSLicenciamiento.Service1Soap.test(CfdiEltavo.WSLicenciamiento.testRequest request) {
            return base.Channel.test(request);
        }
        
        public string test(string message) {
            CfdiEltavo.WSLicenciamiento.testRequest inValue = new CfdiEltavo.WSLicenciamiento.testRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.testRequestBody();
            inValue.Body.message = message;
            CfdiEltavo.WSLicenciamiento.testResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).test(inValue);
            return retVal.Body.testResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.validarLicenciaResponse CfdiEltavo.WSLicenciamiento.Service1Soap.validarLicencia(CfdiEltavo.WSLicenciamiento.validarLicenciaRequest request) {
            return base.Channel.validarLicencia(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resLicencias validarLicencia(string rfc, string aplicacionId, string licencia) {
            CfdiEltavo.WSLicenciamiento.validarLicenciaRequest inValue = new CfdiEltavo.WSLicenciamiento.validarLicenciaRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.validarLicenciaRequestBody();
            inValue.Body.rfc = rfc;
            inValue.Body.aplicacionId = aplicacionId;
            inValue.Body.licencia = licencia;
            CfdiEltavo.WSLicenciamiento.validarLicenciaResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).validarLicencia(inValue);
            return retVal.Body.validarLicenciaResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.validarCreditosResponse CfdiEltavo.WSLicenciamiento.Service1Soap.validarCreditos(CfdiEltavo.WSLicenciamiento.validarCreditosRequest request) {
            return base.Channel.validarCreditos(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resCreditos validarCreditos(string rfc, string aplicacionId) {
            CfdiEltavo.WSLicenciamiento.validarCreditosRequest inValue = new CfdiEltavo.WSLicenciamiento.validarCreditosRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.validarCreditosRequestBody();
            inValue.Body.rfc = rfc;
            inValue.Body.aplicacionId = aplicacionId;
            CfdiEltavo.WSLicenciamiento.validarCreditosResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).validarCreditos(inValue);
            return retVal.Body.validarCreditosResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.updateCreditosResponse CfdiEltavo.WSLicenciamiento.Service1Soap.updateCreditos(CfdiEltavo.WSLicenciamiento.updateCreditosRequest request) {
            return base.Channel.updateCreditos(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resCreditosActualizar updateCreditos(string licencia, string idAplicacion, string version, string rfcEmisor, string rfcReceptor, string serie, string folio, string uuid) {
            CfdiEltavo.WSLicenciamiento.updateCreditosRequest inValue = new CfdiEltavo.WSLicenciamiento.updateCreditosRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.updateCreditosRequestBody();
            inValue.Body.licencia = licencia;
            inValue.Body.idAplicacion = idAplicacion;
            inValue.Body.version = version;
            inValue.Body.rfcEmisor = rfcEmisor;
            inValue.Body.rfcReceptor = rfcReceptor;
            inValue.Body.serie = serie;
            inValue.Body.folio = folio;
            inValue.Body.uuid = uuid;
            CfdiEltavo.WSLicenciamiento.updateCreditosResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).updateCreditos(inValue);
            return retVal.Body.updateCreditosResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.updateCreditosWithXmlResponse CfdiEltavo.WSLicenciamiento.Service1Soap.updateCreditosWithXml(CfdiEltavo.WSLicenciamiento.updateCreditosWithXmlRequest request) {
            return base.Channel.updateCreditosWithXml(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resCreditosActualizar updateCreditosWithXml(string licencia, string idAplicacion, string version, string rfcEmisor, string rfcReceptor, string serie, string folio, string uuid, System.Xml.Linq.XElement documento) {
            CfdiEltavo.WSLicenciamiento.updateCreditosWithXmlRequest inValue = new CfdiEltavo.WSLicenciamiento.updateCreditosWithXmlRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.updateCreditosWithXmlRequestBody();
            inValue.Body.licencia = licencia;
            inValue.Body.idAplicacion = idAplicacion;
            inValue.Body.version = version;
            inValue.Body.rfcEmisor = rfcEmisor;
            inValue.Body.rfcReceptor = rfcReceptor;
            inValue.Body.serie = serie;
            inValue.Body.folio = folio;
            inValue.Body.uuid = uuid;
            inValue.Body.documento = documento;
            CfdiEltavo.WSLicenciamiento.updateCreditosWithXmlResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).updateCreditosWithXml(inValue);
            return retVal.Body.updateCreditosWithXmlResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.validaUsuarioResponse CfdiEltavo.WSLicenciamiento.Service1Soap.validaUsuario(CfdiEltavo.WSLicenciamiento.validaUsuarioRequest request) {
            return base.Channel.validaUsuario(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios validaUsuario(string rfc, string usuario, string password, string idAplicacion) {
            CfdiEltavo.WSLicenciamiento.validaUsuarioRequest inValue = new CfdiEltavo.WSLicenciamiento.validaUsuarioRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.validaUsuarioRequestBody();
            inValue.Body.rfc = rfc;
            inValue.Body.usuario = usuario;
            inValue.Body.password = password;
            inValue.Body.idAplicacion = idAplicacion;
            CfdiEltavo.WSLicenciamiento.validaUsuarioResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).validaUsuario(inValue);
            return retVal.Body.validaUsuarioResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.validaUsuarioGpoResponse CfdiEltavo.WSLicenciamiento.Service1Soap.validaUsuarioGpo(CfdiEltavo.WSLicenciamiento.validaUsuarioGpoRequest request) {
            return base.Channel.validaUsuarioGpo(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios validaUsuarioGpo(string grupo, string usuario, string password, string idAplicacion) {
            CfdiEltavo.WSLicenciamiento.validaUsuarioGpoRequest inValue = new CfdiEltavo.WSLicenciamiento.validaUsuarioGpoRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.validaUsuarioGpoRequestBody();
            inValue.Body.grupo = grupo;
            inValue.Body.usuario = usuario;
            inValue.Body.password = password;
            inValue.Body.idAplicacion = idAplicacion;
            CfdiEltavo.WSLicenciamiento.validaUsuarioGpoResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).validaUsuarioGpo(inValue);
            return retVal.Body.validaUsuarioGpoResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.logoutUsuarioResponse CfdiEltavo.WSLicenciamiento.Service1Soap.logoutUsuario(CfdiEltavo.WSLicenciamiento.logoutUsuarioRequest request) {
            return base.Channel.logoutUsuario(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios logoutUsuario(string usrId, string usuario, string password, string grupo) {
            CfdiEltavo.WSLicenciamiento.logoutUsuarioRequest inValue = new CfdiEltavo.WSLicenciamiento.logoutUsuarioRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.logoutUsuarioRequestBody();
            inValue.Body.usrId = usrId;
            inValue.Body.usuario = usuario;
            inValue.Body.password = password;
            inValue.Body.grupo = grupo;
            CfdiEltavo.WSLicenciamiento.logoutUsuarioResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).logoutUsuario(inValue);
            return retVal.Body.logoutUsuarioResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.getDatosUsuarioResponse CfdiEltavo.WSLicenciamiento.Service1Soap.getDatosUsuario(CfdiEltavo.WSLicenciamiento.getDatosUsuarioRequest request) {
            return base.Channel.getDatosUsuario(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios getDatosUsuario(string usrId, string idAplicacion) {
            CfdiEltavo.WSLicenciamiento.getDatosUsuarioRequest inValue = new CfdiEltavo.WSLicenciamiento.getDatosUsuarioRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.getDatosUsuarioRequestBody();
            inValue.Body.usrId = usrId;
            inValue.Body.idAplicacion = idAplicacion;
            CfdiEltavo.WSLicenciamiento.getDatosUsuarioResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).getDatosUsuario(inValue);
            return retVal.Body.getDatosUsuarioResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.getCorreobyRfcResponse CfdiEltavo.WSLicenciamiento.Service1Soap.getCorreobyRfc(CfdiEltavo.WSLicenciamiento.getCorreobyRfcRequest request) {
            return base.Channel.getCorreobyRfc(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios getCorreobyRfc(string usrRfcEmisor, string idAplicacion) {
            CfdiEltavo.WSLicenciamiento.getCorreobyRfcRequest inValue = new CfdiEltavo.WSLicenciamiento.getCorreobyRfcRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.getCorreobyRfcRequestBody();
            inValue.Body.usrRfcEmisor = usrRfcEmisor;
            inValue.Body.idAplicacion = idAplicacion;
            CfdiEltavo.WSLicenciamiento.getCorreobyRfcResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).getCorreobyRfc(inValue);
            return retVal.Body.getCorreobyRfcResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.getUsuariosResponse CfdiEltavo.WSLicenciamiento.Service1Soap.getUsuarios(CfdiEltavo.WSLicenciamiento.getUsuariosRequest request) {
            return base.Channel.getUsuarios(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios getUsuarios(string idAplicacion, string sort, string dir) {
            CfdiEltavo.WSLicenciamiento.getUsuariosRequest inValue = new CfdiEltavo.WSLicenciamiento.getUsuariosRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.getUsuariosRequestBody();
            inValue.Body.idAplicacion = idAplicacion;
            inValue.Body.sort = sort;
            inValue.Body.dir = dir;
            CfdiEltavo.WSLicenciamiento.getUsuariosResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).getUsuarios(inValue);
            return retVal.Body.getUsuariosResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.getCreditosDetalleResponse CfdiEltavo.WSLicenciamiento.Service1Soap.getCreditosDetalle(CfdiEltavo.WSLicenciamiento.getCreditosDetalleRequest request) {
            return base.Channel.getCreditosDetalle(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resCreditosDetalle getCreditosDetalle(string rfc, string aplicacionId) {
            CfdiEltavo.WSLicenciamiento.getCreditosDetalleRequest inValue = new CfdiEltavo.WSLicenciamiento.getCreditosDetalleRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.getCreditosDetalleRequestBody();
            inValue.Body.rfc = rfc;
            inValue.Body.aplicacionId = aplicacionId;
            CfdiEltavo.WSLicenciamiento.getCreditosDetalleResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).getCreditosDetalle(inValue);
            return retVal.Body.getCreditosDetalleResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.setPassUserResponse CfdiEltavo.WSLicenciamiento.Service1Soap.setPassUser(CfdiEltavo.WSLicenciamiento.setPassUserRequest request) {
            return base.Channel.setPassUser(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUpdatePass setPassUser(string rfc, string aplicacionId) {
            CfdiEltavo.WSLicenciamiento.setPassUserRequest inValue = new CfdiEltavo.WSLicenciamiento.setPassUserRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.setPassUserRequestBody();
            inValue.Body.rfc = rfc;
            inValue.Body.aplicacionId = aplicacionId;
            CfdiEltavo.WSLicenciamiento.setPassUserResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).setPassUser(inValue);
            return retVal.Body.setPassUserResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.CambioPasswordResponse CfdiEltavo.WSLicenciamiento.Service1Soap.CambioPassword(CfdiEltavo.WSLicenciamiento.CambioPasswordRequest request) {
            return base.Channel.CambioPassword(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUpdatePass CambioPassword(string userid, string passwordnew, string passwordold) {
            CfdiEltavo.WSLicenciamiento.CambioPasswordRequest inValue = new CfdiEltavo.WSLicenciamiento.CambioPasswordRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.CambioPasswordRequestBody();
            inValue.Body.userid = userid;
            inValue.Body.passwordnew = passwordnew;
            inValue.Body.passwordold = passwordold;
            CfdiEltavo.WSLicenciamiento.CambioPasswordResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).CambioPassword(inValue);
            return retVal.Body.CambioPasswordResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.updateUsuarioResponse CfdiEltavo.WSLicenciamiento.Service1Soap.updateUsuario(CfdiEltavo.WSLicenciamiento.updateUsuarioRequest request) {
            return base.Channel.updateUsuario(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios updateUsuario(string userid, string nombre, string Ap, string Am, string Email, string Cc, string Cco) {
            CfdiEltavo.WSLicenciamiento.updateUsuarioRequest inValue = new CfdiEltavo.WSLicenciamiento.updateUsuarioRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.updateUsuarioRequestBody();
            inValue.Body.userid = userid;
            inValue.Body.nombre = nombre;
            inValue.Body.Ap = Ap;
            inValue.Body.Am = Am;
            inValue.Body.Email = Email;
            inValue.Body.Cc = Cc;
            inValue.Body.Cco = Cco;
            CfdiEltavo.WSLicenciamiento.updateUsuarioResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).updateUsuario(inValue);
            return retVal.Body.updateUsuarioResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.delUsuarioResponse CfdiEltavo.WSLicenciamiento.Service1Soap.delUsuario(CfdiEltavo.WSLicenciamiento.delUsuarioRequest request) {
            return base.Channel.delUsuario(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios delUsuario(string usrId) {
            CfdiEltavo.WSLicenciamiento.delUsuarioRequest inValue = new CfdiEltavo.WSLicenciamiento.delUsuarioRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.delUsuarioRequestBody();
            inValue.Body.usrId = usrId;
            CfdiEltavo.WSLicenciamiento.delUsuarioResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).delUsuario(inValue);
            return retVal.Body.delUsuarioResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.updatepermisosResponse CfdiEltavo.WSLicenciamiento.Service1Soap.updatepermisos(CfdiEltavo.WSLicenciamiento.updatepermisosRequest request) {
            return base.Channel.updatepermisos(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios updatepermisos(string userid, string carga, string descarga, string ver, string aceptar, string rfcEmisor) {
            CfdiEltavo.WSLicenciamiento.updatepermisosRequest inValue = new CfdiEltavo.WSLicenciamiento.updatepermisosRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.updatepermisosRequestBody();
            inValue.Body.userid = userid;
            inValue.Body.carga = carga;
            inValue.Body.descarga = descarga;
            inValue.Body.ver = ver;
            inValue.Body.aceptar = aceptar;
            inValue.Body.rfcEmisor = rfcEmisor;
            CfdiEltavo.WSLicenciamiento.updatepermisosResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).updatepermisos(inValue);
            return retVal.Body.updatepermisosResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.insertUserResponse CfdiEltavo.WSLicenciamiento.Service1Soap.insertUser(CfdiEltavo.WSLicenciamiento.insertUserRequest request) {
            return base.Channel.insertUser(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resUsuarios insertUser(string idLic, string idAplicacion, string rfc, string usuario, string nombre, string password, string Ap, string Am, string Correo, string Cc, string Cco, string carga, string descarga, string ver, string aceptar, string rfcEmisor) {
            CfdiEltavo.WSLicenciamiento.insertUserRequest inValue = new CfdiEltavo.WSLicenciamiento.insertUserRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.insertUserRequestBody();
            inValue.Body.idLic = idLic;
            inValue.Body.idAplicacion = idAplicacion;
            inValue.Body.rfc = rfc;
            inValue.Body.usuario = usuario;
            inValue.Body.nombre = nombre;
            inValue.Body.password = password;
            inValue.Body.Ap = Ap;
            inValue.Body.Am = Am;
            inValue.Body.Correo = Correo;
            inValue.Body.Cc = Cc;
            inValue.Body.Cco = Cco;
            inValue.Body.carga = carga;
            inValue.Body.descarga = descarga;
            inValue.Body.ver = ver;
            inValue.Body.aceptar = aceptar;
            inValue.Body.rfcEmisor = rfcEmisor;
            CfdiEltavo.WSLicenciamiento.insertUserResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).insertUser(inValue);
            return retVal.Body.insertUserResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.getImagenBienvenidaResponse CfdiEltavo.WSLicenciamiento.Service1Soap.getImagenBienvenida(CfdiEltavo.WSLicenciamiento.getImagenBienvenidaRequest request) {
            return base.Channel.getImagenBienvenida(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resImagen getImagenBienvenida(string IdLic) {
            CfdiEltavo.WSLicenciamiento.getImagenBienvenidaRequest inValue = new CfdiEltavo.WSLicenciamiento.getImagenBienvenidaRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.getImagenBienvenidaRequestBody();
            inValue.Body.IdLic = IdLic;
            CfdiEltavo.WSLicenciamiento.getImagenBienvenidaResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).getImagenBienvenida(inValue);
            return retVal.Body.getImagenBienvenidaResult;
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        CfdiEltavo.WSLicenciamiento.insertBienvenidaResponse CfdiEltavo.WSLicenciamiento.Service1Soap.insertBienvenida(CfdiEltavo.WSLicenciamiento.insertBienvenidaRequest request) {
            return base.Channel.insertBienvenida(request);
        }
        
        public CfdiEltavo.WSLicenciamiento.resImagen insertBienvenida(string IdLic, byte[] imagen) {
            CfdiEltavo.WSLicenciamiento.insertBienvenidaRequest inValue = new CfdiEltavo.WSLicenciamiento.insertBienvenidaRequest();
            inValue.Body = new CfdiEltavo.WSLicenciamiento.insertBienvenidaRequestBody();
            inValue.Body.IdLic = IdLic;
            inValue.Body.imagen = imagen;
            CfdiEltavo.WSLicenciamiento.insertBienvenidaResponse retVal = ((CfdiEltavo.WSLicenciamiento.Service1Soap)(this)).insertBienvenida(inValue);
            return retVal.Body.insertBienvenidaResult;
        }
    }
}
