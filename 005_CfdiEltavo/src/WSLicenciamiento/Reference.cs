/*
 * Defines a WCF client contract for a SOAP service. Service1Soap names twenty operations, each
 * bound to its own SOAP action, and Service1SoapChannel adds IClientChannel so that a
 * ChannelFactory proxy can also be opened, closed and aborted. Every operation takes and returns
 * an unwrapped message contract. Its single body member, renamed to the operation or response
 * element, holds a DataContract class whose fields follow a fixed Order. resLicencias, resCreditos
 * and resCreditosActualizar return a required validate flag with optional text; the remaining
 * result types declare no members and read back empty.
 */
namespace CfdiEltavo.WSLicenciamiento {
    using System.Runtime.Serialization;
    using System.ServiceModel;

    // Cabeza del cliente del servicio de licencias (la cola esta en WSLicenciamiento.cs): el contrato,
    // los mensajes de cada operacion y los tipos de respuesta.
    [ServiceContract(Namespace="http://eltavo.com/", ConfigurationName="WSLicenciamiento.Service1Soap")]
    public interface Service1Soap {
        /// <summary>
        /// Action is sent as the SOAP action of the call, and ReplyAction "*" makes the client
        /// accept a reply with any action. test sends one message string and returns one string.
        /// </summary>
        [OperationContract(Action="http://eltavo.com/test", ReplyAction="*")]
        testResponse test(testRequest request);

        /// <summary>
        /// The result is resLicencias, whose validate member is required, so a reply lacking it
        /// throws on read instead of silently meaning false.
        /// </summary>
        [OperationContract(Action="http://eltavo.com/validarLicencia", ReplyAction="*")]
        validarLicenciaResponse validarLicencia(validarLicenciaRequest request);

        /// <summary>
        /// This sends the same rfc and aplicacionId pair as getCreditosDetalle and setPassUser, but
        /// returns resCreditos, whose credit figures are strings.
        /// </summary>
        [OperationContract(Action="http://eltavo.com/validarCreditos", ReplyAction="*")]
        validarCreditosResponse validarCreditos(validarCreditosRequest request);

        [OperationContract(Action="http://eltavo.com/updateCreditos", ReplyAction="*")]
        updateCreditosResponse updateCreditos(updateCreditosRequest request);

        /// <summary>
        /// Same parameters as updateCreditos with the document added as an XElement; both calls
        /// return resCreditosActualizar.
        /// </summary>
        [OperationContract(Action="http://eltavo.com/updateCreditosWithXml", ReplyAction="*")]
        updateCreditosWithXmlResponse updateCreditosWithXml(updateCreditosWithXmlRequest request);

        /// <summary>
        /// validaUsuario and validaUsuarioGpo differ only in their first parameter, rfc or grupo.
        /// Both return resUsuarios, which declares no members, so the result carries no readable
        /// data.
        /// </summary>
        [OperationContract(Action="http://eltavo.com/validaUsuario", ReplyAction="*")]
        validaUsuarioResponse validaUsuario(validaUsuarioRequest request);

        [OperationContract(Action="http://eltavo.com/validaUsuarioGpo", ReplyAction="*")]
        validaUsuarioGpoResponse validaUsuarioGpo(validaUsuarioGpoRequest request);

        [OperationContract(Action="http://eltavo.com/logoutUsuario", ReplyAction="*")]
        logoutUsuarioResponse logoutUsuario(logoutUsuarioRequest request);

        [OperationContract(Action="http://eltavo.com/getDatosUsuario", ReplyAction="*")]
        getDatosUsuarioResponse getDatosUsuario(getDatosUsuarioRequest request);

        [OperationContract(Action="http://eltavo.com/getCorreobyRfc", ReplyAction="*")]
        getCorreobyRfcResponse getCorreobyRfc(getCorreobyRfcRequest request);

        [OperationContract(Action="http://eltavo.com/getUsuarios", ReplyAction="*")]
        getUsuariosResponse getUsuarios(getUsuariosRequest request);

        [OperationContract(Action="http://eltavo.com/getCreditosDetalle", ReplyAction="*")]
        getCreditosDetalleResponse getCreditosDetalle(getCreditosDetalleRequest request);

