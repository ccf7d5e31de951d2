namespace cfdiEltavoCancelacion.Modelos
{
    // Filtros del grid de peticiones de cancelación (campos txtBusqueda*/cmbBusqueda*, fechas yyyyMMdd)
    public class Busqueda
    {
        public string Uuid { get; set; }
        public string Estatus { get; set; }
        public string FechaInicio { get; set; }
        public string FechaFinal { get; set; }
        public string FiltroCancelaciones { get; set; }
    }
}
