/*
 * Holds the certificate and XML helpers of the cancellation flow. They check that a .cer and an
 * encrypted .key belong together, build the SolicitudAceptacionRechazo request XML, sign it with
 * an enveloped XML-DSig signature, and verify the signatures in a signed document.
 * validaIntegridadCertificado loads the key, first through encrypt.OpensslKey and then through
 * BouncyCastle, and relies on asignaLlavePrivada to compare public keys. The two validation
 * methods report problems through an out string and a false return, while the other methods let
 * exceptions propagate.
 */
using System;
using System.Linq;
using System.Web;
using System.Xml;
using dataBase;
using System.Security.Cryptography.X509Certificates;

namespace cfdiEltavoCancelacion.Clases
{
    public class Funciones
    {
        /// <summary>
        /// Runs up to three stages, each only if the one before left estatus true: decode the key,
        /// fall back to BouncyCastle when the first decoder returned null, then match the key to
        /// the certificate. error keeps the message of the failing stage after a &lt;br&gt;, with
        /// single quotes turned to spaces, double quotes removed and newlines flattened.
        /// </summary>
        public bool validaIntegridadCertificado(byte[] cer, byte[] key, string password, out string error)
        {
            error = "";
            bool estatus = true;
            System.Security.Cryptography.RSACryptoServiceProvider rsaKey;
            System.Security.Cryptography.X509Certificates.X509Certificate2 certificadoBase64;
            try
            {
                //Cargamos certificado
                rsaKey = null;
                // A certificate that cannot be read throws here and is reported by the outer catch
                // as a certificate-loading error.
                certificadoBase64 = new System.Security.Cryptography.X509Certificates.X509Certificate2(cer);

                //Cargamos llave privada encriptada
                try
                {
                    rsaKey = encrypt.OpensslKey.DecodeEncryptedPrivateKeyInfo(cer, password);
                }
                catch (Exception ex)
                {
                    Exception excepcion = ex;
                    error = "No se pudo cargar la Llave Privada.<br>" + excepcion.Message.ToString().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                    estatus = false;
                }

                // The fallback runs only when the first decoder returned null without throwing; a
                // thrown exception has already ended validation.
                if (estatus)
                {
                    //Si no pudimos cargar la llave privada probamos desencriptándola con BouncyCastle
                    if (rsaKey == null)
                    {
                        try
                        {
                            // BouncyCastle decrypts the key bytes with the password, and the
                            // result is cast to an RSA CRT private key; a non-RSA key fails the
                            // cast and lands in the catch.
                            var pKey = Org.BouncyCastle.Security.PrivateKeyFactory.DecryptKey(password.ToCharArray(), key);
                            var rsaKeyParam = Org.BouncyCastle.Security.DotNetUtilities.ToRSAParameters(
                                (Org.BouncyCastle.Crypto.Parameters.RsaPrivateCrtKeyParameters)pKey);
                            var provider = new System.Security.Cryptography.RSACryptoServiceProvider();
                            // The parameters are copied into an RSACryptoServiceProvider so that
                            // the key matching below works with a .NET RSA object.
                            provider.ImportParameters(rsaKeyParam);
                            rsaKey = provider;

                        }
                        catch (Exception ex)
                        {
                            Exception excepcion = ex;
                            error = "La llave privada esta vacia.<br>" + excepcion.Message.ToString().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                            estatus = false;
                        }
                    }
                }

                //Validamos que la llave privada corresponde al certificado
                if (estatus)
                {
                    try
                    {
                        // The copy that carries the key is not used afterwards; what matters is
                        // whether the call throws because the keys differ.
                        certificadoBase64 = asignaLlavePrivada(certificadoBase64, rsaKey);
                    }
                    catch (Exception ex)
                    {
                        Exception excepcion = ex;
                        error = "No se pudo cargar la Llave Privada.<br>" + excepcion.Message.ToString().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
                        estatus = false;
                    }
                }
            }
            catch (Exception ex)
            {
                Exception excepcion = ex;
                estatus = false;
                error = "Error al cargar el certificado.<br>" + excepcion.Message.ToString().Replace("'", " ").Replace("\"", "").Replace(Environment.NewLine, " ");
            }
            // True only when the certificate loaded, the key decrypted and the two keys matched.
            return estatus;
        }

        // Asocia la llave privada al certificado; como el setter de PrivateKey, exige que corresponda a su llave pública
        public X509Certificate2 asignaLlavePrivada(X509Certificate2 cer, System.Security.Cryptography.RSA llave)
        {
            // Compares only the public parts, exported as XML with modulus and exponent; a key
            // belonging to another certificate has a different modulus and throws here.
            if (cer.PublicKey.Key.ToXmlString(false) != llave.ToXmlString(false))
                throw new System.Security.Cryptography.CryptographicException("La llave privada no corresponde al certificado.");
            // CopyWithPrivateKey returns a new certificate object and leaves cer itself without a
            // private key.
            return cer.CopyWithPrivateKey(llave);
        }

        /// <summary>
        /// Builds a request with one Folios element that holds a single UUID and its Respuesta; the
        /// answer text passed in is written unchanged.
        /// </summary>
        public string generaXmlCancelacion(string rfcReceptor, string uuid, string respuesta)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement solicitudAceptacionRechazo = doc.CreateElement("SolicitudAceptacionRechazo");
            XmlAttribute atributo = doc.CreateAttribute("RfcReceptor");
            atributo.Value = rfcReceptor;
            solicitudAceptacionRechazo.Attributes.Append(atributo);
            atributo = doc.CreateAttribute("RfcPacEnviaSolicitud");
            // RfcPac must exist in appSettings, because a missing key makes ToString throw a
            // NullReferenceException.
            atributo.Value = System.Configuration.ConfigurationManager.AppSettings["RfcPac"].ToString();
            solicitudAceptacionRechazo.Attributes.Append(atributo);
            atributo = doc.CreateAttribute("Fecha");
            // Uses local server time to the second, with no offset or zone.
            atributo.Value = System.DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
            solicitudAceptacionRechazo.Attributes.Append(atributo);

