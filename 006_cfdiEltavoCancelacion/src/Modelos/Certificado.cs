using System.Collections.Generic;

namespace cfdiEltavoCancelacion.Modelos
{
    // Certificado de sello digital del receptor con su llave y las credenciales del PAC (campos txtCertificado*)
    public class Certificado
    {
        public string Rfc { get; set; }
        public List<DatosCertificado> Datos { get; set; }
    }

    public class DatosCertificado
    {
        public byte[] Certificado { get; set; }
        public byte[] Key { get; set; }
        public string NoCertificado { get; set; }
        public string FechaVigencia { get; set; }
        public string HoraVigencia { get; set; }
        public string FechaCaducidad { get; set; }
        public string HoraCaducidad { get; set; }
        public string Contrasena { get; set; }
        public string UsuarioPac { get; set; }
        public string ContrasenaPac { get; set; }
    }
}
