/*
 * Sends reconciliation, rollback, user-unblock and upload-logging requests to the stored procedure
 * sp_dllConciliacion, choosing its branch through the @opcion parameter and calling it through one
 * shared dataBase.dataBase helper. Every public method returns true or false, and on failure
 * leaves a cleaned message in Error, which the next call overwrites. ValidarCRP and ValidarEgreso
 * turn an invoice UUID into a cfdId, and ConciliaCRP, ConciliaEgreso and the RollBack methods are
 * keyed by that cfdId rather than the UUID. Every call runs on Conexion except
 * desbloqueoUsuarioNube, which runs on ConexionLic.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using dataBase;

namespace CfdiConciliacion.Clases
{
    public class DataAccess
    {
        /// <summary>
        /// One helper instance serves every call; its _dbError is read after a failed SqlExecuteSp
        /// to fill Error.
        /// </summary>
        dataBase.dataBase db = new dataBase.dataBase();
        /// <summary>
        /// Empty after a successful call; after a failure it holds the cleaned message from the
        /// helper, from an exception, or about a missing invoice.
        /// </summary>
        private String strError = String.Empty;
        private String strConexion = String.Empty;
        private String strConexionLic = String.Empty;

        public String Error { get { return strError; } }
        public String Conexion { get { return strConexion; } set { strConexion = value; } }
        public String ConexionLic { get { return strConexionLic; } set { strConexionLic = value; } }

        public bool RollBackCrp(String cfdId, int parcialidad, decimal impPagado)
        {
            // Reset first so Error never carries a message from an earlier call into this one.
            strError = String.Empty;
            // One slot per parameter set below; @opcion selects the RollBackCrp branch of the
            // procedure.
            SqlParameter[] arrParams = new SqlParameter[4];
            
            try
            {
                arrParams[0] = new SqlParameter("@opcion", "RollBackCrp");
                arrParams[1] = new SqlParameter("@cfdId", cfdId);
                arrParams[2] = new SqlParameter("@parcialidadPago", parcialidad);
                arrParams[3] = new SqlParameter("@montoPago", impPagado);

                // This overload takes no DataTable, unlike the one EjecutarSp calls.
                if (!db.SqlExecuteSp(strConexion, "sp_dllConciliacion", arrParams, 30))
                {
                    // Apostrophes and slashes are removed and platform newlines become spaces
                    // before trimming, e.g. "It's a/b", newline, "fail" becomes "Its ab fail".
                    strError = db._dbError.Replace("'", String.Empty).Replace("/", String.Empty).Replace(Environment.NewLine, " ").Trim();
                    return false;
                }

                return true;
		    } catch (Exception ex)
            {
                // Any exception is caught, not rethrown, and becomes false with its message
                // cleaned the same way.
                strError = ex.Message.Replace("'", String.Empty).Replace("/", String.Empty).Replace(Environment.NewLine, " ").Trim();
                return false;
            }
        }

        /// <summary>
        /// Sends the cfdId and amount under the RollBackEgreso branch, the same two values
        /// ConciliaEgreso takes; errors are handled as in RollBackCrp.
        /// </summary>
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

        /// <summary>
        /// Runs one branch of sp_dllConciliacion on the given connection; datos receives the
        /// rows it returns. Errors are cleaned as in RollBackCrp.
        /// </summary>
        private bool EjecutarSp(String conexion, SqlParameter[] arrParams, ref DataTable datos)
        {
            strError = String.Empty;
            try
            {
                // datos is passed by ref so the helper can fill it; callers that need no rows
                // still pass a fresh table.
                if (!db.SqlExecuteSp(conexion, "sp_dllConciliacion", arrParams, ref datos, 30))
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

        /// <summary>
        /// Records the published payment of one instalment of the invoice with this UUID.
        /// </summary>
        public bool InsPagos(String uuid, int parcialidad, decimal montoPago, String fechaPago, String usuario)
        {
            // Any returned rows are discarded; only success matters. fechaPago is sent as a string
            // parameter, so any date parsing happens in the procedure.
            DataTable dt = new DataTable();
            return EjecutarSp(strConexion, new SqlParameter[] { new SqlParameter("@opcion", "InsPagos"), new SqlParameter("@uuid", uuid),
                new SqlParameter("@parcialidadPago", parcialidad), new SqlParameter("@montoPago", montoPago),
                new SqlParameter("@fechaPago", fechaPago), new SqlParameter("@usuario", usuario) }, ref dt);
        }

        /// <summary>
        /// Checks that the instalment can be applied to the invoice with this UUID; cfdId gets its id.
        /// </summary>
        public bool ValidarCRP(String idDocumento, decimal impPagado, int numParcialidad, out String cfdId)
        {
            // SqlParameter infers each type from its value: the UUID as text, the instalment as
            // int, the amount as decimal.
            DataTable dt = new DataTable();
            bool ok = EjecutarSp(strConexion, new SqlParameter[] { new SqlParameter("@opcion", "ValidarCRP"), new SqlParameter("@uuid", idDocumento),
                new SqlParameter("@parcialidadPago", numParcialidad), new SqlParameter("@montoPago", impPagado) }, ref dt);
            // A successful call with no rows is treated as a missing invoice and becomes a failure
            // with its own message; the && keeps Rows from being read after a failed call.
            if (ok && dt.Rows.Count == 0) { strError = "No existe la factura con UUID " + idDocumento; ok = false; }
            // Only the first row's cfdId column is used; on failure cfdId is the empty string, so
            // check the return value before using it.
            cfdId = ok ? dt.Rows[0]["cfdId"].ToString() : String.Empty;
            return ok;
        }

        /// <summary>
        /// Applies the paid instalment to the invoice's balance.
        /// </summary>
        public bool ConciliaCRP(String cfdId, int numParcialidad, decimal impPagado)
        {
            DataTable dt = new DataTable();
            // Keyed by the cfdId that ValidarCRP returns, not by UUID, with the same instalment
            // and amount that were validated.
            return EjecutarSp(strConexion, new SqlParameter[] { new SqlParameter("@opcion", "ConciliaCRP"), new SqlParameter("@cfdId", cfdId),
                new SqlParameter("@parcialidadPago", numParcialidad), new SqlParameter("@montoPago", impPagado) }, ref dt);
        }

        /// <summary>
        /// Checks that the credit amount can be offset on the invoice with this UUID; cfdId gets its id.
        /// </summary>
        public bool ValidarEgreso(String uuidRelacionado, decimal monto, out String cfdId)
        {
            DataTable dt = new DataTable();
            bool ok = EjecutarSp(strConexion, new SqlParameter[] { new SqlParameter("@opcion", "ValidarEgreso"), new SqlParameter("@uuid", uuidRelacionado),
                new SqlParameter("@montoEgreso", monto) }, ref dt);
            // Same empty-result rule as ValidarCRP: no row means no invoice with that UUID.
            if (ok && dt.Rows.Count == 0) { strError = "No existe la factura con UUID " + uuidRelacionado; ok = false; }
            cfdId = ok ? dt.Rows[0]["cfdId"].ToString() : String.Empty;
            return ok;
        }

        /// <summary>
        /// Adds the credit amount to the invoice's offset total.
        /// </summary>
        public bool ConciliaEgreso(String cfdId, decimal monto)
        {
            DataTable dt = new DataTable();
            // Keyed by cfdId, taking the same two values as RollBackEgreso.
            return EjecutarSp(strConexion, new SqlParameter[] { new SqlParameter("@opcion", "ConciliaEgreso"), new SqlParameter("@cfdId", cfdId),
                new SqlParameter("@montoEgreso", monto) }, ref dt);
        }

        /// <summary>
        /// Unblocks the user in the Conexion database (local installation).
        /// </summary>
        public bool desbloqueoUsuarioLocal(String usuario, String usuarioId)
        {
            DataTable dt = new DataTable();
            return EjecutarSp(strConexion, new SqlParameter[] { new SqlParameter("@opcion", "desbloqueoUsuarioLocal"), new SqlParameter("@usuario", usuario),
                new SqlParameter("@usuarioId", usuarioId) }, ref dt);
        }

        /// <summary>
        /// Unblocks the user in the licence database, ConexionLic (cloud).
        /// </summary>
        public bool desbloqueoUsuarioNube(String usuario, String usuarioId)
        {
            DataTable dt = new DataTable();
            // The only call made on ConexionLic, so that property must be set before this method
            // is used.
            return EjecutarSp(strConexionLic, new SqlParameter[] { new SqlParameter("@opcion", "desbloqueoUsuarioNube"), new SqlParameter("@usuario", usuario),
                new SqlParameter("@usuarioId", usuarioId) }, ref dt);
        }

        /// <summary>
        /// Logs an uploaded file: name, user and bytes.
        /// </summary>
        public bool insBitacora(String fileName, String usuario, byte[] archivo)
        {
            DataTable dt = new DataTable();
            // The byte array goes whole as one parameter, which SqlParameter types as binary, so a
            // large file is sent in a single call.
            return EjecutarSp(strConexion, new SqlParameter[] { new SqlParameter("@opcion", "insBitacora"), new SqlParameter("@nombreArchivo", fileName),
                new SqlParameter("@usuario", usuario), new SqlParameter("@archivo", archivo) }, ref dt);
        }
    }
}
