// Stand-in for SAT's CFDI status service ConsultaCFDIService (basicHttpBinding, SOAP 1.1, POST /sat).
// Consulta(expresionImpresa) answers the state of the UUID in the expression (id=...) from its record:
//   sat-uuids.txt  one "UUID|Estado" a line (Estado as SAT words it: Vigente, Cancelado)
// A UUID not on record gets SAT's "not found" answer.
using System.Web;
using System.Xml.Linq;

static class Sat
{
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    static readonly XNamespace Tempuri = "http://tempuri.org/";
    static readonly XNamespace Dc = "http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio";

    public static void Map(WebApplication app, string records)
    {
        app.MapPost("/sat", async (HttpRequest request) =>
        {
            var body = XDocument.Parse(await new StreamReader(request.Body).ReadToEndAsync());
            string expresion = body.Descendants(Tempuri + "expresionImpresa").FirstOrDefault()?.Value ?? "";
            string uuid = HttpUtility.ParseQueryString(expresion.TrimStart('?'))["id"] ?? "";
            var archivo = Path.Combine(records, "sat-uuids.txt");
            string estado = (File.Exists(archivo) ? File.ReadAllLines(archivo) : new string[0])
                .Select(l => l.Split('|')).Where(c => c.Length > 1 && c[0].Trim().Equals(uuid.Trim(), StringComparison.OrdinalIgnoreCase))
                .Select(c => c[1].Trim()).FirstOrDefault();
            var (codigo, texto) = estado == null ? ("N - 602: Comprobante no encontrado.", "No Encontrado")
                                                 : ("S - Comprobante obtenido satisfactoriamente.", estado);
            var respuesta = new XElement(Soap + "Envelope", new XElement(Soap + "Body",
                new XElement(Tempuri + "ConsultaResponse", new XElement(Tempuri + "ConsultaResult",
                    new XAttribute(XNamespace.Xmlns + "a", Dc.NamespaceName),
                    new XElement(Dc + "CodigoEstatus", codigo), new XElement(Dc + "Estado", texto)))));
            return Results.Text(respuesta.ToString(SaveOptions.DisableFormatting), "text/xml; charset=utf-8");
        });
    }
}
