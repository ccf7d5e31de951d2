/*
 * Groups what one answer to a cancellation request carries: its identifiers and answer, the PAC
 * credentials, the certificate and key as raw bytes with the certificate password, and the
 * cancellation XML.
 */
namespace cfdiEltavoCancelacion.Modelos
{
    // Respuesta del receptor ("Aceptacion" o "Rechazo") a una petición de cancelación
    public class AceptacionRechazo
    {
        public string Id { get; set; }
        public string RfcReceptor { get; set; }
        public string Uuid { get; set; }
        public string Respuesta { get; set; }
        public string UsuarioPac { get; set; }
        public string ContrasenaPac { get; set; }
        public byte[] Certificado { get; set; }
        public byte[] Key { get; set; }
        public string ContrasenaCer { get; set; }
        public string XmlCancelacion { get; set; }
    }
}
