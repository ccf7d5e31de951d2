// Stand-in for the licence SOAP service of 005 (namespace http://eltavo.com/, basicHttpBinding, SOAP 1.1,
// POST /licencia). It always refuses: validarLicencia, validarCreditos and updateCreditos answer
// validate=false with the reason, for the RFC and application that the request names.
using System.Xml.Linq;

static class Licencia
{
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    static readonly XNamespace Eltavo = "http://eltavo.com/";

    public static void Map(WebApplication app, string records)
    {
        app.MapPost("/licencia", async (HttpRequest request) =>
        {
            var body = XDocument.Parse(await new StreamReader(request.Body).ReadToEndAsync());
            var operacion = body.Root.Element(Soap + "Body").Elements().First();
            string Valor(string nombre) => operacion.Element(Eltavo + nombre)?.Value;
            string error = $"Sin licencia valida para el RFC {Valor("rfc") ?? Valor("rfcEmisor")} en la aplicacion {Valor("aplicacionId") ?? Valor("idAplicacion")}";
            // The operation comes from the body's first element, not the SOAPAction header that
            // WCF routes by; an unknown one gets a bare 400, where SOAP 1.1 calls for status 500
            // with a Fault.
            XElement resultado = operacion.Name.LocalName switch
            {
                "validarLicencia" => Resultado("validarLicencia", new XElement(Eltavo + "error", error)),
                "validarCreditos" => Resultado("validarCreditos", new XElement(Eltavo + "error", error),
                    new XElement(Eltavo + "creditoInicio", "0"), new XElement(Eltavo + "creditoFin", "0"), new XElement(Eltavo + "creditoActual", "0")),
                "updateCreditos" => Resultado("updateCreditos", new XElement(Eltavo + "mensaje", "Creditos no actualizados."), new XElement(Eltavo + "error", error)),
                _ => null
            };
            if (resultado == null)
                return Results.BadRequest();
            var respuesta = new XElement(Soap + "Envelope", new XElement(Soap + "Body", resultado));
            return Results.Text(respuesta.ToString(SaveOptions.DisableFormatting), "text/xml; charset=utf-8");
        });
    }

    // <opResponse><opResult><validate>false</validate>...</opResult></opResponse>
    static XElement Resultado(string operacion, params XElement[] campos) =>
        new XElement(Eltavo + (operacion + "Response"), new XElement(Eltavo + (operacion + "Result"),
            new XElement(Eltavo + "validate", "false"), campos));
}
