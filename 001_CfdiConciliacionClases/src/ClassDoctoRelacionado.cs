/*
 * Data holder for one IdDocumento with its NumParcialidad and ImpPagado, plus a CfdId that only
 * code in this assembly can read or set.
 */
using System;

namespace CfdiConciliacion.Clases
{
    public class ClassDoctoRelacionado
    {
        private String strCfdId = String.Empty;
        private String strIdDocumento = String.Empty;
        /// <summary>
        /// Holds an int and starts at zero, so an unset object reads as instalment 0.
        /// </summary>
        private int strNumParcialidad = 0;
        private decimal strImpPagado = 0;
        internal String CfdId { get { return strCfdId; } set { strCfdId = value; } }
        public String IdDocumento { get { return strIdDocumento; } set { strIdDocumento = value; } }
        public int NumParcialidad { get { return strNumParcialidad; } set { strNumParcialidad = value; } }
        public decimal ImpPagado { get { return strImpPagado; } set { strImpPagado = value; } }
    }
}
