// Stand-in for the PAC's accept/reject WCF service "AceptacionRechazo" that 006 calls (basicHttpBinding,
// SOAP 1.1, POST /pac/AceptacionRechazo.svc). It checks the user and password, checks the XML signature
// of the request against the certificate inside it, and answers per UUID with SAT's codes from its records:
//   pac-usuarios.txt    one "usuario|contraseña" a line
//   pac-peticiones.txt  one "UUID|RFC receptor" a line for each pending cancellation request; the
//                       answer given is appended to the line ("|Aceptacion" or "|Rechazo"; any other is refused).
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;
using System.Xml.Linq;

static class Pac
{
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    static readonly XNamespace Tempuri = "http://tempuri.org/";
    static readonly XNamespace Dc = "http://schemas.datacontract.org/2004/07/AceptacionRechazo";
    static readonly XNamespace Sat = "http://cancelacfd.sat.gob.mx";
    static readonly object Candado = new object();

    public static void Map(WebApplication app, string records)
    {
        app.MapPost("/pac/AceptacionRechazo.svc", async (HttpRequest request) =>
        {
            var body = XDocument.Parse(await new StreamReader(request.Body).ReadToEndAsync());
            // Each request to this address is handled as the accept/reject call, and each field is
            // read from the first element of that name anywhere in the body, whereas WCF routes by
            // the SOAPAction header and reads parameters from the operation's own element.
            string Valor(string nombre) => body.Descendants().FirstOrDefault(e => e.Name.LocalName == nombre)?.Value;
            XElement resultado;
            lock (Candado)
                resultado = AceptarRechazar(records, Valor("Usuario"), Valor("Contrasena"), Valor("XmlSolicitud"));
            var respuesta = new XElement(Soap + "Envelope", new XElement(Soap + "Body",
                new XElement(Tempuri + "IResponse", resultado)));
            return Results.Text(respuesta.ToString(SaveOptions.DisableFormatting), "text/xml; charset=utf-8");
        });
    }

    static XElement AceptarRechazar(string records, string usuario, string contrasena, string xmlSolicitud)
    {
        var usuarios = Path.Combine(records, "pac-usuarios.txt");
        if (!File.Exists(usuarios) || !File.ReadAllLines(usuarios).Contains(usuario + "|" + contrasena))
            return Resultado(false, "Usuario o contraseña inválidos", null, null);
        var solicitud = new XmlDocument { PreserveWhitespace = true };
        solicitud.LoadXml(xmlSolicitud ?? "");
        if (!FirmaValida(solicitud))
            return Resultado(false, "El sello de la solicitud no es válido", null, null);

        var ns = new XmlNamespaceManager(solicitud.NameTable);
        ns.AddNamespace("s", Sat.NamespaceName);
        string rfcReceptor = solicitud.DocumentElement.GetAttribute("RfcReceptor");
        string uuid = solicitud.SelectSingleNode("/s:SolicitudAceptacionRechazo/s:Folios/s:UUID", ns)?.InnerText;
        string respuesta = solicitud.SelectSingleNode("/s:SolicitudAceptacionRechazo/s:Folios/s:Respuesta", ns)?.InnerText;
        if (respuesta != "Aceptacion" && respuesta != "Rechazo")
            return Resultado(false, "La respuesta debe ser Aceptacion o Rechazo", null, null);

        // SAT's code from the pending request of the UUID
        var archivo = Path.Combine(records, "pac-peticiones.txt");
        var lineas = File.Exists(archivo) ? File.ReadAllLines(archivo) : new string[0];
        int i = Array.FindIndex(lineas, l => l.Split('|')[0].Equals(uuid, StringComparison.OrdinalIgnoreCase)
                                             && l.Split('|').ElementAtOrDefault(1) == rfcReceptor);
        string codigo, descripcion;
        if (i < 0)
            (codigo, descripcion) = ("1001", "No existen peticiones de cancelación en espera de respuesta para el uuid");
        else if (lineas[i].Split('|').Length > 2)
            (codigo, descripcion) = ("1002", "Ya se recibió una respuesta para la petición de cancelación del uuid");
        else
        {
            (codigo, descripcion) = ("1000", "Se recibió la respuesta de la petición de forma exitosa");
            lineas[i] += "|" + respuesta;
            File.WriteAllLines(archivo, lineas);
        }
        var acuse = new XElement(Sat + "AcuseAceptacionRechazo",
            new XAttribute("Fecha", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss")), new XAttribute("RfcReceptor", rfcReceptor),
            new XElement(Sat + "Folios", new XElement(Sat + "UUID", uuid), new XElement(Sat + "EstatusUUID", codigo),
                new XElement(Sat + "Respuesta", respuesta)));
        var folio = new XElement(Dc + "Folio", new XElement(Dc + "EstatusDesc", descripcion),
            new XElement(Dc + "EstatusUUID", codigo), new XElement(Dc + "Respuesta", respuesta));
        return Resultado(true, null, acuse.ToString(SaveOptions.DisableFormatting), folio);
    }

    static bool FirmaValida(XmlDocument solicitud)
    {
        try
        {
            var firma = (XmlElement)solicitud.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0];
            var certificado = solicitud.GetElementsByTagName("X509Certificate", SignedXml.XmlDsigNamespaceUrl)[0];
            var signedXml = new SignedXml(solicitud);
            signedXml.LoadXml(firma);
            return signedXml.CheckSignature(X509CertificateLoader.LoadCertificate(Convert.FromBase64String(certificado.InnerText)), true);
        }
        catch (Exception)
        {
            return false;
        }
    }

    // The members of the Resultado data contract, in DataContractSerializer's order
    static XElement Resultado(bool success, string errDesc, string acuseSat, XElement folio) =>
        new XElement(Tempuri + "resultado", new XAttribute(XNamespace.Xmlns + "a", Dc.NamespaceName),
            new XElement(Dc + "AcuseSat", acuseSat), new XElement(Dc + "ErrDesc", errDesc),
            folio == null ? null : new XElement(Dc + "Respuesta", new XElement(Dc + "Folios", folio)),
            new XElement(Dc + "Success", success ? "true" : "false"));
}
