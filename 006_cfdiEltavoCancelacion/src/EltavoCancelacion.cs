/*
 * Runs cancellation-management operations selected by name. A caller sets Opcion, Cadena, Data
 * and, for certificate registration, the certificate and key bytes, then calls Main; Main runs one
 * handler and leaves its JSON-like text in Respuesta. Each handler creates its own DataAccess,
 * passes Cadena as the first argument, and turns the returned DataTable into JSON with a Jayrock
 * JsonTextWriter or into a hand-built literal. Failures go into shared fields: BoolProceso becomes
 * false, Error takes a message, and on some paths Metodo names the handler and stage. The
 * accept/reject operations load the receiver's stored PAC credentials, certificate and encrypted
 * key, sign a generated cancellation XML, send it through ConsumeWcfPac and record the outcome
 * with DataAccess.updPeticion.
 */
using cfdiEltavoCancelacion.Clases;
using cfdiEltavoCancelacion.Modelos;
using DecodeDll;
using encrypt;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Runtime.Serialization.Json;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace cfdiEltavoCancelacion
{
    /// <summary>
    /// Holds the inputs and outputs of one call in mutable fields. The handlers read Cadena, Data
    /// and the certificate bytes, and write Respuesta and the failure fields. Set the properties
    /// before calling Main and read the results after it returns. An instance reused for several
    /// calls keeps the failure state from earlier ones.
    /// </summary>
    public class EltavoCancelacion
    {
        /// <summary>
        /// Operation name that Main compares against its case labels. Matching is exact and
        /// case-sensitive.
        /// </summary>
        private string opcion;
        public string Opcion
        {
            get { return opcion; }
            set { opcion = value; }
        }
        /// <summary>
        /// Result text of the last handler Main ran. A name Main does not know leaves the previous
        /// value in place.
        /// </summary>
        private string respuesta;
        public string Respuesta
        {
            get { return respuesta; }
            set { respuesta = value; }
        }
        /// <summary>
        /// Passed unchanged as the first argument to every DataAccess call made by the handlers.
        /// </summary>
        private string cadena;
        public string Cadena
        {
            get { return cadena; }
            set { cadena = value; }
        }
        /// <summary>
        /// Request payload, usually JSON for DataContractJsonSerializer. getCancelaciones and
        /// insCertificado rewrite this field in place, so after Main it may no longer hold the text
        /// the caller set. getCertificados and revocarCertificado pass it to DataAccess as it is.
        /// </summary>
        private string data;
        public string Data
        {
            get { return data; }
            set { data = value; }
        }
        /// <summary>
        /// Starts true and is set to false by failure paths. No code in this class sets it back to
        /// true, so once any call fails it stays false for the life of the instance.
        /// </summary>
        private bool boolProceso = true;
        public bool BoolProceso
        {
            get { return boolProceso; }
            set { boolProceso = value; }
        }
        /// <summary>
        /// Message of the most recent failure: an exception message, DataAccess.ErrorMessage, or a
        /// built text. In the batch operation the message is prefixed with the UUID it belongs to.
        /// </summary>
        private string error = string.Empty;
        public string Error
        {
            get { return error; }
            set { error = value; }
        }
        /// <summary>
        /// Names the handler that failed, sometimes with a stage after a slash, such as
        /// "getCancelaciones/Serializar". The accept/reject and configuration-update handlers leave
        /// it unchanged.
        /// </summary>
        private string metodo = string.Empty;
        public string Metodo
        {
            get { return metodo; }
            set { metodo = value; }
        }
        /// <summary>
        /// Raw certificate bytes. Only insCertificado uses them: it parses them with
        /// X509Certificate to read dates and serial, then stores the same bytes in the record it
        /// inserts.
        /// </summary>
        private byte[] certificadoCer;
        public byte[] CertificadoCer
        {
            get { return certificadoCer; }
            set { certificadoCer = value; }
        }
        /// <summary>
        /// Raw private key bytes. insCertificado checks them against the certificate and password,
        /// then stores them unchanged with the certificate record.
        /// </summary>
        private byte[] certificadoKey;
        public byte[] CertificadoKey
        {
            get { return certificadoKey; }
            set { certificadoKey = value; }
        }
        /// <summary>
        /// Search filter that getCancelaciones copies onto the deserialized Busqueda. It replaces
        /// any value the payload gave for the same member.
        /// </summary>
        private string filtroCancelaciones = string.Empty;

        public string FiltroCancelaciones
        {
            get { return filtroCancelaciones; }
            set { filtroCancelaciones = value; }
        }

        /// <summary>
        /// Defaults to the value of Clases.Version.VersionDll. Callers can overwrite it; nothing in
        /// this class reads it.
        /// </summary>
        private string _version = Clases.Version.VersionDll;
        public string Version
        {
            get { return _version; }
            set { _version = value; }
        }

        #region Función madre
        /// <summary>
        /// Dispatches on opcion to exactly one handler and stores its return value in respuesta.
        /// Exceptions a handler does not catch itself propagate out of Main. In that case respuesta
        /// is not updated.
        /// </summary>
        public void Main()
        {
            switch (opcion)
            {
                case "getEstatusCancelacion":
                    respuesta = getEstatusCancelacion();
                    break;
                case "loadCancelaciones":
                    respuesta = getCancelaciones();
                    break;
                case "getCertificados":
                    respuesta = getCertificados();
                    break;
                case "revocarCertificado":
                    respuesta = revocarCertificado();
                    break;
                case "insCertificado":
                    respuesta = insCertificado();
                    break;
                case "loadEstatusConfig":
                    respuesta = getConfiguracionEstatus();
                    break;
                case "aceptarRechazar":
                    respuesta = aceptarRechazar();
                    break;
                case "configuracionEstatus":
                    respuesta = updConfiguracionEstatus();
                    break;
                case "loadBitacoraEstatus":
                    respuesta = getBitacoraEstatus();
                    break;
                case "configuracionPeticiones":
                    respuesta = updConfiguracionPeticiones();
                    break;
                case "getConfiguracionPeticiones":
                    respuesta = getConfiguracionPeticiones();
                    break;
                case "aceptarRechazarMasiva":
                    respuesta = aceptarRechazarMasiva();
                    break;
            }
        }
        #endregion

        #region Manejo de datos

        #region Obtiene grid petición estatus
        /// <summary>
        /// Returns {"totalCount":"n","data":[{ESTATUS,ESTATUSDESC},...]}, with the count written as
        /// a string. For example, three rows give totalCount "3". Unlike getCancelaciones and
        /// getCertificados, an empty table counts as a failure here: it sets the failure fields,
        /// though it still returns the well-formed empty structure.
        /// </summary>
        private string getEstatusCancelacion()
        {
            string respuesta = string.Empty;
            DataTable dt = new DataTable();
            DataAccess da = new DataAccess();
            Jayrock.Json.JsonTextWriter jt = new Jayrock.Json.JsonTextWriter();
            jt.WriteStartObject();
            // The member name is written before the outcome is known. Every branch below must
            // therefore write a value next, or the JSON would be malformed.
            jt.WriteMember("totalCount");
            if (da.getEstatus(cadena, ref dt))
            {
                jt.WriteString(dt.Rows.Count.ToString());
                jt.WriteMember("data");
                jt.WriteStartArray();
                // The array was already opened above. Both branches close the array and the object
                // themselves before taking the text.
                if (dt.Rows.Count > 0)
                {
                    foreach (DataRow item in dt.Rows)
                    {
                        jt.WriteStartObject();
                        jt.WriteMember("ESTATUS");
                        jt.WriteString(item["ESTATUS"].ToString());
                        jt.WriteMember("ESTATUSDESC");
                        jt.WriteString(item["ESTATUSDESC"].ToString());
                        jt.WriteEndObject();
                    }
                    jt.WriteEndArray();
                    jt.WriteEndObject();
                    respuesta = jt.ToString();
                }
                else
                {
                    jt.WriteEndArray();
                    jt.WriteEndObject();
                    error = "No se encontraron registros en la tabla de recepcion_EstatusCancelacion";
                    boolProceso = false;
                    metodo = "getEstatusCancelacion";
                    respuesta = jt.ToString();
                }
            }
            else
            {
                // On a DataAccess failure the output still has the same shape, with totalCount "0"
                // and an empty array, so callers parsing the grid JSON do not break.
                jt.WriteString("0");
                jt.WriteMember("data");
                jt.WriteStartArray();
                jt.WriteEndArray();
                jt.WriteEndObject();
                error = da.ErrorMessage;
                boolProceso = false;
                metodo = "getEstatusCancelacion";
                respuesta = jt.ToString();
            }
            return respuesta;
        }
        #endregion

        #region Obtiene grid cancelasiones
        /// <summary>
        /// Builds the cancellation grid. It normalizes and deserializes the search payload into
        /// Busqueda, applies the filter property, queries DataAccess and emits one JSON object per
        /// row. Nulls become empty strings, and dates stored as yyyyMMdd are rewritten as
        /// dd/MM/yyyy. Deserialization and query failures both return totalCount "0" with an empty
        /// array, and Metodo names the failing stage.
        /// </summary>
        private string getCancelaciones()
        {
            string respuesta = string.Empty;
            DataTable dt = new DataTable();
            DataAccess da = new DataAccess();
            Jayrock.Json.JsonTextWriter jt = new Jayrock.Json.JsonTextWriter();
            Busqueda oBusqueda = new Busqueda();
            jt.WriteStartObject();
            jt.WriteMember("totalCount");
            // Removes every occurrence of "txtBusqueda" and "cmbBusqueda" and capitalizes the two
            // date keys before deserializing. DataContractJsonSerializer matches member names
            // case-sensitively, so the keys must match Busqueda's member names. The replacement
            // works on the whole text, so matching text inside values is changed too. A null Data
            // throws here, outside the try, and the exception leaves Main.
            data = data.Replace("txtBusqueda", "").Replace("cmbBusqueda", "").Replace("fechaInicio", "FechaInicio").Replace("fechaFinal", "FechaFinal");
            try
            {
                // Encoding.Unicode produces UTF-16 bytes; the serializer's JSON reader detects
                // that encoding from the bytes.
                MemoryStream stream1 = new MemoryStream(Encoding.Unicode.GetBytes(data));
                DataContractJsonSerializer ser = new DataContractJsonSerializer(oBusqueda.GetType());
                oBusqueda = (Busqueda)ser.ReadObject(stream1);
                stream1.Close();
                stream1.Dispose();
            }
            catch (Exception ex)
            {
                jt.WriteString("0");
                jt.WriteMember("data");
                jt.WriteStartArray();
                jt.WriteEndArray();
                jt.WriteEndObject();
                error = ex.Message;
                boolProceso = false;
                metodo = string.Format("{0}/{1}", "getCancelaciones", "Serializar");
                respuesta = jt.ToString();
                return respuesta;
            }
            oBusqueda.FiltroCancelaciones = filtroCancelaciones;
            if (da.getCancelaciones(cadena, oBusqueda, ref dt))
            {
                jt.WriteString(dt.Rows.Count.ToString());
                jt.WriteMember("data");
                jt.WriteStartArray();
                if (dt.Rows.Count > 0)
                {
                    foreach (DataRow item in dt.Rows)
                    {
                        jt.WriteStartObject();
                        jt.WriteMember("ID");
                        jt.WriteString(item["ID"].ToString());
                        jt.WriteMember("UUID");
                        jt.WriteString(item["UUID"].ToString());
                        jt.WriteMember("SERIE");
                        // Nullable columns are checked against DBNull so that a null becomes an
                        // empty JSON string rather than being skipped.
                        if (!item["SERIE"].Equals(DBNull.Value))
                        {
                            jt.WriteString(item["SERIE"].ToString());
                        }
                        else
                        {
                            jt.WriteString(string.Empty);
                        }
                        jt.WriteMember("FOLIO");
                        if (!item["FOLIO"].Equals(DBNull.Value))
                        {
                            jt.WriteString(item["FOLIO"].ToString());
                        }
                        else
                        {
                            jt.WriteString(string.Empty);
                        }
                        jt.WriteMember("RFCEMISOR");
                        if (!item["RFCEMISOR"].Equals(DBNull.Value))
                        {
                            jt.WriteString(item["RFCEMISOR"].ToString());
                        }
                        else
                        {
                            jt.WriteString(string.Empty);
                        }
                        jt.WriteMember("RFCRECEPTOR");
                        if (!item["RFCRECEPTOR"].Equals(DBNull.Value))
                        {
                            jt.WriteString(item["RFCRECEPTOR"].ToString());
                        }
                        else
                        {
                            jt.WriteString(string.Empty);
                        }
                        jt.WriteMember("ESTATUSID");
                        if (!item["ESTATUSID"].Equals(DBNull.Value))
                        {
                            jt.WriteString(item["ESTATUSID"].ToString());
                        }
                        jt.WriteMember("FORMAPAGO");
                        if (!item["FORMAPAGO"].Equals(DBNull.Value))
                        {
                            jt.WriteString(item["FORMAPAGO"].ToString());
                        }
                        else
                        {
                            jt.WriteString(string.Empty);
                        }
                        jt.WriteMember("ESTATUSDESC");
                        jt.WriteString(item["ESTATUSDESC"].ToString());
                        jt.WriteMember("FECHAEMISION");
                        // FECHAEMISION may be null or empty. Either case writes an empty string.
                        // Any other value is treated as yyyyMMdd.
                        if (!item["FECHAEMISION"].Equals(DBNull.Value))
                        {
                            if (!item["FECHAEMISION"].ToString().Equals(string.Empty))
                            {
                                string femision = string.Empty;
                                // Rearranges the characters at positions 6-7, 4-5 and 0-3 into
                                // dd/MM/yyyy. A non-empty value shorter than 8 characters makes
                                // Substring throw ArgumentOutOfRangeException, which is not caught
                                // in this method.
                                femision = string.Format("{0}/{1}/{2}", item["FECHAEMISION"].ToString().Substring(6, 2), item["FECHAEMISION"].ToString().Substring(4, 2), item["FECHAEMISION"].ToString().Substring(0, 4));
                                jt.WriteString(femision);
                            }
                            else
                            {
                                jt.WriteString(string.Empty);
                            }
                        }
                        else
                        {
                            jt.WriteString(string.Empty);
                        }
                        string fPeticion = string.Empty;
                        // FECHAPETICION has no null or empty check, so every row must carry at
                        // least 8 characters in yyyyMMdd form, or the Substring calls throw.
                        fPeticion = string.Format("{0}/{1}/{2}", item["FECHAPETICION"].ToString().Substring(6, 2), item["FECHAPETICION"].ToString().Substring(4, 2), item["FECHAPETICION"].ToString().Substring(0, 4));
                        jt.WriteMember("FECHAPETICION");
                        jt.WriteString(fPeticion);
                        jt.WriteEndObject();
                    }
                }
                // When the query succeeds with no rows, the result is totalCount "0" with an empty
                // array. The failure fields are not touched.
                jt.WriteEndArray();
                jt.WriteEndObject();
                respuesta = jt.ToString();
            }
            else
            {
                jt.WriteString("0");
                jt.WriteMember("data");
                jt.WriteStartArray();
                jt.WriteEndArray();
                jt.WriteEndObject();
                error = da.ErrorMessage;
                boolProceso = false;
                metodo = string.Format("{0}/{1}", "getCancelaciones", "DataAccess");
                respuesta = jt.ToString();
                return respuesta;
            }
            return respuesta;
        }
        #endregion

        #region Obtiene grid certificados registrados
        /// <summary>
        /// Lists registered certificates. Data is passed to DataAccess as the filter without
        /// parsing. Each row is reformatted into ID, NOCER, RFC, two timestamps and a readable
        /// state. The date and time columns are expected in the yyyyMMdd and HHmmss layouts that
        /// insCertificado writes. An empty result is not a failure; only a DataAccess failure sets
        /// the failure fields.
        /// </summary>
        private string getCertificados()
        {
            string respuesta = string.Empty;
            DataTable dt = new DataTable();
            DataAccess da = new DataAccess();
            Jayrock.Json.JsonTextWriter jt = new Jayrock.Json.JsonTextWriter();
            jt.WriteStartObject();
            jt.WriteMember("totalCount");
            if (da.getCertificados(cadena, data, ref dt))
            {
                jt.WriteString(dt.Rows.Count.ToString());
                jt.WriteMember("data");
                jt.WriteStartArray();
                if (dt.Rows.Count > 0)
                {
                    foreach (DataRow item in dt.Rows)
                    {
                        jt.WriteStartObject();
                        jt.WriteMember("ID");
                        jt.WriteString(item["ID"].ToString());
                        jt.WriteMember("NOCER");
                        jt.WriteString(item["NOCER"].ToString());
                        jt.WriteMember("RFC");
                        jt.WriteString(item["RFC"].ToString());
                        string fechaVigencia = string.Empty;
                        // Joins FECHAVIG (yyyyMMdd) and HORAVIG (HHmmss) into "dd/MM/yyyy
                        // HH:mm:ss". Each column must have at least 8 and 6 characters
                        // respectively, or Substring throws.
                        fechaVigencia = string.Format("{0}/{1}/{2} {3}:{4}:{5}", item["FECHAVIG"].ToString().Substring(6, 2), item["FECHAVIG"].ToString().Substring(4, 2), item["FECHAVIG"].ToString().Substring(0, 4), item["HORAVIG"].ToString().Substring(0, 2), item["HORAVIG"].ToString().Substring(2, 2), item["HORAVIG"].ToString().Substring(4, 2));
                        jt.WriteMember("FECHAVIG");
                        jt.WriteString(fechaVigencia);
                        string fechaCaducidad = string.Empty;
                        fechaCaducidad = string.Format("{0}/{1}/{2} {3}:{4}:{5}", item["FECHACAD"].ToString().Substring(6, 2), item["FECHACAD"].ToString().Substring(4, 2), item["FECHACAD"].ToString().Substring(0, 4), item["HORACAD"].ToString().Substring(0, 2), item["HORACAD"].ToString().Substring(2, 2), item["HORACAD"].ToString().Substring(4, 2));
                        jt.WriteMember("FECHACAD");
                        jt.WriteString(fechaCaducidad);
                        jt.WriteMember("ESTADO");
                        // Only the exact value "A" is shown as "Activo". Any other value,
                        // including an empty one, is shown as "Revocado".
                        if (item["ESTADO"].ToString().Equals("A"))
                        {
                            jt.WriteString("Activo");
                        }
                        else
                        {
                            jt.WriteString("Revocado");
                        }
                        jt.WriteEndObject();
                    }
                }
                jt.WriteEndArray();
                jt.WriteEndObject();
                respuesta = jt.ToString();
            }
            else
            {
                jt.WriteString("0");
                jt.WriteMember("data");
                jt.WriteStartArray();
                jt.WriteEndArray();
                jt.WriteEndObject();
                error = da.ErrorMessage;
                boolProceso = false;
                metodo = "getCertificados";
                respuesta = jt.ToString();
            }
            return respuesta;
        }
        #endregion

        #region Revoca un certificado registrado
        /// <summary>
        /// Asks DataAccess to revoke the certificate identified by Data and returns
        /// {"success":bool,"msg":text}. success is true whenever the call returned at least one
        /// row. The row's "Error" column, "0" or not, only chooses between the success and failure
        /// messages. success is false when no rows come back or the call fails, and only the call
        /// failure sets the failure fields.
        /// </summary>
        private string revocarCertificado()
        {
            string respuesta = string.Empty;
            DataTable dt = new DataTable();
            DataAccess da = new DataAccess();
            Jayrock.Json.JsonTextWriter jt = new Jayrock.Json.JsonTextWriter();
            jt.WriteStartObject();
            jt.WriteMember("success");
            if (da.revocarCertificado(cadena, data, ref dt))
            {
                if (dt.Rows.Count > 0)
                {
                    // A result row is read only through its "Error" column, and "0" means the
                    // revocation was applied.
                    if (dt.Rows[0]["Error"].ToString().Equals("0"))
                    {
                        jt.WriteBoolean(true);
                        jt.WriteMember("msg");
                        jt.WriteString("Certificado revocado correctamente.");
                    }
                    else
                    {
                        jt.WriteBoolean(true);
                        jt.WriteMember("msg");
                        jt.WriteString("El certificado no se pudo revocar.<br><br>Favor de contactar al equipo de Soporte");
                    }
                }
                else
                {
                    jt.WriteBoolean(false);
                    jt.WriteMember("msg");
                    jt.WriteString("El certificado no se pudo revocar.<br><br>Favor de contactar al equipo de Soporte");
                }
            }
            else
            {
                jt.WriteBoolean(false);
                jt.WriteMember("msg");
                jt.WriteString("El certificado no se pudo revocar.<br><br>Favor de contactar al equipo de Soporte");
                error = da.ErrorMessage;
                boolProceso = false;
                metodo = "revocarCertificado";
            }
            // The object is closed once, after whichever branch wrote the success and msg members.
            jt.WriteEndObject();
            respuesta = jt.ToString();
            return respuesta;
        }
        #endregion

        #region Método para guardar un cetificado
        /// <summary>
        /// Registers a certificate. It parses the certificate bytes, deserializes the form payload
        /// into Certificado, and fills its first Datos entry with the certificate, key, validity
        /// period and serial. It checks the subject against the RFC, validates certificate, key and
        /// password together, transforms both passwords, and inserts the record. Every reply is a
        /// literal with success:true; the real outcome is the msg prefix, "1|" for saved and "0|"
        /// for any failure. Any exception not caught earlier lands in the outer catch with Metodo
        /// "insCertificado/Excepcion".
        /// </summary>
        private string insCertificado()
        {
            string respuesta = string.Empty;
            try
            {
                DataTable dt = new DataTable();
                Certificado objDetalle = new Certificado();
                Jayrock.Json.JsonTextWriter jt = new Jayrock.Json.JsonTextWriter();
                string issuer = string.Empty;
                int lastouIssuer = 0;
                // Parsing happens first, so null or unreadable certificate bytes throw straight
                // into the outer catch before the payload is read.
                X509Certificate x509CertificateCartaArrendamiento = new X509Certificate(certificadoCer);
                // Strips the "txtCertificado" prefix from the form field names so they match the
                // Certificado data members. Like getCancelaciones, this rewrites Data itself.
                data = data.Replace("txtCertificado", "");
                try
                {
                    MemoryStream stream1 = new MemoryStream(Encoding.Unicode.GetBytes(data));
                    DataContractJsonSerializer ser = new DataContractJsonSerializer(objDetalle.GetType());
                    objDetalle = (Certificado)ser.ReadObject(stream1);
                    stream1.Close();
                    stream1.Dispose();
                }
                catch (Exception ex)
                {
                    error = ex.Message;
                    boolProceso = false;
                    metodo = string.Format("{0}/{1}", "insCertificado", "Serializacion");
                    respuesta = "{ success:true, msg:'0|Ocurrio un error al guardar el certificado.<br><br>Favor de validar la información y/o contactar al equipo de soporte.'}";
                    return respuesta;
                }
                // Only the first entry of Datos is used. A payload without entries throws here and
                // ends in the outer catch.
                objDetalle.Datos[0].Certificado = certificadoCer;
                objDetalle.Datos[0].Key = certificadoKey;
                // GetEffectiveDateString and GetExpirationDateString give local-time text in the
                // current culture, which Convert.ToDateTime parses back. The dates are stored as
                // yyyyMMdd and the times as HHmmss in separate fields, the layout getCertificados
                // later reformats.
                objDetalle.Datos[0].FechaVigencia = Convert.ToDateTime(x509CertificateCartaArrendamiento.GetEffectiveDateString()).ToString("yyyyMMdd");
                objDetalle.Datos[0].HoraVigencia = Convert.ToDateTime(x509CertificateCartaArrendamiento.GetEffectiveDateString()).ToString("HHmmss");
                objDetalle.Datos[0].FechaCaducidad = Convert.ToDateTime(x509CertificateCartaArrendamiento.GetExpirationDateString()).ToString("yyyyMMdd");
                objDetalle.Datos[0].HoraCaducidad = Convert.ToDateTime(x509CertificateCartaArrendamiento.GetExpirationDateString()).ToString("HHmmss");
                objDetalle.Datos[0].NoCertificado = x509CertificateCartaArrendamiento.GetSerialNumberString().ToString();
                // issuer holds the certificate's Subject, not its Issuer. Both the RFC check and
                // the OU search run against the subject text.
                issuer = x509CertificateCartaArrendamiento.Subject;
                lastouIssuer = issuer.LastIndexOf("OU=");
                // A plain substring test on the subject. A null Rfc makes Contains throw, which
                // the outer catch handles.
                if (issuer.Contains(objDetalle.Rfc))
                {
                    Dictionary<string, string> dict = new Dictionary<string, string>();
                    // Splits the subject on '/' and ',' and keeps every "name=value" piece.
                    // Dictionary.Add throws if a name repeats, and the outer catch then reports
                    // the generic save error.
                    foreach (string item in issuer.Split('/'))
                    {
                        foreach (string strValues in item.Split(','))
                        {
                            if (strValues.Contains("="))
                            {
                                dict.Add(strValues.Split('=')[0].ToString().Trim(), strValues.Split('=')[1].ToString().Trim());
                            }
                        }
                    }
                    // A subject with no "OU=" is rejected as not being a digital-seal certificate.
                    // The failure fields are not set in this case.
                    if (lastouIssuer == -1)
                    {
                        respuesta = "{ success:true, msg:'0|Tipo de archivo inválido en Certificado CER<br><br>No es Certificado de Sello Digital<br>Favor de Validar'}";
                        return respuesta;
                    }
                    // n is fixed at half the original length. Removing index i on each pass keeps
                    // only the characters at odd positions of the original. Example: "33303031"
                    // has n = 4 and becomes "3001".
                    for (int i = 0, n = objDetalle.Datos[0].NoCertificado.Length / 2; i < n; i++)
                    {
                        objDetalle.Datos[0].NoCertificado = objDetalle.Datos[0].NoCertificado.Remove(i, 1);
                    }
                    string errorMessage = string.Empty;
                    Funciones objFunciones = new Funciones();
                    // Checks the certificate, key and plain password together. On failure the
                    // message from Funciones is shown to the user after "0|". The failure fields
                    // are left as they were.
                    if (objFunciones.validaIntegridadCertificado(objDetalle.Datos[0].Certificado, objDetalle.Datos[0].Key, objDetalle.Datos[0].Contrasena, out errorMessage))
                    {
                        DataAccess da = new DataAccess();
                        DataTable dTable = new DataTable();
                        string roundedMinutesString = string.Empty;

                        // The password is stored only in the form Decode.EncodePassCert returns.
                        // The accept/reject handlers apply Decode.DecodePassCert to the password
                        // they read back.
                        Decode.EncodePassCert(objDetalle.Datos[0].Contrasena, ref roundedMinutesString);
                        objDetalle.Datos[0].Contrasena = roundedMinutesString;
                        // The PAC password is encrypted with a fixed set of parameters. The
                        // accept/reject handlers call encryption.Decrypt with the same argument
                        // list, so both places must change together or stored passwords can no
                        // longer be read.
                        objDetalle.Datos[0].ContrasenaPac = encryption.Encrypt(objDetalle.Datos[0].ContrasenaPac, "PASS_PHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "@1B2c3D4e5F6g7H8", 256);
                        // The procedure's answer is in the first row. Cell 0 is a result code and
                        // cell 1 a message. An empty result makes Rows[0] throw into the outer
                        // catch.
                        if (da.insCertificado(cadena, objDetalle, ref dTable))
                        {
                            if (dTable.Rows[0][0].ToString().Equals("0"))
                            {
                                respuesta = "{ success:true, msg:'1|Registro guardado correctamente'}";
                                return respuesta;
                            }
                            else if (dTable.Rows[0][0].ToString().Equals("01"))
                            {
                                respuesta = "{ success:true, msg:'1|" + dTable.Rows[0][1].ToString() + "'}";
                                return respuesta;
                            }
                            else if (dTable.Rows[0][0].ToString().Equals("0"))
                            {
                                respuesta = "{ success:true, msg:'0|Ocurrio un error al guardar el certificado.<br><br>Favor de validar la información y/o contactar al equipo de soporte.'}";
                                errorMessage = dTable.Rows[0][1].ToString();
                                boolProceso = false;
                                metodo = string.Format("{0}/{1}", "insCertificado", "DataAccess");
                                return respuesta;
                            }
                            else
                            {
                                // Any other code is reported as a failure with the generic
                                // message.
                                respuesta = "{ success:true, msg:'0|Ocurrio un error al guardar el certificado.<br><br>Favor de validar la información y/o contactar al equipo de soporte.'}";
                                errorMessage = da.ErrorMessage;
                                boolProceso = false;
                                metodo = string.Format("{0}/{1}", "insCertificado", "DataAccess");
                                return respuesta;
                            }
                        }
                        else
                        {
                            // The insert call itself failed, so the same generic failure is
                            // returned with Metodo "insCertificado/DataAccess".
                            respuesta = "{ success:true, msg:'0|Ocurrio un error al guardar el certificado.<br><br>Favor de validar la información y/o contactar al equipo de soporte.'}";
                            errorMessage = da.ErrorMessage;
                            boolProceso = false;
                            metodo = string.Format("{0}/{1}", "insCertificado", "DataAccess");
                            return respuesta;
                        }
                    }
                    else
                    {
                        respuesta = "{ success:true, msg:'0|" + errorMessage + "'}";
                        return respuesta;
                    }
                }
                else
                {
                    // The RFC from the payload does not appear in the certificate subject, so
                    // nothing is validated or saved.
                    respuesta = "{ success:true, msg:'0|El rfc no corresponde al del certificado.<br><br>Favor de validar la información.'}";
                    boolProceso = false;
                    metodo = "insCertificado";
                    return respuesta;
                }
            }
            catch (Exception ex)
            {
                respuesta = "{ success:true, msg:'0|Ocurrio un error al guardar el certificado.<br><br>Favor de validar la información y/o contactar al equipo de soporte.'}";
                error = ex.Message;
                metodo = string.Format("{0}/{1}", "insCertificado", "Excepcion");
                boolProceso = false;
                return respuesta;
            }
        }
        #endregion

        #region Obtiene la tabla de configuración de la respuesta SAT
        /// <summary>
        /// Returns the status configuration rows as ESTATUSID, ESTATUSDESC and RESPUESTAAUT. An
        /// empty table gives totalCount "0" and is not a failure. Only a DataAccess failure sets
        /// the failure fields.
        /// </summary>
        private string getConfiguracionEstatus()
        {
            string respuesta = string.Empty;
            DataTable dt = new DataTable();
            DataAccess da = new DataAccess();
            Jayrock.Json.JsonTextWriter jt = new Jayrock.Json.JsonTextWriter();
            jt.WriteStartObject();
            jt.WriteMember("totalCount");
            if (da.getConfiguracionEstatus(cadena, ref dt))
            {
                if (dt.Rows.Count > 0)
                {
                    jt.WriteString(dt.Rows.Count.ToString());
                    jt.WriteMember("data");
                    jt.WriteStartArray();
                    foreach (DataRow item in dt.Rows)
                    {
                        jt.WriteStartObject();
                        jt.WriteMember("ESTATUSID");
                        jt.WriteString(item["ESTATUSID"].ToString());
                        jt.WriteMember("ESTATUSDESC");
                        jt.WriteString(item["ESTATUSDESC"].ToString());
                        jt.WriteMember("RESPUESTAAUT");
                        jt.WriteString(item["RESPUESTAAUT"].ToString());
                        jt.WriteEndObject();
                    }
                    jt.WriteEndArray();
                    jt.WriteEndObject();
                    respuesta = jt.ToString();
                }
                else
                {
                    jt.WriteString("0");
                    jt.WriteMember("data");
                    jt.WriteStartArray();
                    jt.WriteEndArray();
                    jt.WriteEndObject();
                    respuesta = jt.ToString();
                }
            }
            else
            {
                jt.WriteString("0");
                jt.WriteMember("data");
                jt.WriteStartArray();
                jt.WriteEndArray();
                jt.WriteEndObject();
                error = da.ErrorMessage;
                boolProceso = false;
                metodo = "getEstatusCancelacion";
                respuesta = jt.ToString();
            }
            return respuesta;
        }
        #endregion

        #region Acepta o rechaza peticiones cancelación
        /// <summary>
        /// Sends one accept or reject answer for a cancellation request. It deserializes
        /// AceptacionRechazo from Data and loads the receiver's stored credentials. The certificate
        /// gets its decrypted private key attached and signs the generated XML, which ConsumeWcfPac
        /// sends. The PAC result is saved with updPeticion. Each early failure returns
        /// success:false with a generic message; a rejected PAC request returns its cleaned error
        /// text.
        /// </summary>
        private string aceptarRechazar()
        {
            string respuesta = string.Empty;
            DataAccess da = new DataAccess();
            Funciones f = new Funciones();
            DataTable dt = new DataTable();
            AceptacionRechazo oAceptacionRechazo = new AceptacionRechazo();
            string xmlCancelacion = string.Empty;
            try
            {
                MemoryStream stream1 = new MemoryStream(Encoding.Unicode.GetBytes(data));
                DataContractJsonSerializer ser = new DataContractJsonSerializer(oAceptacionRechazo.GetType());
                oAceptacionRechazo = (AceptacionRechazo)ser.ReadObject(stream1);
                stream1.Close();
                stream1.Dispose();
            }
            catch (Exception ex)
            {
                error = ex.Message;
                boolProceso = false;
                respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                return respuesta;
            }
            // The lookup is keyed by the receiver RFC. Columns are read by position: 0 PAC user, 1
            // encrypted PAC password, 2 certificate bytes, 3 key bytes, 4 encoded key password.
            if (da.getCredencialesPac(cadena, oAceptacionRechazo.RfcReceptor, out dt))
            {
                if (dt.Rows.Count > 0)
                {
                    oAceptacionRechazo.UsuarioPac = dt.Rows[0][0].ToString();
                    // The Decrypt arguments must match those insCertificado passed to
                    // encryption.Encrypt.
                    oAceptacionRechazo.ContrasenaPac = encryption.Decrypt(dt.Rows[0][1].ToString(), "PASS_PHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "@1B2c3D4e5F6g7H8", 256);
                    oAceptacionRechazo.Certificado = (byte[])dt.Rows[0][2];
                    oAceptacionRechazo.Key = (byte[])dt.Rows[0][3];
                    string passwordDecoded = string.Empty;
                    Decode.DecodePassCert(dt.Rows[0][4].ToString(), ref passwordDecoded);
                    oAceptacionRechazo.ContrasenaCer = passwordDecoded;
                }
                else
                {
                    error = da.ErrorMessage;
                    boolProceso = false;
                    respuesta = "{ success:false, msg:'No se encontro ningun certificado relacionado con el rfc receptor de la cancelación.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                    return respuesta;
                }
            }
            else
            {
                error = da.ErrorMessage;
                boolProceso = false;
                respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                return respuesta;
            }
            // The stored certificate bytes are checked first so that bad data gives the user
            // message instead of an exception.
            RSACryptoServiceProvider RSAofPrivateKey = null;
            X509Certificate2 certificado = null;
            try
            {
                certificado = new X509Certificate2(oAceptacionRechazo.Certificado);
            }
            catch (Exception ex)
            {
                error = ex.Message;
                boolProceso = false;
                respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                return respuesta;
            }
            // OpensslKey decoding fails when the stored password does not open the key. This gives
            // an early, handled failure before the BouncyCastle step below, which has no try.
            try
            {
                RSAofPrivateKey = OpensslKey.DecodeEncryptedPrivateKeyInfo(oAceptacionRechazo.Key, oAceptacionRechazo.ContrasenaCer);
            }
            catch (Exception ex)
            {
                error = ex.Message;
                boolProceso = false;
                respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                return respuesta;
            }
            // The key is decrypted again with BouncyCastle, and the result replaces
            // RSAofPrivateKey. The cast requires an RSA private key with CRT parameters.
            // Exceptions from this block are not caught in this method and leave Main.
            AsymmetricKeyParameter passPhraseSecure = PrivateKeyFactory.DecryptKey(oAceptacionRechazo.ContrasenaCer.ToCharArray(), oAceptacionRechazo.Key);
            var rsaParameters = DotNetUtilities.ToRSAParameters((RsaPrivateCrtKeyParameters)passPhraseSecure);
            var rsaKey = new RSACryptoServiceProvider();
            rsaKey.ImportParameters(rsaParameters);
            RSAofPrivateKey = rsaKey;
            // The certificate must carry the private key before SignXml can use it.
            // asignaLlavePrivada returns the certificate that is used from here on.
            certificado = f.asignaLlavePrivada(certificado, RSAofPrivateKey);
            // The XML contains the receiver RFC, the UUID and the chosen answer, and is signed
            // before being attached to the request object.
            xmlCancelacion = f.generaXmlCancelacion(oAceptacionRechazo.RfcReceptor, oAceptacionRechazo.Uuid, oAceptacionRechazo.Respuesta);
            xmlCancelacion = f.SignXml(xmlCancelacion, certificado);
            oAceptacionRechazo.XmlCancelacion = xmlCancelacion;
            ConsumeWcfPac consume = new ConsumeWcfPac();
            Respuesta oRespuesta = new Respuesta();
            consume._AceptacionRechazo = oAceptacionRechazo;
            bool peticionCorrecta = false;
            // enviaPeticion reports success as a bool. consume.Respuesta is read in either case
            // because the failure branch needs its Error text.
            peticionCorrecta = consume.enviaPeticion();
            oRespuesta = consume.Respuesta;
            if (peticionCorrecta)
            {
                // Id must parse as an int or int.Parse throws. The PAC status, answer, UUID
                // status, description, error and acknowledgment are all stored for the request.
                if (da.updPeticion(cadena, int.Parse(oAceptacionRechazo.Id), oRespuesta.EstatusId, oRespuesta.CanRespuesta, oRespuesta.EstatusUuid,oRespuesta.EstatusDesc, oRespuesta.Error, oRespuesta.Acuse))
                {
                    respuesta = "{ success:true, msg:'" + oRespuesta.EstatusDesc + "'}";
                    return respuesta;
                }
                else
                {
                    error = da.ErrorMessage;
                    boolProceso = false;
                    respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                    return respuesta;
                }
            }
            else
            {
                // Trims the PAC error, turns single quotes and newlines into spaces and drops
                // double quotes so the text can sit inside the single-quoted msg literal. For
                // example, "It's" becomes "It s". This branch leaves the failure fields as they
                // were.
                string mensajeError = oRespuesta.Error.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>" + mensajeError + "'}";
                return respuesta;
            }
        }
        #endregion

        #region Actualizar configuración estatus
        /// <summary>
        /// Deserializes a ConfiguracionEstatus from Data, stamps it with the current local date and
        /// time, and saves it through updRespuesta. The reply is a literal with success true or
        /// false.
        /// </summary>
        private string updConfiguracionEstatus()
        {
            string respuesta = string.Empty;
            DataAccess da = new DataAccess();
            Funciones f = new Funciones();
            DataTable dt = new DataTable();
            ConfiguracionEstatus oConfiguracionEstatus = new ConfiguracionEstatus();
            try
            {
                MemoryStream stream1 = new MemoryStream(Encoding.Unicode.GetBytes(data));
                DataContractJsonSerializer ser = new DataContractJsonSerializer(oConfiguracionEstatus.GetType());
                oConfiguracionEstatus = (ConfiguracionEstatus)ser.ReadObject(stream1);
                stream1.Close();
                stream1.Dispose();
            }
            catch (Exception ex)
            {
                error = ex.Message;
                boolProceso = false;
                respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                return respuesta;
            }
            // Fecha and Hora use yyyyMMdd and HHmmss, the layout getBitacoraEstatus expects in its
            // FECHA and HORA columns.
            oConfiguracionEstatus.Fecha = DateTime.Now.ToString("yyyyMMdd");
            oConfiguracionEstatus.Hora = DateTime.Now.ToString("HHmmss");
            if (da.updRespuesta(cadena, oConfiguracionEstatus))
            {
                respuesta = "{ success:true, msg:'Estatus actualizado correctamente.'}";
            }
            else
            {
                error = da.ErrorMessage;
                boolProceso = false;
                respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                return respuesta;
            }
            return respuesta;
        }
        #endregion

        #region Obtiene bitácora estatus respuesta SAT
        /// <summary>
        /// Returns the status-change log as a grid. The DESCRIPCION column is emitted under the key
        /// ESTATUS, and FECHA plus HORA are merged into "dd/MM/yyyy HH:mm:ss". A failed query or an
        /// empty table returns an empty string, not an empty grid, and the failure fields are not
        /// set.
        /// </summary>
        private string getBitacoraEstatus()
        {
            string respuesta = string.Empty;
            DataTable dt = new DataTable();
            DataAccess da = new DataAccess();
            Jayrock.Json.JsonTextWriter jt = new Jayrock.Json.JsonTextWriter();
            if (da.getBitacoraEstatus(cadena, ref dt))
            {
                if (dt.Rows.Count > 0)
                {
                    jt.WriteStartObject();
                    jt.WriteMember("totalCount");
                    jt.WriteString(dt.Rows.Count.ToString());
                    jt.WriteMember("data");
                    jt.WriteStartArray();
                    foreach (DataRow item in dt.Rows)
                    {
                        jt.WriteStartObject();
                        jt.WriteMember("ID");
                        jt.WriteString(item["ID"].ToString());
                        jt.WriteMember("USUARIOID");
                        jt.WriteString(item["USUARIOID"].ToString());
                        jt.WriteMember("USUARIO");
                        jt.WriteString(item["USUARIO"].ToString());
                        jt.WriteMember("ESTATUSID");
                        jt.WriteString(item["ESTATUSID"].ToString());
                        jt.WriteMember("ESTATUS");
                        jt.WriteString(item["DESCRIPCION"].ToString());
                        jt.WriteMember("RESPUESTAAUT");
                        jt.WriteString(item["RESPUESTAAUT"].ToString());
                        jt.WriteMember("RESPUESTAATUOLD");
                        jt.WriteString(item["RESPUESTAATUOLD"].ToString());
                        jt.WriteMember("FECHA");
                        string fecha = string.Empty;
                        // FECHA needs at least 8 characters and HORA at least 6, or Substring
                        // throws out of this method.
                        fecha = string.Format("{0}/{1}/{2} {3}:{4}:{5}", item["FECHA"].ToString().Substring(6, 2), item["FECHA"].ToString().Substring(4, 2), item["FECHA"].ToString().Substring(0, 4), item["HORA"].ToString().Substring(0, 2), item["HORA"].ToString().Substring(2, 2), item["HORA"].ToString().Substring(4, 2));
                        jt.WriteString(fecha);
                        jt.WriteEndObject();
                    }
                    jt.WriteEndArray();
                    jt.WriteEndObject();
                    respuesta = jt.ToString();
                }
            }
            return respuesta;
        }
        #endregion

        #region Actualizar configuración peticiones
        /// <summary>
        /// Deserializes ConfiguracionPeticiones from Data and saves it as given. Unlike
        /// updConfiguracionEstatus, it adds no date or time stamp.
        /// </summary>
        private string updConfiguracionPeticiones()
        {
            string respuesta = string.Empty;
            DataAccess da = new DataAccess();
            Funciones f = new Funciones();
            DataTable dt = new DataTable();
            ConfiguracionPeticiones oConfiguracionPeticiones = new ConfiguracionPeticiones();
            try
            {
                MemoryStream stream1 = new MemoryStream(Encoding.Unicode.GetBytes(data));
                DataContractJsonSerializer ser = new DataContractJsonSerializer(oConfiguracionPeticiones.GetType());
                oConfiguracionPeticiones = (ConfiguracionPeticiones)ser.ReadObject(stream1);
                stream1.Close();
                stream1.Dispose();
            }
            catch (Exception ex)
            {
                error = ex.Message;
                boolProceso = false;
                respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                return respuesta;
            }
            if (da.updConfiguracionPeticiones(cadena, oConfiguracionPeticiones))
            {
                respuesta = "{ success:true, msg:'Estatus actualizado correctamente.'}";
            }
            else
            {
                error = da.ErrorMessage;
                boolProceso = false;
                respuesta = "{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}";
                return respuesta;
            }
            return respuesta;
        }
        #endregion

        #region Obtiene configuración peticiones
        /// <summary>
        /// Reads only the first configuration row and returns it as one object with camelCase keys,
        /// not as a grid. A failed query or no rows gives an empty string.
        /// </summary>
        private string getConfiguracionPeticiones()
        {
            string respuesta = string.Empty;
            DataTable dt = new DataTable();
            DataAccess da = new DataAccess();
            Jayrock.Json.JsonTextWriter jt = new Jayrock.Json.JsonTextWriter();
            if (da.getConfiguracionPeticiones(cadena, ref dt))
            {
                if (dt.Rows.Count > 0)
                {
                    jt.WriteStartObject();
                    jt.WriteMember("success");
                    jt.WriteBoolean(true);

                    jt.WriteMember("ejecucionDiaria");
                    // bool.Parse accepts only "True" or "False" in any letter case. Any other
                    // stored text throws out of this method.
                    jt.WriteBoolean(bool.Parse(dt.Rows[0]["EJECUCIOND"].ToString()));
                    jt.WriteMember("horaEjecucion");
                    jt.WriteString(dt.Rows[0]["HORAEJECUCION"].ToString());
                    jt.WriteMember("ejecucionHora");
                    jt.WriteBoolean(bool.Parse(dt.Rows[0]["EJECUCIONH"].ToString()));
                    jt.WriteMember("rangoHora");
                    jt.WriteString(dt.Rows[0]["RANGOHORA"].ToString());
                    jt.WriteMember("fecha");
                    jt.WriteString(dt.Rows[0]["FECHA"].ToString());
                    jt.WriteMember("usuario");
                    jt.WriteString(dt.Rows[0]["USUARIO"].ToString());

                    jt.WriteEndObject();
                    respuesta = jt.ToString();
                }
            }
            return respuesta;
        }
        #endregion

        #region Acepta o rechaza peticiones cancelación
        /// <summary>
        /// Batch version of aceptarRechazar. For each entry it reuses a signing certificate and PAC
        /// credentials cached by receiver RFC, so each receiver is looked up only until both are
        /// cached. Every entry adds its own "UUID: message" text to one msg string. A failing entry
        /// is skipped with continue, and the outer reply still says success:true. The failure
        /// fields hold the last failure seen.
        /// </summary>
        private string aceptarRechazarMasiva()
        {
            string respuesta = string.Empty;
            DataAccess da = new DataAccess();
            Funciones f = new Funciones();
            DataTable dt = new DataTable();
            Peticiones oAceptacionRechazo = new Peticiones();
            string xmlCancelacion = string.Empty;
            // Caches keyed by RfcReceptor: the certificate with its private key attached, and the
            // PAC user with the decrypted password.
            Dictionary<string, X509Certificate2> certificados = new Dictionary<string, X509Certificate2>();
            Dictionary<string, string[]> credencialesPac = new Dictionary<string, string[]>();
            StringBuilder respuestaPeticion = new StringBuilder();
            try
            {
                MemoryStream stream1 = new MemoryStream(Encoding.Unicode.GetBytes(data));
                DataContractJsonSerializer ser = new DataContractJsonSerializer(oAceptacionRechazo.GetType());
                oAceptacionRechazo = (Peticiones)ser.ReadObject(stream1);
                stream1.Close();
                stream1.Dispose();
            }
            catch (Exception ex)
            {
                error = ex.Message;
                boolProceso = false;
                respuestaPeticion.AppendLine("{ success:false, msg:'No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.'}");
                respuesta = respuestaPeticion.ToString();
                return respuesta;
            }
            // The opening of the reply literal. Per-entry texts are appended inside the msg
            // quotes, and the literal is closed after the loop.
            respuestaPeticion.Append("{ success:true, msg: '");
            for (int i= 0; i < oAceptacionRechazo.AceptacionRechazo.Count; i++)
            {
                // A lookup runs whenever either cache lacks the RFC. After a failed lookup nothing
                // is cached, so a later entry with the same RFC tries again.
                if (!certificados.ContainsKey(oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor) || !credencialesPac.ContainsKey(oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor))
                {
                    if (da.getCredencialesPac(cadena, oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor, out dt)){
                        if (dt.Rows.Count > 0)
                        {
                            if (!certificados.ContainsKey(oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor))
                            {
                                RSACryptoServiceProvider RSAofPrivateKey = null;
                                X509Certificate2 certificado = null;
                                string passPhrase = string.Empty;
                                // Column 4 is decoded the same way as in aceptarRechazar. Columns
                                // 2 and 3 hold the certificate and key bytes.
                                Decode.DecodePassCert(dt.Rows[0][4].ToString(), ref passPhrase);
                                try
                                {
                                    certificado = new X509Certificate2((byte[])dt.Rows[0][2]);
                                }
                                catch (Exception ex)
                                {
                                    error = oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": " + ex.Message;
                                    boolProceso = false;
                                    respuestaPeticion.Append(oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.<br><br>");
                                    // A certificate that cannot be read skips only this entry. The
                                    // credentials are not cached either, since continue comes
                                    // before that step.
                                    continue;
                                }
                                try
                                {
                                    RSAofPrivateKey = OpensslKey.DecodeEncryptedPrivateKeyInfo((byte[])dt.Rows[0][3], passPhrase);
                                }
                                catch (Exception ex)
                                {
                                    error = oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": " + ex.Message;
                                    boolProceso = false;
                                    respuestaPeticion.Append(oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": No se pudo realizar la petición.<br><br>Favor de validar la información y/o contactar al equipo de Soporte.<br><br>");
                                    continue;
                                }
                                // Same double key decoding as in aceptarRechazar. An exception
                                // here is not caught, so it stops the whole batch and the partial
                                // msg is lost.
                                AsymmetricKeyParameter passPhraseSecure = PrivateKeyFactory.DecryptKey(passPhrase.ToCharArray(), (byte[])dt.Rows[0][3]);
                                var rsaParameters = DotNetUtilities.ToRSAParameters((RsaPrivateCrtKeyParameters)passPhraseSecure);
                                var rsaKey = new RSACryptoServiceProvider();
                                rsaKey.ImportParameters(rsaParameters);
                                RSAofPrivateKey = rsaKey;
                                certificado = f.asignaLlavePrivada(certificado, RSAofPrivateKey);
                                certificados.Add(oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor, certificado);
                            }
                            // Credentials are cached apart from the certificate, so a receiver
                            // whose certificate is already cached can still have them added.
                            if (!credencialesPac.ContainsKey(oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor))
                            {
                                credencialesPac.Add(
                                    oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor,
                                    new string[]{
                                        dt.Rows[0][0].ToString(),
                                        encryption.Decrypt(dt.Rows[0][1].ToString(), "PASS_PHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "@1B2c3D4e5F6g7H8", 256)
                                    });
                            }
                        }
                        else
                        {
                            boolProceso = false;
                            // No stored row for the receiver: the entry is reported and skipped.
                            error = "No se encontraron registros de receptor para el id: " + oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor;
                            respuestaPeticion.Append(oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": No se encontro ningún certificado relacionado con el rfc receptor: " + oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor + "<br><br>");
                            continue;
                        }
                    }
                    else
                    {
                        error = da.ErrorMessage;
                        boolProceso = false;
                        respuestaPeticion.Append(oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": No se encontro ningún certificado relacionado con el rfc receptor: " + oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor + "<br><br>");
                        continue;
                    }
                }
                xmlCancelacion = f.generaXmlCancelacion(oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor, oAceptacionRechazo.AceptacionRechazo[i].Uuid, oAceptacionRechazo.AceptacionRechazo[i].Respuesta);
                // Indexing the cache is only reached after the checks above, which either filled
                // both caches for this RFC or skipped the entry.
                xmlCancelacion = f.SignXml(xmlCancelacion, certificados[oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor]);
                oAceptacionRechazo.AceptacionRechazo[i].XmlCancelacion = xmlCancelacion;
                ConsumeWcfPac consume = new ConsumeWcfPac();
                Respuesta oRespuesta = new Respuesta();
                consume._AceptacionRechazo = oAceptacionRechazo.AceptacionRechazo[i];
                // The PAC user and password come from the cache, not from the payload.
                oAceptacionRechazo.AceptacionRechazo[i].UsuarioPac = credencialesPac[oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor][0].ToString();
                oAceptacionRechazo.AceptacionRechazo[i].ContrasenaPac = credencialesPac[oAceptacionRechazo.AceptacionRechazo[i].RfcReceptor][1].ToString();
                bool peticionCorrecta = false;
                peticionCorrecta = consume.enviaPeticion();
                oRespuesta = consume.Respuesta;
                if (peticionCorrecta)
                {
                    // Id must parse as an int for every entry that reaches here, or int.Parse
                    // throws and ends the batch.
                    if (da.updPeticion(cadena, int.Parse(oAceptacionRechazo.AceptacionRechazo[i].Id), oRespuesta.EstatusId, oRespuesta.CanRespuesta, oRespuesta.EstatusUuid, oRespuesta.EstatusDesc, oRespuesta.Error, oRespuesta.Acuse))
                    {
                        respuestaPeticion.Append(oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": " + oRespuesta.EstatusDesc);
                    }
                    else
                    {
                        error = oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": " + da.ErrorMessage;
                        boolProceso = false;
                        respuestaPeticion.Append(oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": No se pudo realizar la petición.<br><br>");
                    }
                }
                else
                {
                    // Cleaned as in aceptarRechazar so the PAC error cannot close the
                    // single-quoted msg early.
                    string mensajeError = oRespuesta.Error.ToString().Trim().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                    respuestaPeticion.Append(oAceptacionRechazo.AceptacionRechazo[i].Uuid + ": " + mensajeError + "<br><br>");
                }

            }
            // Closes the msg literal. With an empty list the reply is "{ success:true, msg: ''}".
            respuestaPeticion.Append("'}");
            respuesta = respuestaPeticion.ToString();
            return respuesta;
        }
        #endregion
        #endregion
    }
}
