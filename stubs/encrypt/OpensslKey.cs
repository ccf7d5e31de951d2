// Stand-in for OpensslKey of the in-house "encrypt" library: reads a PKCS#8 EncryptedPrivateKeyInfo
// (DER, as in a SAT .key file) with its password through BouncyCastle and returns the RSA key, or
// null for input it can't read (wrong password, not a key, not RSA).
using System.Security.Cryptography;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Security;

namespace encrypt
{
    public class OpensslKey
    {
        public static RSACryptoServiceProvider DecodeEncryptedPrivateKeyInfo(byte[] encpkcs8, string secpswd)
        {
            try
            {
                var key = (RsaPrivateCrtKeyParameters)PrivateKeyFactory.DecryptKey(secpswd.ToCharArray(), encpkcs8);
                var rsa = new RSACryptoServiceProvider();
                rsa.ImportParameters(DotNetUtilities.ToRSAParameters(key));
                return rsa;
            }
            catch
            {
                return null;
            }
        }
    }
}
