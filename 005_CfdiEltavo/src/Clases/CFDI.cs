namespace CfdiEltavo.Clases
{
    /// <summary>
    /// El comprobante leido, en el modelo de su version; solo uno de los miembros tiene valor.
    /// </summary>
    internal class CFDI
    {
        public Comprobante20.Comprobante comprobante20;
        public Comprobante22.Comprobante comprobante22;
        public Comprobante30.Comprobante comprobante30;
        public Comprobante32.Comprobante comprobante32;
        public Comprobante33.Comprobante comprobante33;
    }
}
