/*
 * Declares P/Invoke signatures for three crypt32.dll functions: CertStrToName encodes an X.500
 * name string into bytes, CertCreateSelfSignCertificate creates a self-signed certificate context,
 * and CertFreeCertificateContext releases such a context.
 */
using System;
using System.Runtime.InteropServices;

namespace cfdiEltavoCancelacion.Clases
{
    public class Win32
    {
        /// <summary>
        /// The returned context pointer must be released with CertFreeCertificateContext, and
        /// SetLastError lets a failure be read through Marshal.GetLastWin32Error.
        /// </summary>
        [DllImport("crypt32.dll", SetLastError = true)]
        public static extern IntPtr CertCreateSelfSignCertificate(IntPtr hProv, ref CERT_NAME_BLOB pSubjectIssuerBlob, uint dwFlagsm, ref CRYPT_KEY_PROV_INFO pKeyProvInfo, IntPtr pSignatureAlgorithm, IntPtr pStartTime, IntPtr pEndTime, IntPtr other);

        [DllImport("crypt32.dll", SetLastError = true)]
        public static extern bool CertStrToName(uint dwCertEncodingType, string pszX500, uint dwStrType, IntPtr pvReserved, [In, Out]byte[] pbEncoded, ref uint pcbEncoded, IntPtr other);

        [DllImport("crypt32.dll", SetLastError = true)]
        public static extern bool CertFreeCertificateContext(IntPtr hCertStore);
    }
}
