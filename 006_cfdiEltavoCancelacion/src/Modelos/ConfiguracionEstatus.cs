/*
 * Every value, date and time included, is kept as a string, and the user appears both as an id and
 * as a name.
 */
namespace cfdiEltavoCancelacion.Modelos
{
    // Respuesta automática configurada para un estatus
    public class ConfiguracionEstatus
    {
        public string EstatusId { get; set; }
        public string RespuestaAut { get; set; }
        public string UsuarioId { get; set; }
        public string Usuario { get; set; }
        public string Fecha { get; set; }
        public string Hora { get; set; }
    }
}
