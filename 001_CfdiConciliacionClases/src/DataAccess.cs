using System;
using System.Data.SqlClient;
using dataBase;

namespace CfdiConciliacion.Clases
{
    /// <summary>
    /// Wraps calls to sp_dllConciliacion; Error holds the cleaned message from the last call, which
    /// every call clears first.
    /// </summary>
    public class DataAccess
    {
        dataBase.dataBase db = new dataBase.dataBase();
        private String strError = String.Empty;
        private String strConexion = String.Empty;
        private String strConexionLic = String.Empty;

        public String Error { get { return strError; } }
        public String Conexion { get { return strConexion; } set { strConexion = value; } }
        public String ConexionLic { get { return strConexionLic; } set { strConexionLic = value; } }

        /// <summary>
        /// Reverts one payment instalment of an invoice; returns false and sets Error on any
        /// failure rather than throwing.
        /// </summary>
        public bool RollBackCrp(String cfdId, int parcialidad, decimal impPagado)
        {
            strError = String.Empty;
            SqlParameter[] arrParams = new SqlParameter[4];
            
            try
            {
                // The @opcion value selects the branch inside the shared stored procedure, so it
                // must match the procedure's text exactly.
                arrParams[0] = new SqlParameter("@opcion", "RollBackCrp");
                arrParams[1] = new SqlParameter("@cfdId", cfdId);
                arrParams[2] = new SqlParameter("@parcialidadPago", parcialidad);
                arrParams[3] = new SqlParameter("@montoPago", impPagado);

                if (!db.SqlExecuteSp(strConexion, "sp_dllConciliacion", arrParams, 30))
                {
                    // Quotes and slashes are removed and newlines become spaces, so the message
                    // stays one line without those characters.
                    strError = db._dbError.Replace("'", String.Empty).Replace("/", String.Empty).Replace(Environment.NewLine, " ").Trim();
                    return false;
                }

                return true;
		    } catch (Exception ex)
            {
                // Exceptions get the same cleanup as database errors, so callers read one format
                // either way.
                strError = ex.Message.Replace("'", String.Empty).Replace("/", String.Empty).Replace(Environment.NewLine, " ").Trim();
                return false;
            }
        }

        public bool RollBackEgreso(String cfdId, decimal monto)
        {
            strError = String.Empty;
            SqlParameter[] arrParams = new SqlParameter[3];

            try
            {
                arrParams[0] = new SqlParameter("@opcion", "RollBackEgreso");
                arrParams[1] = new SqlParameter("@cfdId", cfdId);
                arrParams[2] = new SqlParameter("@montoEgreso", monto);

                if (!db.SqlExecuteSp(strConexion, "sp_dllConciliacion", arrParams, 30))
                {
                    strError = db._dbError.Replace("'", String.Empty).Replace("/", String.Empty).Replace(Environment.NewLine, " ").Trim();
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                strError = ex.Message.Replace("'", String.Empty).Replace("/", String.Empty).Replace(Environment.NewLine, " ").Trim();
                return false;
            }
        }
    }
}