        [OperationContract(Action="http://eltavo.com/setPassUser", ReplyAction="*")]
        setPassUserResponse setPassUser(setPassUserRequest request);

        [OperationContract(Action="http://eltavo.com/CambioPassword", ReplyAction="*")]
        CambioPasswordResponse CambioPassword(CambioPasswordRequest request);

        /// <summary>
        /// updateUsuario, delUsuario and updatepermisos all return the memberless resUsuarios, so
        /// success or failure cannot be read from the result's fields.
        /// </summary>
        [OperationContract(Action="http://eltavo.com/updateUsuario", ReplyAction="*")]
        updateUsuarioResponse updateUsuario(updateUsuarioRequest request);

        [OperationContract(Action="http://eltavo.com/delUsuario", ReplyAction="*")]
        delUsuarioResponse delUsuario(delUsuarioRequest request);

        [OperationContract(Action="http://eltavo.com/updatepermisos", ReplyAction="*")]
        updatepermisosResponse updatepermisos(updatepermisosRequest request);

        [OperationContract(Action="http://eltavo.com/insertUser", ReplyAction="*")]
        insertUserResponse insertUser(insertUserRequest request);

        [OperationContract(Action="http://eltavo.com/getImagenBienvenida", ReplyAction="*")]
        getImagenBienvenidaResponse getImagenBienvenida(getImagenBienvenidaRequest request);

        [OperationContract(Action="http://eltavo.com/insertBienvenida", ReplyAction="*")]
        insertBienvenidaResponse insertBienvenida(insertBienvenidaRequest request);
    }

    /// <summary>
    /// Combines the contract with IClientChannel, so one object both makes the calls and exposes
    /// Open, Close, Abort and State.
    /// </summary>
    public interface Service1SoapChannel : Service1Soap, IClientChannel {
    }

    /// <summary>
    /// IsWrapped=false adds no wrapper of its own, so the body member below, named after the
    /// operation, becomes the operation element in the SOAP body. Changing Name changes the element
    /// the service receives.
    /// </summary>
    [MessageContract(IsWrapped=false)]
    public class testRequest {
        /// <summary>
        /// Name replaces the C# field name Body on the wire, and the element is written in the
        /// service namespace given here.
        /// </summary>
        [MessageBodyMember(Name="test", Namespace="http://eltavo.com/", Order=0)]
        public testRequestBody Body;
    }

