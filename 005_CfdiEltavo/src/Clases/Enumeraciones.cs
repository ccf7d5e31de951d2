using System;

namespace CfdiEltavo.Clases
{
    /// <summary>
    /// Busca el valor de un atributo del comprobante en un catalogo escrito como enumeracion, cuyos
    /// miembros se llaman "Item" + clave (CatFranjaFronteriza.c_CodigoPostal, c_ClaveProdServ).
    /// </summary>
    public class Enumeraciones
    {
        /// <summary>
        /// true si value es una clave del catalogo T; result recibe el miembro. fieldName es el
        /// nombre del atributo que se busca (el que llama lo usa en su mensaje).
        /// </summary>
        public bool GetEnum<T>(string value, string fieldName, out T result) where T : struct
        {
            result = default(T);
            string strNombre = "Item" + (value ?? string.Empty).Trim();
            if (!Enum.IsDefined(typeof(T), strNombre))
            {
                return false;
            }
            result = (T)Enum.Parse(typeof(T), strNombre);
            return true;
        }
    }
}
