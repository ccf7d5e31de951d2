/*
 * Inserts a batch of payments through DataAccess and records the outcome for each one.
 * ProcesarPago copies Conexion into the shared DataAccess instance and calls InsPagos for each
 * ClassPago in array order. UUIDs that succeed go into UuidsCorrecto, and each failure appends an
 * HTML line with the UUID and da.Error to UuidsError. After the loop it sets Resultado, and on any
 * failure it also sets ErrorClase, ErrorMetodo and ErrorCodigo. Conexion must be set before
 * ProcesarPago is called.
 */
using System.Collections.Generic;

namespace CfdiConciliacion.Clases
{
    public class PublicarPago
    {

        public string Conexion
        {
            get { return strConexion; }
            set { strConexion = value; }
        }

        public string ErrorClase
        {
            get { return strErrorClase; }
        }

        public string ErrorMetodo
        {
            get { return strErrorMetodo; }
        }

        public string ErrorCodigo
        {
            get { return strErrorCodigo; }
        }

        public string Resultado
        {
            get { return strResultado; }
        }

        public string UuidsError
        {
            get { return strUuidsError; }
        }

        public List<string> UuidsCorrecto
        {
            get { return listUuidsCorrecto; }
        }

        /// <summary>
        /// Returns true only when every insert succeeds. A failed insert does not stop the loop, so
        /// later payments are still attempted, and an empty array returns true.
        /// </summary>
        public bool ProcesarPago(ClassPago[] arrPagos, string Usuario)

        {
            da.Conexion = Conexion;
            for (int i=0; i <= arrPagos.Length -1;i++)
            {
                if (da.InsPagos(arrPagos[i].Uuid, arrPagos[i].Parcialidad, arrPagos[i].MontoPago, arrPagos[i].FechaPago, Usuario))
                  {
                    listUuidsCorrecto.Add(arrPagos[i].Uuid);

                }
                    
                else
                {
                    strUuidsError += "UUID: " + arrPagos[i].Uuid + " - " + da.Error + "<br>";
                }
                

            }
            // Failure is detected from the accumulated error text. For example, three payments
            // with one failure give "Total correctos: 2" and return false.
            if (strUuidsError.Length > 0)
            {
                strErrorClase = "LecturaLayout";
                strErrorMetodo = "ProcesarPago";
                strErrorCodigo = "1101-1";
                strResultado = "El documento contiene pagos con errores.<br>Total correctos: " + listUuidsCorrecto.Count.ToString() + ". Favor de revisar el log de error.";
                return false;
            }
            else
            {
                strResultado = "Pagos cargados correctamente";
                return true;
                
            }
        }

        /// <summary>
        /// The list and the error string are never cleared, so reusing one instance adds each new
        /// batch to the earlier results.
        /// </summary>
        private DataAccess da = new DataAccess();
        private string strConexion = string.Empty;
        private string strErrorClase = string.Empty;
        private string strErrorMetodo = string.Empty;
        private string strErrorCodigo = string.Empty;
        private string strResultado = string.Empty;
        private string strUuidsError = string.Empty;
        private List<string> listUuidsCorrecto = new List<string>();
    }
}