            XmlElement folios = doc.CreateElement("Folios");
            XmlElement Uuid = doc.CreateElement("UUID");
            Uuid.InnerText = uuid;
            
            XmlElement Respuesta = doc.CreateElement("Respuesta");
            Respuesta.InnerText = respuesta;
            folios.AppendChild(Uuid);
            folios.AppendChild(Respuesta);
            solicitudAceptacionRechazo.AppendChild(folios);
            doc.AppendChild(solicitudAceptacionRechazo);
            // The namespace declarations are added as plain attributes on the root element after
            // it is built.
            doc.DocumentElement.SetAttribute("xmlns", "http://cancelacfd.sat.gob.mx");
            doc.DocumentElement.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance");
            doc.DocumentElement.SetAttribute("xmlns:xsd", "http://www.w3.org/2001/XMLSchema");
            // InnerXml of a document without a declaration, so the string starts at the root
            // element.
            return doc.InnerXml;
        }

        public string SignXml(string strXml, X509Certificate2 cer)
        {
            XmlDocument xmlDoc = new XmlDocument();
            // Malformed XML throws from LoadXml, and since this method has no catch the error
            // reaches the caller.
            xmlDoc.LoadXml(strXml);

            if (xmlDoc == null)
                throw new ArgumentException("Parametro xmlDoc vacio");

            System.Security.Cryptography.Xml.SignedXml signedXml = new System.Security.Cryptography.Xml.SignedXml(xmlDoc);

            // The certificate must carry its private key as an RSACryptoServiceProvider; any other
            // key type fails the cast.
            signedXml.SigningKey = (System.Security.Cryptography.RSACryptoServiceProvider)cer.PrivateKey;

            System.Security.Cryptography.Xml.Reference reference = new System.Security.Cryptography.Xml.Reference();
            // An empty Uri together with the enveloped transform signs the whole document while
            // leaving the Signature element out of the digest.
            reference.Uri = "";

            System.Security.Cryptography.Xml.XmlDsigEnvelopedSignatureTransform env = new System.Security.Cryptography.Xml.XmlDsigEnvelopedSignatureTransform();
            reference.AddTransform(env);

            signedXml.AddReference(reference);

            System.Security.Cryptography.Xml.KeyInfo keyInfo = new System.Security.Cryptography.Xml.KeyInfo();
            System.Security.Cryptography.Xml.KeyInfoX509Data x509Data = new System.Security.Cryptography.Xml.KeyInfoX509Data();
            x509Data.AddCertificate(cer);
            // KeyInfo carries both the full certificate and its issuer name and serial number.
            x509Data.AddIssuerSerial(cer.Issuer, cer.GetSerialNumberString());
            keyInfo.AddClause(x509Data);

            signedXml.KeyInfo = keyInfo;
            signedXml.ComputeSignature();

            XmlElement xmlDigitalSignature = signedXml.GetXml();
            // The signature is appended as the last child of the root element.
            xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xmlDigitalSignature, true));

            return xmlDoc.InnerXml;
        }

        public bool validarFirmaXmlCer(string strXmlCancelacion, out string error)
        {
            error = string.Empty;
            bool regreso = true;
            try
            {
                XmlDocument xmlDocumento = new XmlDocument();
                // With no resolver, no external entities or DTDs are fetched while the document
                // loads.
                xmlDocumento.XmlResolver = null;
                xmlDocumento.LoadXml(strXmlCancelacion);
                bool signatureValida = true;

                System.Security.Cryptography.CspParameters cspParameters = new System.Security.Cryptography.CspParameters();
                cspParameters.KeyContainerName = "XML_DSIG_RSA_KEY";
                System.Security.Cryptography.RSACryptoServiceProvider rsaKey = new System.Security.Cryptography.RSACryptoServiceProvider(cspParameters);

                System.Security.Cryptography.Xml.SignedXml signedXml = new System.Security.Cryptography.Xml.SignedXml(xmlDocumento);

                // A document with no Signature element skips the loop and counts as valid.
                XmlNodeList nodeList = xmlDocumento.GetElementsByTagName("Signature");
                //Obtenemos certificado del XML, con la clave publica
                XmlNodeList nodeKey = xmlDocumento.GetElementsByTagName("X509Certificate");
                // Every signature is checked against the first embedded X509Certificate; if there
                // is none, the null node throws and the catch returns false with the message.
                System.Security.Cryptography.X509Certificates.X509Certificate2 certificado = new System.Security.Cryptography.X509Certificates.X509Certificate2(Convert.FromBase64String(nodeKey[0].InnerText));

                //Corroborar la firma por cada tag Signature existente
                foreach (System.Xml.XmlElement Signature in nodeList)
                    {
                        signedXml.LoadXml(Signature);
                        // Passing true checks only the signature value against the certificate's
                        // public key, without validating the certificate chain or its validity
                        // period.
                        signatureValida = signedXml.CheckSignature(certificado, true);
                        if (!signatureValida)
                        {
                            regreso = false;
                            break;
                        }
                    }

                // The loop stops at the first invalid signature, so false comes back with error
                // left empty.
                return regreso;
            }
            catch (Exception ex)
            {
                error = ex.Message;
                return false;
            }
        }

    }
}
