/*
 * Sends each query and update through one stored procedure, sp_dllCancelacion, and picks its
 * branch with an @opcion string equal to the public method's name. Each public method builds its
 * SqlParameter list and hands it to ejecutaSp. ejecutaSp puts @opcion first, replaces null values
 * with DBNull and runs the procedure through the dataBase helper. Rows come back in the DataTable
 * passed by reference, success in the bool return and the failure text in ErrorMessage, which each
 * call clears first. Methods that only write pass a local table that is then dropped.
 */
using cfdiEltavoCancelacion.Modelos;
using dataBase;
using System;
using System.Data;
using System.Data.SqlClient;

namespace cfdiEltavoCancelacion.Clases
{
    public class DataAccess
    {
        /// <summary>
        /// One helper instance serves every call made through this object.
        /// </summary>
        dataBase.dataBase db = new dataBase.dataBase();
        private string _strErrorMessage = System.String.Empty;

        /// <summary>
        /// Holds the message from the last failed ejecutaSp call and is empty after a successful
        /// one.
        /// </summary>
        public System.String ErrorMessage
        {
            get { return _strErrorMessage; }
            set { _strErrorMessage = value; }
        }

        #region sp_dllCancelacion
        // Ejecuta la opción de sp_dllCancelacion (@opcion = nombre del método); dt recibe sus registros
        private bool ejecutaSp(string cadena, string opcion, ref DataTable dt, params SqlParameter[] parametros)
        {
            _strErrorMessage = string.Empty;
            try
            {
                // The array is one slot longer so that @opcion always sits at index 0;
                // getCertificados, for example, sends [@opcion, @rfc].
                SqlParameter[] p = new SqlParameter[parametros.Length + 1];
                p[0] = new SqlParameter("@opcion", opcion);
                for (int i = 0; i < parametros.Length; i++)
                {
                    // ADO.NET does not send a parameter whose Value is null, so nulls become
                    // DBNull and are passed as SQL NULL; this changes the caller's SqlParameter
                    // objects in place.
                    parametros[i].Value = parametros[i].Value ?? DBNull.Value;
                    p[i + 1] = parametros[i];
                }
                if (!db.SqlExecuteSp(cadena, "sp_dllCancelacion", p, ref dt, 30))
                {
                    // A failure reported by the helper is not an exception, so its text is copied
                    // from db._dbError.
                    _strErrorMessage = db._dbError;
                    return false;
                }
                return true;
            }
            catch (Exception ex)
            {
                _strErrorMessage = ex.Message.Trim();
                return false;
            }
        }

        public bool getEstatus(string cadena, ref DataTable dt)
        {
            return ejecutaSp(cadena, "getEstatus", ref dt);
        }

        public bool getCancelaciones(string cadena, Busqueda oBusqueda, ref DataTable dt)
        {
            // Any Busqueda filter left null reaches the procedure as SQL NULL through the DBNull
            // step in ejecutaSp.
            return ejecutaSp(cadena, "getCancelaciones", ref dt, new SqlParameter("@uuid", oBusqueda.Uuid), new SqlParameter("@estatus", oBusqueda.Estatus),
                new SqlParameter("@fechaInicio", oBusqueda.FechaInicio), new SqlParameter("@fechaFinal", oBusqueda.FechaFinal), new SqlParameter("@rfc", oBusqueda.FiltroCancelaciones));
        }

        public bool getCertificados(string cadena, string rfc, ref DataTable dt)
        {
            return ejecutaSp(cadena, "getCertificados", ref dt, new SqlParameter("@rfc", rfc));
        }

        public bool revocarCertificado(string cadena, string id, ref DataTable dt)
        {
            return ejecutaSp(cadena, "revocarCertificado", ref dt, new SqlParameter("@id", id));
        }

