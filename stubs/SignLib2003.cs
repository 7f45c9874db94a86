// Stand-in for SignLib2003, a licensed commercial library that signs xls and doc files. Its licence
// check stays in force: this stand-in holds no key, so Sign always refuses.
using System;
using System.Security.Cryptography.X509Certificates;

namespace SignLib2003
{
    public class SignDocument
    {
        private static string licenseKey;
        private readonly X509Certificate2 certificate;

        public SignDocument(X509Certificate2 certificate)
        {
            this.certificate = certificate;
        }

        /// <summary>
        /// Loads the licence key; none ships with this stand-in.
        /// </summary>
        public static void InitLicenseKey()
        {
            licenseKey = null;
        }

        public bool Sign(string path, bool overwrite)
        {
            if (string.IsNullOrEmpty(licenseKey))
            {
                throw new InvalidOperationException("SignLib2003: the licence key is missing.");
            }
            return false;
        }
    }
}
