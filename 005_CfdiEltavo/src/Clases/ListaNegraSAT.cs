/*
 * Queries a remote taxpayer blacklist API over HTTP and keeps the outcome in instance fields that
 * callers read through the properties. obtenerTokenApi must run first: it logs in with Basic
 * credentials from the app settings and stores an authorization header line in the token field.
 * validarContribuyenteApi then sends that line with a GET for the RFC set through RfcEmisor, keeps
 * the raw JSON, and deserializes it into ListasNegras, whose status and notFound values decide the
 * status text and the boolean result. Errors are caught and recorded as a rejection id, method
 * name and cleaned message rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using System.IO;

using System.Configuration;
using System.Web.Script.Serialization;
using System.Net;

namespace CfdiEltavo.Clases
{
    public class ListaNegraSAT
    {
        /// <summary>
        /// State fields start empty and are not reset between calls, so a reused instance keeps
        /// values from earlier calls.
        /// </summary>
        private string _strResultado = string.Empty;
        private string _strErrorCode = string.Empty;
        private string _strRechazoId = string.Empty;
        private string _strErrorMetodo = string.Empty;
        private string _strToken = string.Empty;
        private string _strRfcEmisor = string.Empty;
        private string _strEstatusContibuyente = string.Empty;
        private string _strRegistrosListaNegras = string.Empty;
        private ListasNegras _registroListasNegras;

        public string Resultado { get { return this._strResultado; } }
        public string ErrorCode { get { return this._strErrorCode; } }
        public string RechazoId { get { return this._strRechazoId; } }
        public string ErrorMetodo { get { return this._strErrorMetodo; } }
        public string EstatusContibuyente { get { return this._strEstatusContibuyente; } }
        public string RfcEmisor { set { this._strRfcEmisor = value; } }
        public string Token { get { return this._strToken; } set { this._strToken = value; } }
        public int TiempoToken { get { return _intTiempoToken; } }
        public string JSONRegistroListasNegras { get { return this._strRegistrosListaNegras; } }
        public ListasNegras RegistroListasNegras { get { return this._registroListasNegras; } }

        /// <summary>
        /// Static settings are read once, when the class is first used; TiempoToken must parse as
        /// an integer.
        /// </summary>
        private static string _strUrlApi = ConfigurationManager.AppSettings["UrlApi"].ToString();
        private static string _strUsuarioApi = ConfigurationManager.AppSettings["UsuarioApi"].ToString();
        private static string _strcontrasenaApi = ConfigurationManager.AppSettings["ContrasenaApi"].ToString();
        private static int _intTiempoToken = int.Parse(ConfigurationManager.AppSettings["TiempoToken"].ToString());
        #region "obtenerTokenApi"
        public bool obtenerTokenApi()
        {
            bool blnResultado = true;

            try
            {
                string strAuthorization = "";
                // The Basic credential is the base64 of the UTF-8 text "user:password".
                strAuthorization = Convert.ToBase64String(Encoding.UTF8.GetBytes(_strUsuarioApi + ":" + _strcontrasenaApi));
                var httpRequest = (HttpWebRequest)WebRequest.Create(_strUrlApi + "login");
                httpRequest.Method = "POST";
                httpRequest.PreAuthenticate = true;

                httpRequest.Headers.Add("authorization: Basic " + strAuthorization + " ");
                using (var httpResponse = (HttpWebResponse)httpRequest.GetResponse())
                {
                    // The loop reads the response headers by index; when an entry's lowercased
                    // text equals "authorization", it takes the entry at the following index as
                    // the token value.
                    for (int intIndice = 0; intIndice < httpResponse.Headers.Count; intIndice++)
                    {
                        if (httpResponse.Headers[intIndice].ToString().ToLower() == "authorization")
                        {
                            // The token is stored as a whole header line, e.g. "Authorization:
                            // abc", so validarContribuyenteApi can pass it to Headers.Add in one
                            // piece.
                            this._strToken ="Authorization: "+ httpResponse.Headers[intIndice + 1].ToString();
                            break;
                        }
                    }
                }
                // If no matching header set a token, the call fails with rejection LN100-10000.
                if (string.IsNullOrEmpty(_strToken)) {
                     _strRechazoId  = "LN100-10000";
                    _strErrorMetodo = "obtenerTokenApi";
                    _strResultado = "Token Vacio ";
                    return false;
                }
               
            }
            catch (Exception ex)
            {
                 _strRechazoId  = "LN101-10001";
                _strErrorMetodo = "obtenerTokenApi";
                // Single quotes and slashes are stripped and newlines become spaces; an inner
                // exception's message is appended after "<br>".
                _strResultado = "No se pudo obtener el token: " + ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ").Replace(System.Environment.NewLine, " ");
                if (ex.InnerException != null) { _strResultado += "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ").Replace(System.Environment.NewLine, " "); }                

                return false;
            }

            return blnResultado;


        }
        #endregion

        #region "validarContribuyenteApi"
        public bool validarContribuyenteApi()
        {
            bool blnResultado = true;
            try
            {
                // The RFC is URL-escaped, and a null RFC is sent as an empty value.
                var httpRequest = (HttpWebRequest)WebRequest.Create(_strUrlApi + "taxpayers/query?taxpayerRFC=" + Uri.EscapeDataString(_strRfcEmisor ?? string.Empty));
                httpRequest.Method = "GET";
                httpRequest.ContentType = "application/json";
                // This header line comes from obtenerTokenApi, so that method must have succeeded
                // on this instance first.
                httpRequest.Headers.Add(_strToken);
                var httpResponse = (HttpWebResponse)httpRequest.GetResponse();
                using (var sr = new StreamReader(httpResponse.GetResponseStream(), Encoding.UTF8))
                {
                    _strRegistrosListaNegras = sr.ReadToEnd();
                    _registroListasNegras = new JavaScriptSerializer().Deserialize<ListasNegras>(_strRegistrosListaNegras);
                    _strEstatusContibuyente = _registroListasNegras.status;
                    // A status of "definitivo", in any letter case, is the only outcome that
                    // returns false, with rejection LN100-1000.
                    if (!string.IsNullOrEmpty(_strEstatusContibuyente) && _strEstatusContibuyente.ToLower().Equals("definitivo"))
                    {
                        _strRechazoId = "LN100-1000";
                        _strErrorMetodo = "validarContribuyente";
                        blnResultado = false;
                    }
                    else if (string.IsNullOrEmpty(_strEstatusContibuyente))
                    {
                        // With no status, the notFound text decides the label: "true" gives "No
                        // localizado", anything else gives "Confiable"; both return true.
                        if (_registroListasNegras.notFound.ToString().ToLower() == "true")
                        {
                            _strEstatusContibuyente = "No localizado";
                            blnResultado = true;
                        }
                        else
                        {
                            _strEstatusContibuyente = "Confiable";
                            blnResultado = true;
                        }
                    }
                    else
                    {
                        blnResultado = true;
                    }

                    // For a not-found taxpayer, the raw JSON is read again as a dictionary to get
                    // notFoundDate, and a synthetic "No localizado" entry is added to listRecords;
                    // this needs listRecords to be present in the response.
                    if (_registroListasNegras.notFound.ToString().ToLower() == "true")
                    {
                        Descripcion _desRegist = new Descripcion();
                        object _objdatosreg = (new JavaScriptSerializer().DeserializeObject(_strRegistrosListaNegras));
                        _desRegist.satPubDate = ((Dictionary<string, object>)_objdatosreg)["notFoundDate"].ToString();
                        _desRegist.type = "No localizado";
                        _registroListasNegras.listRecords.Add(_desRegist);
                    }
                    
                }
            }
            catch (Exception ex)
            {
                // An exception whose message contains "404" is taken to mean the taxpayer is not
                // listed, so the status becomes "Confiable" and no rejection is set. Any other
                // failure still returns true, but with status "No consultado" and rejection
                // LN101-10001.
                if (!ex.Message.Contains("404"))
                {
                    blnResultado = true;
                    _strEstatusContibuyente = "No consultado";
                    _strRechazoId = "LN101-10001";
                    _strErrorMetodo = "validarContribuyente";
                    _strResultado = "No se pudo validar el contribuyente en el lista del sat " + ex.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ").Replace(System.Environment.NewLine, " ");
                    if (ex.InnerException != null) { _strResultado += "<br>" + ex.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ").Replace(System.Environment.NewLine, " "); }
                }
                else {
                    blnResultado = true;
                    _strEstatusContibuyente = "Confiable";
                }

            }

            return blnResultado;
        }


        #endregion

    }
}
