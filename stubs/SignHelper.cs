// Stand-in for com.fts.ics.schemas.v1.xmldisg.SignHelper, an outside library that can't be had
// here: an enveloped XML signature (SignedXml) made with the certificate it is handed.
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;

namespace com.fts.ics.schemas.v1.xmldisg
{
    public static class SignHelper
    {
        /// <summary>
        /// Signs the element whose Id is uri; the Signature goes to the end of the root and the
        /// signed document's XML is returned.
        /// </summary>
        public static string Sign(XmlDocument doc, X509Certificate2 cert, string uri)
        {
            XmlSigner.Sign(doc, cert, "#" + uri, doc.DocumentElement);
            return doc.OuterXml;
        }
    }

    /// <summary>
    /// The enveloped signature that the stand-ins share.
    /// </summary>
    internal static class XmlSigner
    {
        internal static void Sign(XmlDocument doc, X509Certificate2 cert, string referenceUri, XmlElement parent)
        {
            SignedXml signedXml = new SignedXml(doc);
            signedXml.SigningKey = cert.PrivateKey;
            Reference reference = new Reference(referenceUri);
            reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
            signedXml.AddReference(reference);
            KeyInfo keyInfo = new KeyInfo();
            keyInfo.AddClause(new KeyInfoX509Data(cert));
            signedXml.KeyInfo = keyInfo;
            signedXml.ComputeSignature();
            parent.AppendChild(doc.ImportNode(signedXml.GetXml(), true));
        }
    }
}