    /// <summary>
    /// Body classes go through DataContractSerializer. EmitDefaultValue=false drops a null field
    /// from the message entirely, rather than sending an empty or nil element.
    /// </summary>
    [DataContract(Namespace="http://eltavo.com/")]
    public class testRequestBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public string message;
    }

    [MessageContract(IsWrapped=false)]
    public class testResponse {
        [MessageBodyMember(Name="testResponse", Namespace="http://eltavo.com/", Order=0)]
        public testResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class testResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public string testResult;
    }

    [MessageContract(IsWrapped=false)]
    public class validarLicenciaRequest {
        [MessageBodyMember(Name="validarLicencia", Namespace="http://eltavo.com/", Order=0)]
        public validarLicenciaRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class validarLicenciaRequestBody {
        /// <summary>
        /// Order fixes the element sequence as rfc, aplicacionId, licencia. The serializer writes
        /// members in this order, so renumbering changes the message.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string rfc;
        [DataMember(EmitDefaultValue=false, Order=1)] public string aplicacionId;
        [DataMember(EmitDefaultValue=false, Order=2)] public string licencia;
    }

    [MessageContract(IsWrapped=false)]
    public class validarLicenciaResponse {
        [MessageBodyMember(Name="validarLicenciaResponse", Namespace="http://eltavo.com/", Order=0)]
        public validarLicenciaResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class validarLicenciaResponseBody {
        /// <summary>
        /// This stays null when the reply has no result element, since EmitDefaultValue=false
        /// allows it to be left out.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public resLicencias validarLicenciaResult;
    }

    [MessageContract(IsWrapped=false)]
    public class validarCreditosRequest {
        [MessageBodyMember(Name="validarCreditos", Namespace="http://eltavo.com/", Order=0)]
        public validarCreditosRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class validarCreditosRequestBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public string rfc;
        [DataMember(EmitDefaultValue=false, Order=1)] public string aplicacionId;
    }

    [MessageContract(IsWrapped=false)]
    public class validarCreditosResponse {
        [MessageBodyMember(Name="validarCreditosResponse", Namespace="http://eltavo.com/", Order=0)]
        public validarCreditosResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class validarCreditosResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resCreditos validarCreditosResult;
    }

    [MessageContract(IsWrapped=false)]
    public class updateCreditosRequest {
        [MessageBodyMember(Name="updateCreditos", Namespace="http://eltavo.com/", Order=0)]
        public updateCreditosRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class updateCreditosRequestBody {
        /// <summary>
        /// Eight optional strings in this Order; any left null is omitted from the message rather
        /// than sent empty.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string licencia;
        [DataMember(EmitDefaultValue=false, Order=1)] public string idAplicacion;
        [DataMember(EmitDefaultValue=false, Order=2)] public string version;
        [DataMember(EmitDefaultValue=false, Order=3)] public string rfcEmisor;
        [DataMember(EmitDefaultValue=false, Order=4)] public string rfcReceptor;
        [DataMember(EmitDefaultValue=false, Order=5)] public string serie;
        [DataMember(EmitDefaultValue=false, Order=6)] public string folio;
        [DataMember(EmitDefaultValue=false, Order=7)] public string uuid;
    }

    [MessageContract(IsWrapped=false)]
    public class updateCreditosResponse {
        [MessageBodyMember(Name="updateCreditosResponse", Namespace="http://eltavo.com/", Order=0)]
        public updateCreditosResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class updateCreditosResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resCreditosActualizar updateCreditosResult;
    }

    [MessageContract(IsWrapped=false)]
    public class updateCreditosWithXmlRequest {
        [MessageBodyMember(Name="updateCreditosWithXml", Namespace="http://eltavo.com/", Order=0)]
        public updateCreditosWithXmlRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class updateCreditosWithXmlRequestBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public string licencia;
        [DataMember(EmitDefaultValue=false, Order=1)] public string idAplicacion;
        [DataMember(EmitDefaultValue=false, Order=2)] public string version;
        [DataMember(EmitDefaultValue=false, Order=3)] public string rfcEmisor;
        [DataMember(EmitDefaultValue=false, Order=4)] public string rfcReceptor;
        [DataMember(EmitDefaultValue=false, Order=5)] public string serie;
        [DataMember(EmitDefaultValue=false, Order=6)] public string folio;
        [DataMember(EmitDefaultValue=false, Order=7)] public string uuid;
        /// <summary>
        /// XElement is written as XML nested inside documento, not as escaped text. A null
        /// documento is left out, like the strings above.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=8)] public System.Xml.Linq.XElement documento;
    }

    [MessageContract(IsWrapped=false)]
    public class updateCreditosWithXmlResponse {
        [MessageBodyMember(Name="updateCreditosWithXmlResponse", Namespace="http://eltavo.com/", Order=0)]
        public updateCreditosWithXmlResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class updateCreditosWithXmlResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resCreditosActualizar updateCreditosWithXmlResult;
    }

    [MessageContract(IsWrapped=false)]
    public class validaUsuarioRequest {
        [MessageBodyMember(Name="validaUsuario", Namespace="http://eltavo.com/", Order=0)]
        public validaUsuarioRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class validaUsuarioRequestBody {
        /// <summary>
        /// Parameter order is rfc, usuario, password, idAplicacion; validaUsuarioGpo keeps the last
        /// three and puts grupo first.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string rfc;
        [DataMember(EmitDefaultValue=false, Order=1)] public string usuario;
        [DataMember(EmitDefaultValue=false, Order=2)] public string password;
        [DataMember(EmitDefaultValue=false, Order=3)] public string idAplicacion;
    }

    [MessageContract(IsWrapped=false)]
    public class validaUsuarioResponse {
        [MessageBodyMember(Name="validaUsuarioResponse", Namespace="http://eltavo.com/", Order=0)]
        public validaUsuarioResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class validaUsuarioResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUsuarios validaUsuarioResult;
    }

    [MessageContract(IsWrapped=false)]
    public class validaUsuarioGpoRequest {
        [MessageBodyMember(Name="validaUsuarioGpo", Namespace="http://eltavo.com/", Order=0)]
        public validaUsuarioGpoRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class validaUsuarioGpoRequestBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public string grupo;
        [DataMember(EmitDefaultValue=false, Order=1)] public string usuario;
        [DataMember(EmitDefaultValue=false, Order=2)] public string password;
        [DataMember(EmitDefaultValue=false, Order=3)] public string idAplicacion;
    }

    [MessageContract(IsWrapped=false)]
    public class validaUsuarioGpoResponse {
        [MessageBodyMember(Name="validaUsuarioGpoResponse", Namespace="http://eltavo.com/", Order=0)]
        public validaUsuarioGpoResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class validaUsuarioGpoResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUsuarios validaUsuarioGpoResult;
    }

    [MessageContract(IsWrapped=false)]
    public class logoutUsuarioRequest {
        [MessageBodyMember(Name="logoutUsuario", Namespace="http://eltavo.com/", Order=0)]
        public logoutUsuarioRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class logoutUsuarioRequestBody {
        /// <summary>
        /// logoutUsuario sends usrId, usuario, password and grupo in that order, which mixes the
        /// identifiers of getDatosUsuario and validaUsuarioGpo.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string usrId;
        [DataMember(EmitDefaultValue=false, Order=1)] public string usuario;
        [DataMember(EmitDefaultValue=false, Order=2)] public string password;
        [DataMember(EmitDefaultValue=false, Order=3)] public string grupo;
    }

    [MessageContract(IsWrapped=false)]
    public class logoutUsuarioResponse {
        [MessageBodyMember(Name="logoutUsuarioResponse", Namespace="http://eltavo.com/", Order=0)]
        public logoutUsuarioResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class logoutUsuarioResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUsuarios logoutUsuarioResult;
    }

    [MessageContract(IsWrapped=false)]
    public class getDatosUsuarioRequest {
        [MessageBodyMember(Name="getDatosUsuario", Namespace="http://eltavo.com/", Order=0)]
        public getDatosUsuarioRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class getDatosUsuarioRequestBody {
        /// <summary>
        /// usrId is a plain string here, as in logoutUsuario and delUsuario; the client applies no
        /// numeric or format check.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string usrId;
        [DataMember(EmitDefaultValue=false, Order=1)] public string idAplicacion;
    }

    [MessageContract(IsWrapped=false)]
    public class getDatosUsuarioResponse {
        [MessageBodyMember(Name="getDatosUsuarioResponse", Namespace="http://eltavo.com/", Order=0)]
        public getDatosUsuarioResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class getDatosUsuarioResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUsuarios getDatosUsuarioResult;
    }

    [MessageContract(IsWrapped=false)]
    public class getCorreobyRfcRequest {
        [MessageBodyMember(Name="getCorreobyRfc", Namespace="http://eltavo.com/", Order=0)]
        public getCorreobyRfcRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class getCorreobyRfcRequestBody {
        /// <summary>
        /// Element names come from field names, so this RFC travels as usrRfcEmisor rather than
        /// rfc, and renaming the field changes the element.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string usrRfcEmisor;
        [DataMember(EmitDefaultValue=false, Order=1)] public string idAplicacion;
    }

    [MessageContract(IsWrapped=false)]
    public class getCorreobyRfcResponse {
        [MessageBodyMember(Name="getCorreobyRfcResponse", Namespace="http://eltavo.com/", Order=0)]
        public getCorreobyRfcResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class getCorreobyRfcResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUsuarios getCorreobyRfcResult;
    }

    [MessageContract(IsWrapped=false)]
    public class getUsuariosRequest {
        [MessageBodyMember(Name="getUsuarios", Namespace="http://eltavo.com/", Order=0)]
        public getUsuariosRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class getUsuariosRequestBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public string idAplicacion;
        /// <summary>
        /// sort and dir are passed through as text; nothing on the client checks their values.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=1)] public string sort;
        [DataMember(EmitDefaultValue=false, Order=2)] public string dir;
    }

    [MessageContract(IsWrapped=false)]
    public class getUsuariosResponse {
        [MessageBodyMember(Name="getUsuariosResponse", Namespace="http://eltavo.com/", Order=0)]
        public getUsuariosResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class getUsuariosResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUsuarios getUsuariosResult;
    }

    [MessageContract(IsWrapped=false)]
    public class getCreditosDetalleRequest {
        [MessageBodyMember(Name="getCreditosDetalle", Namespace="http://eltavo.com/", Order=0)]
        public getCreditosDetalleRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class getCreditosDetalleRequestBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public string rfc;
        [DataMember(EmitDefaultValue=false, Order=1)] public string aplicacionId;
    }

    [MessageContract(IsWrapped=false)]
    public class getCreditosDetalleResponse {
        [MessageBodyMember(Name="getCreditosDetalleResponse", Namespace="http://eltavo.com/", Order=0)]
        public getCreditosDetalleResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class getCreditosDetalleResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resCreditosDetalle getCreditosDetalleResult;
    }

    [MessageContract(IsWrapped=false)]
    public class setPassUserRequest {
        [MessageBodyMember(Name="setPassUser", Namespace="http://eltavo.com/", Order=0)]
        public setPassUserRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class setPassUserRequestBody {
        /// <summary>
        /// Only rfc and aplicacionId are sent, with no password; the result type resUpdatePass
        /// declares no members.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string rfc;
        [DataMember(EmitDefaultValue=false, Order=1)] public string aplicacionId;
    }

    [MessageContract(IsWrapped=false)]
    public class setPassUserResponse {
        [MessageBodyMember(Name="setPassUserResponse", Namespace="http://eltavo.com/", Order=0)]
        public setPassUserResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class setPassUserResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUpdatePass setPassUserResult;
    }

    [MessageContract(IsWrapped=false)]
    public class CambioPasswordRequest {
        [MessageBodyMember(Name="CambioPassword", Namespace="http://eltavo.com/", Order=0)]
        public CambioPasswordRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class CambioPasswordRequestBody {
        /// <summary>
        /// passwordnew is written before passwordold, and swapping their Order values swaps their
        /// element positions on the wire.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string userid;
        [DataMember(EmitDefaultValue=false, Order=1)] public string passwordnew;
        [DataMember(EmitDefaultValue=false, Order=2)] public string passwordold;
    }

    [MessageContract(IsWrapped=false)]
    public class CambioPasswordResponse {
        [MessageBodyMember(Name="CambioPasswordResponse", Namespace="http://eltavo.com/", Order=0)]
        public CambioPasswordResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class CambioPasswordResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUpdatePass CambioPasswordResult;
    }

    [MessageContract(IsWrapped=false)]
    public class updateUsuarioRequest {
        [MessageBodyMember(Name="updateUsuario", Namespace="http://eltavo.com/", Order=0)]
        public updateUsuarioRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class updateUsuarioRequestBody {
        /// <summary>
        /// Because element names come from field names, Ap, Am, Email, Cc and Cco keep this exact
        /// casing on the wire.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string userid;
        [DataMember(EmitDefaultValue=false, Order=1)] public string nombre;
        [DataMember(EmitDefaultValue=false, Order=2)] public string Ap;
        [DataMember(EmitDefaultValue=false, Order=3)] public string Am;
        [DataMember(EmitDefaultValue=false, Order=4)] public string Email;
        [DataMember(EmitDefaultValue=false, Order=5)] public string Cc;
        [DataMember(EmitDefaultValue=false, Order=6)] public string Cco;
    }

    [MessageContract(IsWrapped=false)]
    public class updateUsuarioResponse {
        [MessageBodyMember(Name="updateUsuarioResponse", Namespace="http://eltavo.com/", Order=0)]
        public updateUsuarioResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class updateUsuarioResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUsuarios updateUsuarioResult;
    }

    [MessageContract(IsWrapped=false)]
    public class delUsuarioRequest {
        [MessageBodyMember(Name="delUsuario", Namespace="http://eltavo.com/", Order=0)]
        public delUsuarioRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class delUsuarioRequestBody {
        /// <summary>
        /// usrId is the only field, so if it is null, EmitDefaultValue=false sends an empty
        /// delUsuario element.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=0)] public string usrId;
    }

    [MessageContract(IsWrapped=false)]
    public class delUsuarioResponse {
        [MessageBodyMember(Name="delUsuarioResponse", Namespace="http://eltavo.com/", Order=0)]
        public delUsuarioResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class delUsuarioResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUsuarios delUsuarioResult;
    }

    [MessageContract(IsWrapped=false)]
    public class updatepermisosRequest {
        [MessageBodyMember(Name="updatepermisos", Namespace="http://eltavo.com/", Order=0)]
        public updatepermisosRequestBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class updatepermisosRequestBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public string userid;
        /// <summary>
        /// The four flags carga, descarga, ver and aceptar are strings, so whatever text the caller
        /// sets is sent; no boolean conversion happens here.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=1)] public string carga;
        [DataMember(EmitDefaultValue=false, Order=2)] public string descarga;
        [DataMember(EmitDefaultValue=false, Order=3)] public string ver;
        [DataMember(EmitDefaultValue=false, Order=4)] public string aceptar;
        [DataMember(EmitDefaultValue=false, Order=5)] public string rfcEmisor;
    }

    [MessageContract(IsWrapped=false)]
    public class updatepermisosResponse {
        [MessageBodyMember(Name="updatepermisosResponse", Namespace="http://eltavo.com/", Order=0)]
        public updatepermisosResponseBody Body;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class updatepermisosResponseBody {
        [DataMember(EmitDefaultValue=false, Order=0)] public resUsuarios updatepermisosResult;
    }

    [MessageContract(IsWrapped=false)]
    public class insertUserRequest {
        /// <summary>
        /// Request side of insertUser, following the same single-body pattern as the other
        /// requests.
        /// </summary>
        [MessageBodyMember(Name="insertUser", Namespace="http://eltavo.com/", Order=0)]
        public insertUserRequestBody Body;
    }

    // Respuestas del servicio; los miembros van en el orden (Order) en que el servicio los escribe.
    [DataContract(Namespace="http://eltavo.com/")]
    public class resLicencias {
        /// <summary>
        /// IsRequired=true means that a reply missing validate throws a SerializationException on
        /// read, rather than defaulting to false.
        /// </summary>
        [DataMember(IsRequired=true, Order=0)] public bool validate;
        /// <summary>
        /// error is optional and stays null when the service sends none.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=1)] public string error;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class resCreditos {
        [DataMember(IsRequired=true, Order=0)] public bool validate;
        [DataMember(EmitDefaultValue=false, Order=1)] public string error;
        /// <summary>
        /// Credit figures arrive as strings, so any arithmetic needs parsing first, and each one is
        /// null when omitted.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=2)] public string creditoInicio;
        [DataMember(EmitDefaultValue=false, Order=3)] public string creditoFin;
        [DataMember(EmitDefaultValue=false, Order=4)] public string creditoActual;
    }

    [DataContract(Namespace="http://eltavo.com/")]
    public class resCreditosActualizar {
        [DataMember(IsRequired=true, Order=0)] public bool validate;
        /// <summary>
        /// Order here is validate, mensaje, error, so error sits at Order 2, not at Order 1 as in
        /// resLicencias and resCreditos.
        /// </summary>
        [DataMember(EmitDefaultValue=false, Order=1)] public string mensaje;
        [DataMember(EmitDefaultValue=false, Order=2)] public string error;
    }

    // Tipos de respuesta de operaciones que este proyecto no llama.
    [DataContract(Namespace="http://eltavo.com/")]
    public class resUsuarios {
    }

    /// <summary>
    /// Like resUsuarios, this declares no data members, so DataContractSerializer skips whatever
    /// the reply holds for it and getCreditosDetalle yields at most an empty object.
    /// </summary>
    [DataContract(Namespace="http://eltavo.com/")]
    public class resCreditosDetalle {
    }

    /// <summary>
    /// resUpdatePass is shared by setPassUser and CambioPassword and likewise reads back empty.
    /// </summary>
    [DataContract(Namespace="http://eltavo.com/")]
    public class resUpdatePass {
    }

    /// <summary>
    /// Declares no members, so an instance only shows that a result element was present.
    /// </summary>
    [DataContract(Namespace="http://eltavo.com/")]
    public class resImagen {
    }
}
