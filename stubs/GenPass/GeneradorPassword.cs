// Stand-in for the GenPass library, which is not in the repository: a random password of
// LongitudPassword characters, PorcentajeMayusculas percent of them capitals and PorcentajeNumeros
// percent digits, the rest small letters, in random order. Empty when the length is not positive.
using System;
using System.Security.Cryptography;
using System.Text;

namespace GenPass
{
    public class GeneradorPassword
    {
        private const string Minusculas = "abcdefghijklmnopqrstuvwxyz";
        private const string Mayusculas = "ABCDEFGHIJKLMNOPQRSTUVWXYZ";
        private const string Numeros = "0123456789";

        public int LongitudPassword { get; set; }
        public int PorcentajeMayusculas { get; set; }
        public int PorcentajeNumeros { get; set; }

        public string GetNewPassword()
        {
            int largo = Math.Max(LongitudPassword, 0);
            int mayusculas = Math.Min(largo, largo * Math.Max(PorcentajeMayusculas, 0) / 100);
            int numeros = Math.Min(largo - mayusculas, largo * Math.Max(PorcentajeNumeros, 0) / 100);
            var password = new char[largo];
            using (var rng = new RNGCryptoServiceProvider())
            {
                for (int i = 0; i < largo; i++)
                {
                    string fuente = i < mayusculas ? Mayusculas : i < mayusculas + numeros ? Numeros : Minusculas;
                    password[i] = fuente[Next(rng, fuente.Length)];
                }
                // Fisher-Yates, so the capitals and digits are not all at the front.
                for (int i = largo - 1; i > 0; i--)
                {
                    int j = Next(rng, i + 1);
                    char c = password[i]; password[i] = password[j]; password[j] = c;
                }
            }
            return new string(password);
        }

        private static int Next(RandomNumberGenerator rng, int max)
        {
            var b = new byte[4];
            rng.GetBytes(b);
            return (int)(BitConverter.ToUInt32(b, 0) % (uint)max);
        }
    }
}
