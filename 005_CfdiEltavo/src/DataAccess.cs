/*
 * Runs lookups against one SQL Server stored procedure, sp_dllValidacion: each public method sends
 * an @opcion value that picks the operation, plus the filter values it needs, and hands back the
 * resulting rows in a DataTable. Every method follows the same path: clear the stored error, build
 * a fresh table and a parameter array sized to its parameters, run the procedure through the
 * shared dataBase helper, and report success as a bool. On failure the reason lands in _error,
 * copied either from the helper's _dbError or from a caught exception, and callers read it through
 * Error.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using dataBase;

namespace CfdiEltavo
{
    /// <summary>
    /// One instance holds a single helper and a single error slot across all calls. A failed call's
    /// message survives only until the next call on the same instance clears it, and threads using
    /// one instance share that slot.
    /// </summary>
    class DataAccess
    {
        private string _Query = string.Empty;
        /// <summary>
        /// Holds the reason for the last failure and is reset to empty at the start of every
        /// method, so an empty value after a true return means that call succeeded.
        /// </summary>
        private string _error = string.Empty;
        /// <summary>
        /// The setter adds a prefix, so setting "timeout" stores "[DataAccess] timeout". The
        /// methods below assign _error directly, so the messages they store carry no prefix.
        /// </summary>
        public string Error { get { return _error; } set { _error = "[DataAccess] " + value; } }
        /// <summary>
        /// Created once with the instance and reused by every query; its _dbError is read after a
        /// failed run to explain the failure.
        /// </summary>
        dataBase.dataBase db = new dataBase.dataBase();

        #region AccesoSql

        /// <summary>
        /// Fetches rows for a given RFC and certificate serial number; the rfc and noSerie strings
        /// go to the procedure unchanged.
        /// </summary>
        public bool Certificados(string rfc, string noSerie, string _sqlConexion, string _sqlTimeout, out DataTable dt)
        {
            _error = string.Empty;

            // The out table is assigned before the try, so it is always set when the method
            // returns, including when it returns false.
            dt = new DataTable();
            SqlParameter[] p = new SqlParameter[3];

            try
            {
                // @opcion carries the name the procedure uses to choose which query to run; the
                // other parameters are the filters for that choice.
                p[0] = new SqlParameter("@opcion", "getCertificados");
                p[1] = new SqlParameter("@rfc", rfc);
                p[2] = new SqlParameter("@noSerie", noSerie);

                // A false result from the helper counts as failure and its error text is copied. A
                // true result returns true whether or not dt received any rows.
                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref dt, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                // Any exception inside the try, from building parameters or running the procedure,
                // becomes a false return and is not rethrown. Its message is trimmed, so " Login
                // failed. " becomes "Login failed.".
                _error = e.Message.ToString().Trim();
                return false;
            }
        }

        /// <summary>
        /// Fetches folio rows for an RFC, the only filter sent.
        /// </summary>
        public bool Folios(string rfc, string _sqlConexion, string _sqlTimeout, out DataTable dt)
        {
            _error = string.Empty;

            dt = new DataTable();
            SqlParameter[] p = new SqlParameter[2];

            try
            {
                p[0] = new SqlParameter("@opcion", "getFolios");
                p[1] = new SqlParameter("@rfc", rfc);

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref dt, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.ToString().Trim();
                return false;
            }
        }

        public bool buscarCfdi(string uuid, string _sqlConexion, string _sqlTimeout, out DataTable dt)
        {
            _error = string.Empty;

            dt = new DataTable();
            SqlParameter[] p = new SqlParameter[2];

            try
            {
                p[0] = new SqlParameter("@opcion", "buscarCfdi");
                p[1] = new SqlParameter("@uuid", uuid);

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref dt, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.ToString().Trim();
                return false;
            }
        }

        public bool buscarCfd(string serie, string folio, string rfcEmisor, string _sqlConexion, string _sqlTimeout, out DataTable dt)
        {
            _error = string.Empty;

            dt = new DataTable();
            SqlParameter[] p = new SqlParameter[4];

            try
            {
                p[0] = new SqlParameter("@opcion", "buscarCfd");
                p[1] = new SqlParameter("@serie", serie);
                p[2] = new SqlParameter("@folio", folio);
                p[3] = new SqlParameter("@rfc", rfcEmisor);

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref dt, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.ToString().Trim();
                return false;
            }
        }

        /// <summary>
        /// Takes the table by ref and replaces whatever the caller passed with a new one before the
        /// query runs, so the caller's earlier table object is neither filled nor cleared.
        /// </summary>
        public bool getMetodoPago(string _sqlConexion, ref DataTable table)
        {
            _error = string.Empty;

            SqlParameter[] p = new SqlParameter[1];
            table = new DataTable(); ;

            try
            {

                // Only @opcion is sent, so the procedure gets no filter value and the table holds
                // whatever that option returns.
                p[0] = new SqlParameter("@opcion", "getMetodoPago");

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref table, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                // Where the first four methods trim the message, these catalogue lookups strip
                // single quotes from it instead: "Invalid column 'x'" becomes "Invalid column x",
                // and surrounding spaces are kept.
                _error = e.Message.Replace("'", "");
                return false;
            }
        }

        /// <summary>
        /// Looks up a state within a country; both values are passed through as given.
        /// </summary>
        public bool getEstado(string _sqlConexion, string estado, string pais, ref DataTable table)
        {
            _error = string.Empty;

            table = new DataTable();
            SqlParameter[] p = new SqlParameter[3];

            try
            {
                p[0] = new SqlParameter("@opcion", "getEstado");
                p[1] = new SqlParameter("@estado", estado);
                p[2] = new SqlParameter("@pais", pais);

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref table, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.Replace("'", "");
                return false;
            }
        }

        /// <summary>
        /// Sends only the country, for the getEstadoPais option.
        /// </summary>
        public bool getEstadoPais(string _sqlConexion, string pais, ref DataTable table)
        {
            _error = string.Empty;

            table = new DataTable();
            SqlParameter[] p = new SqlParameter[2];

            try
            {
                p[0] = new SqlParameter("@opcion", "getEstadoPais");
                p[1] = new SqlParameter("@pais", pais);

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref table, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.Replace("'", "");
                return false;
            }
        }

        public bool getMunicipio(string _sqlConexion, string municipio, string estado, ref DataTable table)
        {
            _error = string.Empty;

            table = new DataTable();
            SqlParameter[] p = new SqlParameter[3];

            try
            {
                p[0] = new SqlParameter("@opcion", "getMunicipio");
                p[1] = new SqlParameter("@municipio", municipio);
                p[2] = new SqlParameter("@estado", estado);

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref table, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.Replace("'", "");
                return false;
            }
        }

        public bool getLocalidad(string _sqlConexion, string localidad, string estado, ref DataTable table)
        {
            _error = string.Empty;

            table = new DataTable();
            SqlParameter[] p = new SqlParameter[3];

            try
            {
                p[0] = new SqlParameter("@opcion", "getLocalidad");
                p[1] = new SqlParameter("@localidad", localidad);
                p[2] = new SqlParameter("@estado", estado);

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref table, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.Replace("'", "");
                return false;
            }
        }

        public bool getColonia(string _sqlConexion, string Colonia, string Cp, ref DataTable table)
        {
            _error = string.Empty;

            table = new DataTable();
            SqlParameter[] p = new SqlParameter[3];

            try
            {
                p[0] = new SqlParameter("@opcion", "getColonia");
                p[1] = new SqlParameter("@colonia", Colonia);
                p[2] = new SqlParameter("@cp", Cp);

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref table, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.Replace("'", "");
                return false;
            }
        }

        /// <summary>
        /// Checks a postal code. The parameter array has exactly five slots, one per SqlParameter
        /// set below.
        /// </summary>
        public bool getCp(string _sqlConexion, string Cp, string estado, string municipio, string localidad, ref DataTable table)
        {
            _error = string.Empty;

            table = new DataTable();
            SqlParameter[] p = new SqlParameter[5];

            try
            {
                // The array puts estado last, though it is the method's second argument. Each
                // value is paired with its parameter name here, so swapping two arguments at a
                // call site would send them under the wrong names.
                p[0] = new SqlParameter("@opcion", "getCp");
                p[1] = new SqlParameter("@cp", Cp);
                p[2] = new SqlParameter("@municipio", municipio);
                p[3] = new SqlParameter("@localidad", localidad);
                p[4] = new SqlParameter("@estado", estado);

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref table, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.Replace("'", "");
                return false;
            }
        }

        public bool getUnidadMedida(string _sqlConexion, string Um, ref DataTable table)
        {
            _error = string.Empty;

            table = new DataTable();
            SqlParameter[] p = new SqlParameter[2];

            try
            {
                p[0] = new SqlParameter("@opcion", "getUnidadMedida");
                p[1] = new SqlParameter("@unidadMedida", Um);
               
               

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref table, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.Replace("'", "");
                return false;
            }
        }

        public bool getPais(string _sqlConexion, string pais, ref DataTable table)
        {
            _error = string.Empty;

            table = new DataTable();
            SqlParameter[] p = new SqlParameter[2];

            try
            {
                p[0] = new SqlParameter("@opcion", "getPais");
                p[1] = new SqlParameter("@pais", pais);
                

                if (!db.SqlExecuteSp(_sqlConexion, "sp_dllValidacion", p, ref table, 30))
                {
                    _error = db._dbError;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                _error = e.Message.Replace("'", "");
                return false;
            }
        }

        #endregion

    }
}
