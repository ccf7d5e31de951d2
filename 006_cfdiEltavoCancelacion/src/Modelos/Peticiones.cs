using System.Collections.Generic;

namespace cfdiEltavoCancelacion.Modelos
{
    // Varias respuestas a peticiones de cancelación
    public class Peticiones
    {
        public List<AceptacionRechazo> AceptacionRechazo { get; set; }
    }
}
