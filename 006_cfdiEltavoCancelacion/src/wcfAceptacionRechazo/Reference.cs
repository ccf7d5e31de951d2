// Resto del proxy del servicio AceptacionRechazo del PAC (basicHttpBinding, SOAP 1.1): el cliente,
// los mensajes IRequest/IResponse y los contratos de datos con los miembros que usa ConsumeWcfPac.
namespace cfdiEltavoCancelacion.wcfAceptacionRechazo {
    using System.Runtime.Serialization;
    using System.ServiceModel;

    [DataContract(Namespace="http://schemas.datacontract.org/2004/07/AceptacionRechazo")]
    public partial class UserInfo {
        /// <summary>
        /// Credentials that go in the acceso body member of every AceptarRechazar request.
        /// </summary>
        [DataMember] public string Usuario { get; set; }
        [DataMember] public string Contrasena { get; set; }
    }

    [DataContract(Namespace="http://schemas.datacontract.org/2004/07/AceptacionRechazo")]
    public partial class RequestInfo {
        [DataMember] public string XmlSolicitud { get; set; }
    }

    [DataContract(Namespace="http://schemas.datacontract.org/2004/07/AceptacionRechazo")]
    public partial class Resultado {
        /// <summary>
        /// Outcome of one call: a success flag, an error description, the acknowledgement text and
        /// the per-folio answers.
        /// </summary>
        [DataMember] public bool Success { get; set; }
        [DataMember] public string ErrDesc { get; set; }
        [DataMember] public string AcuseSat { get; set; }
        [DataMember] public RespuestaSolicitud Respuesta { get; set; }
    }

    [DataContract(Namespace="http://schemas.datacontract.org/2004/07/AceptacionRechazo")]
    public partial class RespuestaSolicitud {
        /// <summary>
        /// A member the reply leaves out stays at its default, so Folios can come back null as well
        /// as empty.
        /// </summary>
        [DataMember] public Folio[] Folios { get; set; }
    }

    [DataContract(Namespace="http://schemas.datacontract.org/2004/07/AceptacionRechazo")]
    public partial class Folio {
        [DataMember] public string Respuesta { get; set; }
        [DataMember] public string EstatusUUID { get; set; }
        [DataMember] public string EstatusDesc { get; set; }
    }

    [MessageContract(WrapperName="IRequest", WrapperNamespace="http://tempuri.org/", IsWrapped=true)]
    public partial class IRequest {
        /// <summary>
        /// Order fixes where each member sits inside the IRequest wrapper, acceso first and then
        /// peticion, so changing it changes the XML that is sent.
        /// </summary>
        [MessageBodyMember(Namespace="http://tempuri.org/", Order=0)] public UserInfo acceso;
        [MessageBodyMember(Namespace="http://tempuri.org/", Order=1)] public RequestInfo peticion;
    }

    [MessageContract(WrapperName="IResponse", WrapperNamespace="http://tempuri.org/", IsWrapped=true)]
    public partial class IResponse {
        /// <summary>
        /// The reply's only body member; the public AceptarRechazar returns just this.
        /// </summary>
        [MessageBodyMember(Namespace="http://tempuri.org/", Order=0)] public Resultado resultado;
    }

    public partial class AceptacionRechazoClient : ClientBase<IAceptacionRechazo>, IAceptacionRechazo {

        /// <summary>
        /// With no binding or address given, ClientBase takes the endpoint for this contract from
        /// the application's configuration, which must define exactly one.
        /// </summary>
        public AceptacionRechazoClient() {
        }

        public string Prueba(string Mensaje) {
            return base.Channel.Prueba(Mensaje);
        }

        public System.Threading.Tasks.Task<string> PruebaAsync(string Mensaje) {
            return base.Channel.PruebaAsync(Mensaje);
        }

        /// <summary>
        /// Explicit implementation of the message-contract operation; callers reach it only through
        /// the two-argument overload below or a cast to the interface.
        /// </summary>
        IResponse IAceptacionRechazo.AceptarRechazar(IRequest request) {
            return base.Channel.AceptarRechazar(request);
        }

        /// <summary>
        /// Wraps acceso and peticion in an IRequest, calls the explicit operation through the cast,
        /// and unwraps resultado from the reply.
        /// </summary>
        public Resultado AceptarRechazar(UserInfo acceso, RequestInfo peticion) {
            IResponse retVal = ((IAceptacionRechazo)(this)).AceptarRechazar(new IRequest { acceso = acceso, peticion = peticion });
            return retVal.resultado;
        }

        /// <summary>
        /// Task-based form of the same operation; it yields the whole IResponse, so callers read
        /// resultado themselves.
        /// </summary>
        System.Threading.Tasks.Task<IResponse> IAceptacionRechazo.AceptarRechazarAsync(IRequest request) {
            return base.Channel.AceptarRechazarAsync(request);
        }
    }
}
