/*
 * Holds two on/off run modes, each followed by its time setting as a string; nothing here keeps
 * both from being set at once.
 */
namespace cfdiEltavoCancelacion.Modelos
{
    // Programación del proceso automático de peticiones
    public class ConfiguracionPeticiones
    {
        public bool EjecucionDiaria { get; set; }
        public string HoraEjecucion { get; set; }
        public bool EjecucionHora { get; set; }
        public string RangoHora { get; set; }
        public string Usuario { get; set; }
    }
}
