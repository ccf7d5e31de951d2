namespace cfdiEltavoCancelacion.Clases
{
    public class Version
    {
        // Versión de la librería, tomada del ensamblado
        public static readonly string VersionDll = typeof(Version).Assembly.GetName().Version.ToString();
    }
}
