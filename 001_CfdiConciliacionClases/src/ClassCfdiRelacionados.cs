/*
 * Data holder pairing a CfdiRelacionado string with a Monto amount, plus a CfdId settable only
 * within this assembly; all start empty or zero.
 */
using System;

namespace CfdiConciliacion.Clases
{
    public class ClassCfdiRelacionados
    {
        private String strCfdiRelacionado = String.Empty;
        private decimal decMonto = 0;
        private String strCfdId = String.Empty;
        public String CfdiRelacionado { get { return strCfdiRelacionado; } set { strCfdiRelacionado = value; } }
        public decimal Monto { get { return decMonto; } set { decMonto = value; } }
        internal String CfdId { get { return strCfdId; } set { strCfdId = value; } }
    }
}
