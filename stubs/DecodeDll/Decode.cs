// Stand-in for the in-house DecodeDll library, which is not in the repository: a reversible
// encoding of the certificate password that 006 stores (Base64 of its UTF-8 bytes).
using System;
using System.Text;

namespace DecodeDll
{
    public class Decode
    {
        public static void EncodePassCert(string plain, ref string encoded)
        {
            encoded = Convert.ToBase64String(Encoding.UTF8.GetBytes(plain));
        }

        public static void DecodePassCert(string encoded, ref string plain)
        {
            plain = Encoding.UTF8.GetString(Convert.FromBase64String(encoded));
        }
    }
}
