/*
 * Holds one payment record as a plain mutable object. PublicarPago.ProcesarPago reads its Uuid,
 * Parcialidad, MontoPago and FechaPago and passes them to the data layer.
 */
namespace CfdiConciliacion.Clases
{
    public class ClassPago
    {

        /// <summary>
        /// The date is kept as text and passed unchanged to DataAccess.InsPagos, so its format is
        /// whatever the caller supplied.
        /// </summary>
        public string FechaPago
        {
            get { return strFechaPago; }
            set { strFechaPago = value; }
        }
        public decimal MontoPago
        {
            get { return decMontoPago;}
            set { decMontoPago = value;}
        }

        public int Parcialidad
        {
            get { return intParcialidad;}
            set { intParcialidad = value;}
        }

        public string Uuid
        {
            get { return strUuid; }
            set { strUuid = value;}
        }

        public string Mensaje
        {
            get { return strMensaje; }
            set { strMensaje = value; }
        }

        public string Factoraje
        {
            get { return strFactoraje; }
            set { strFactoraje = value; }
        }

        /// <summary>
        /// Text fields start as empty strings, so unset properties read as empty strings rather
        /// than null.
        /// </summary>
        private string strFechaPago = string.Empty;
        private decimal decMontoPago = 0;
        private int intParcialidad = 0;
        private string strUuid  = string.Empty;
        private string strMensaje = string.Empty;
        private string strFactoraje = string.Empty;

    }
}
