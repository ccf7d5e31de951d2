/*
 * EstatusId is numeric while the other status fields are strings; Error starts as an empty string
 * rather than null, so it can be tested or concatenated without a null check.
 */
namespace cfdiEltavoCancelacion.Modelos
{
    // Resultado de enviar una respuesta al PAC
    public class Respuesta
    {
        public int EstatusId { get; set; }
        public string CanRespuesta { get; set; }
        public string EstatusUuid { get; set; }
        public string EstatusDesc { get; set; }
        public string Acuse { get; set; }
        public string Error { get; set; } = string.Empty;
    }
}