        public bool insCertificado(string cadena, Certificado oCertificado, ref DataTable dt)
        {
            // Only the first DatosCertificado is stored; an empty Datos throws here, outside
            // ejecutaSp's try, so the exception reaches the caller instead of ErrorMessage.
            DatosCertificado d = oCertificado.Datos[0];
            // The certificate and key bytes are given an explicit VarBinary type rather than one
            // inferred from the value.
            return ejecutaSp(cadena, "insCertificado", ref dt, new SqlParameter("@rfc", oCertificado.Rfc), new SqlParameter("@noCertificado", d.NoCertificado),
                new SqlParameter("@certificado", SqlDbType.VarBinary) { Value = d.Certificado }, new SqlParameter("@llave", SqlDbType.VarBinary) { Value = d.Key },
                new SqlParameter("@contrasena", d.Contrasena), new SqlParameter("@usuarioPac", d.UsuarioPac), new SqlParameter("@contrasenaPac", d.ContrasenaPac),
                new SqlParameter("@fechaVigencia", d.FechaVigencia), new SqlParameter("@horaVigencia", d.HoraVigencia),
                new SqlParameter("@fechaCaducidad", d.FechaCaducidad), new SqlParameter("@horaCaducidad", d.HoraCaducidad));
        }

        public bool getConfiguracionEstatus(string cadena, ref DataTable dt)
        {
            return ejecutaSp(cadena, "getConfiguracionEstatus", ref dt);
        }

        // Columnas: usuario PAC, contraseña PAC cifrada, .cer, .key y contraseña de la llave codificada
        public bool getCredencialesPac(string cadena, string rfcReceptor, out DataTable dt)
        {
            // The out table has to be assigned before it can be passed by ref to ejecutaSp.
            dt = new DataTable();
            return ejecutaSp(cadena, "getCredencialesPac", ref dt, new SqlParameter("@rfc", rfcReceptor));
        }

        public bool updPeticion(string cadena, int id, int estatusId, string canRespuesta, string estatusUuid, string estatusDesc, string error, string acuse)
        {
            // The caller needs no rows from an update, so this table is local and is dropped
            // afterwards.
            DataTable dt = new DataTable();
            return ejecutaSp(cadena, "updPeticion", ref dt, new SqlParameter("@id", id), new SqlParameter("@estatusId", estatusId),
                new SqlParameter("@respuesta", canRespuesta), new SqlParameter("@estatusUuid", estatusUuid), new SqlParameter("@estatusDesc", estatusDesc),
                new SqlParameter("@error", error), new SqlParameter("@acuse", acuse));
        }

        public bool updRespuesta(string cadena, ConfiguracionEstatus o)
        {
            DataTable dt = new DataTable();
            return ejecutaSp(cadena, "updRespuesta", ref dt, new SqlParameter("@estatusId", o.EstatusId), new SqlParameter("@respuestaAut", o.RespuestaAut),
                new SqlParameter("@usuarioId", o.UsuarioId), new SqlParameter("@usuario", o.Usuario), new SqlParameter("@fecha", o.Fecha), new SqlParameter("@hora", o.Hora));
        }

        public bool getBitacoraEstatus(string cadena, ref DataTable dt)
        {
            return ejecutaSp(cadena, "getBitacoraEstatus", ref dt);
        }

        public bool updConfiguracionPeticiones(string cadena, ConfiguracionPeticiones o)
        {
            DataTable dt = new DataTable();
            // @fecha is not taken from the model; it is stamped here from the server clock as
            // eight digits in yyyyMMdd form.
            return ejecutaSp(cadena, "updConfiguracionPeticiones", ref dt, new SqlParameter("@ejecucionDiaria", o.EjecucionDiaria),
                new SqlParameter("@horaEjecucion", o.HoraEjecucion), new SqlParameter("@ejecucionHora", o.EjecucionHora), new SqlParameter("@rangoHora", o.RangoHora),
                new SqlParameter("@usuario", o.Usuario), new SqlParameter("@fecha", DateTime.Now.ToString("yyyyMMdd")));
        }

        public bool getConfiguracionPeticiones(string cadena, ref DataTable dt)
        {
            return ejecutaSp(cadena, "getConfiguracionPeticiones", ref dt);
        }
        #endregion
    }
}
