/*
 * Reads the INE 1.1 complement from the XML string in Complemento and checks the rules that tie
 * TipoProceso, TipoComite and the Entidad elements together. The caller sets Complemento and calls
 * ValidarINE11, which deserializes the string and runs validarTipoProceso then validarTipoComite,
 * stopping at the first false. Each step sets ErrorCode and ErrorMetodo on entry, and Resultado
 * and RechazoId are written only on failure or exception.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

namespace CfdiEltavo.Clases.Complementos.INE.Version11
{
    /// <summary>
    /// Valida el complemento INE 1.1 de un CFDI 3.3: el tipo de proceso, el tipo de comite y las
    /// entidades. Se detiene en la primera regla que falla y deja su mensaje en Resultado y su clave
    /// en RechazoId.
    /// </summary>
    public class ValINE11
    {
        private string _strResultado = string.Empty;
        private string _strRechazoId = string.Empty;
        private string _strErrorCode = string.Empty;
        private string _strErrorMetodo = string.Empty;
        private string _strComplemento = string.Empty;
        private CfdiEltavo.Clases.Comprobante33.Comprobante cfd33 = new Comprobante33.Comprobante();

        public CfdiEltavo.Clases.Comprobante33.Comprobante Cfd33
        {
            get { return cfd33; }
            set { cfd33 = value; }
        }
        public string Complemento
        {
            get { return _strComplemento; }
            set { _strComplemento = value; }
        }
        public string Resultado { get { return _strResultado; } }
        public string RechazoId { get { return _strRechazoId; } }
        public string ErrorCode { get { return _strErrorCode; } }
        public string ErrorMetodo { get { return _strErrorMetodo; } }

        public bool ValidarINE11()
        {
            _strErrorCode = "INE100";
            _strErrorMetodo = "ValidarINE11";
            try
            {
                XmlTextReader reader = new XmlTextReader(new MemoryStream(Encoding.UTF8.GetBytes(_strComplemento)));
                reader.XmlResolver = null;
                // Unknown TipoProceso, TipoComite or Ambito text, or a wrong root, makes
                // Deserialize throw and is reported as INE100-9000.
                INE ine = (INE)new XmlSerializer(typeof(INE)).Deserialize(reader);

                if (!validarTipoProceso(ine))
                    return false;
                if (!validarTipoComite(ine))
                    return false;
                return true;
            }
            catch (Exception ex)
            {
                _strRechazoId = "INE100-9000";
                _strResultado = Mensaje(ex);
                return false;
            }
        }

        /// <summary>
        /// Ordinario pide TipoComite. Precampaña y Campaña no llevan TipoComite y piden al menos una
        /// Entidad, cada una con Ambito.
        /// </summary>
        private bool validarTipoProceso(INE ine)
        {
            _strErrorCode = "INE110";
            _strErrorMetodo = "validarTipoProceso";
            // An Ordinario process returns here without looking at entities; those are checked by
            // validarTipoComite through the committee type. A missing TipoProceso also takes this
            // branch, as it reads as Ordinario.
            if (ine.TipoProceso == INETipoProceso.Ordinario)
            {
                if (!ine.TipoComiteSpecified)
                {
                    _strResultado = "El atributo TipoComite debe existir cuando el atributo TipoProceso es Ordinario";
                    _strRechazoId = "INE110-1";
                    return false;
                }
                return true;
            }
            // From here TipoProceso is Precampaña or Campaña.
            if (ine.TipoComiteSpecified)
            {
                _strResultado = "El atributo TipoComite no debe existir cuando el atributo TipoProceso es Precampaña o Campaña";
                _strRechazoId = "INE110-2";
                return false;
            }
            // With XmlElement arrays, no Entidad elements leave the array null, so both null and
            // empty count as none.
            if (ine.Entidad == null || ine.Entidad.Length == 0)
            {
                _strResultado = "Debe existir al menos un elemento Entidad cuando el atributo TipoProceso es Precampaña o Campaña";
                _strRechazoId = "INE110-3";
                return false;
            }
            // Every entity is checked in order; for Campaña with two entities where only the
            // second lacks Ambito, the result is INE110-4 naming entity number 2 and its
            // ClaveEntidad.
            for (int i = 0; i < ine.Entidad.Length; i++)
            {
                if (!ine.Entidad[i].AmbitoSpecified)
                {
                    _strResultado = "La Entidad numero " + (i + 1) + " (" + ine.Entidad[i].ClaveEntidad + ") debe registrar el atributo Ambito cuando el atributo TipoProceso es Precampaña o Campaña";
                    _strRechazoId = "INE110-4";
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Ejecutivo Nacional no lleva Entidad; Ejecutivo Estatal pide al menos una.
        /// </summary>
        private bool validarTipoComite(INE ine)
        {
            _strErrorCode = "INE120";
            _strErrorMetodo = "validarTipoComite";
            // No committee type means there is nothing to check, which holds for any Precampaña or
            // Campaña that passed validarTipoProceso.
            if (!ine.TipoComiteSpecified)
            {
                return true;
            }
            bool boolEntidad = ine.Entidad != null && ine.Entidad.Length > 0;
            if (ine.TipoComite == INETipoComite.EjecutivoNacional && boolEntidad)
            {
                _strResultado = "El elemento Entidad no debe existir cuando el atributo TipoComite es Ejecutivo Nacional";
                _strRechazoId = "INE120-1";
                return false;
            }
            // Directivo Estatal falls through both rules, so it passes with or without entities.
            if (ine.TipoComite == INETipoComite.EjecutivoEstatal && !boolEntidad)
            {
                _strResultado = "Debe existir al menos un elemento Entidad cuando el atributo TipoComite es Ejecutivo Estatal";
                _strRechazoId = "INE120-2";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Builds the error text: apostrophes and slashes removed, line breaks turned into spaces,
        /// and the inner exception message appended after &lt;br&gt; when there is one.
        /// </summary>
        private static string Mensaje(Exception ex)
        {
            string strMensaje = ex.Message.Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
            if (ex.InnerException != null)
                strMensaje = strMensaje + "<br>" + ex.InnerException.Message.Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
            return strMensaje;
        }
    }
}
