/*
 * Static state shared across CKSService calls: the default certificate, the log text box and the
 * certificate table keyed by tax code.
 */
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;
using System.Collections;

namespace EVTARO.CongKyService
{
    public class Common
    {
        public const string URI = "data"; // khong duoc thay doi tham chieu nay
        public static X509Certificate2 Cert;
        public static RichTextBox objText;
        /// <summary>
        /// GetCertFromHashTable casts each value to X509Certificate2.
        /// </summary>
        public static Hashtable listCer = new Hashtable();
        public Common() { }
    }
}
