using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace dllCatCCE
{
    /// <summary>
    /// Catalogos de domicilios y paises del complemento de Comercio Exterior 1.1, leidos de archivos
    /// en PathCatalogos. Cada catalogo es un archivo de texto UTF-8 (nombre del catalogo + ".txt"),
    /// una fila por linea, campos separados por tabulador; la primera linea es el encabezado:
    /// c_Estado.txt (clave, pais), c_Municipio.txt (clave, estado), c_Localidad.txt (clave, estado),
    /// c_Colonia.txt (clave, codigo postal), c_CodigoPostal.txt (clave, estado, municipio, localidad)
    /// y c_Pais.txt (clave, descripcion, formato del NumRegIdTrib como expresion regular, version).
    /// Las columnas que siguen a las nombradas (por ejemplo una descripcion) no se leen.
    /// </summary>
    public class Enumeracion
    {
        private string _strPathCatalogos = string.Empty;

        public string PathCatalogos
        {
            get { return _strPathCatalogos; }
            set { _strPathCatalogos = value; }
        }

        public bool c_Estado(string estado, string pais)
        {
            return Existe("c_Estado", estado, pais);
        }

        public bool c_Municipio(string municipio, string estado)
        {
            return Existe("c_Municipio", municipio, estado);
        }

        public bool c_Localidad(string localidad, string estado)
        {
            return Existe("c_Localidad", localidad, estado);
        }

        public bool c_Colonia(string colonia, string codigoPostal)
        {
            return Existe("c_Colonia", colonia, codigoPostal);
        }

        /// <summary>
        /// La localidad vacia (el domicilio no la trae) solo coincide con una fila sin localidad.
        /// </summary>
        public bool c_CodigoPostal(string codigoPostal, string estado, string municipio, string localidad)
        {
            return Existe("c_CodigoPostal", codigoPostal, estado, municipio, localidad);
        }

        public bool c_Pais(string pais, ref string descripcion, ref string formato, ref string version)
        {
            string[] fila = Leer("c_Pais").FirstOrDefault(f => f[0] == pais);
            if (fila == null)
            {
                return false;
            }
            descripcion = Campo(fila, 1);
            formato = Campo(fila, 2);
            version = Campo(fila, 3);
            return true;
        }

        // true si alguna fila trae los valores en sus primeras columnas.
        private bool Existe(string catalogo, params string[] valores)
        {
            return Leer(catalogo).Any(f => valores.Select((v, i) => Campo(f, i) == (v ?? string.Empty).Trim()).All(b => b));
        }

        private static string Campo(string[] fila, int indice)
        {
            return indice < fila.Length ? fila[indice].Trim() : string.Empty;
        }

        private IEnumerable<string[]> Leer(string catalogo)
        {
            return File.ReadAllLines(_strPathCatalogos + catalogo + ".txt", Encoding.UTF8).Skip(1).Where(l => l.Trim().Length > 0).Select(l => l.Split('\t'));
        }
    }
}
