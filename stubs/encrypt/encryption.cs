// Stand-in for the in-house "encrypt" library (its encryption class), which is not in the
// repository. Rijndael (AES) in CBC mode with a key derived from the pass phrase and salt
// (PasswordDeriveBytes with the given hash name and iterations, keySize bits); the IV is the
// ASCII text of initVector, 16 characters for the 16-byte block. The cipher text is Base64.
using System;
using System.Security.Cryptography;
using System.Text;

namespace encrypt
{
    public class encryption
    {
        public static string Encrypt(string plainText, string passPhrase, string saltValue, string hashAlgorithm,
                                     int passwordIterations, string initVector, int keySize)
        {
            byte[] plain = Encoding.UTF8.GetBytes(plainText);
            using (var cipher = Cipher(passPhrase, saltValue, hashAlgorithm, passwordIterations, initVector, keySize))
            using (var encryptor = cipher.CreateEncryptor())
            {
                return Convert.ToBase64String(encryptor.TransformFinalBlock(plain, 0, plain.Length));
            }
        }

        public static string Decrypt(string cipherText, string passPhrase, string saltValue, string hashAlgorithm,
                                     int passwordIterations, string initVector, int keySize)
        {
            byte[] data = Convert.FromBase64String(cipherText);
            using (var cipher = Cipher(passPhrase, saltValue, hashAlgorithm, passwordIterations, initVector, keySize))
            using (var decryptor = cipher.CreateDecryptor())
            {
                return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 0, data.Length));
            }
        }

        private static RijndaelManaged Cipher(string passPhrase, string saltValue, string hashAlgorithm,
                                              int passwordIterations, string initVector, int keySize)
        {
            using (var derive = new PasswordDeriveBytes(passPhrase, Encoding.ASCII.GetBytes(saltValue), hashAlgorithm, passwordIterations))
            {
                return new RijndaelManaged { Mode = CipherMode.CBC, Key = derive.GetBytes(keySize / 8), IV = Encoding.ASCII.GetBytes(initVector) };
            }
        }
    }
}
