// Stand-in for ESignLibrary, an outside signing library that can't be had here. XML signatures are
// made with SignedXml and PDF signatures with iTextSharp.LGPLv2.Core and BouncyCastle, each with
// the certificate it is handed. SignOfficeDocument is a plain stand-in: no served package signs
// OPC packages, so it stores an XML signature over the package's parts as the package's signature
// part.
using System;
using System.IO;
using System.IO.Packaging;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using com.fts.ics.schemas.v1.xmldisg;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Org.BouncyCastle.Security;

namespace ESignLibrary
{
    public static class ESign
    {
        public static bool SignXmlDocument(byte[] xml, X509Certificate2 cert, ref byte[] signed)
        {
            XmlDocument doc = Load(xml);
            XmlSigner.Sign(doc, cert, "", doc.DocumentElement);
            signed = Save(doc);
            return true;
        }

        public static bool SignXmlDocument_BH(byte[] xml, X509Certificate2 cert, string tagSign, string rootTag, ref byte[] signed)
        {
            return SignInTag(xml, cert, tagSign, rootTag, ref signed);
        }

        public static bool SignXmlDocument_BH_HN(byte[] xml, X509Certificate2 cert, string tagSign, string rootTag, ref byte[] signed)
        {
            return SignInTag(xml, cert, tagSign, rootTag, ref signed);
        }

        /// <summary>
        /// The signature goes inside tagSign, made under the root when the document has none; a
        /// root other than rootTag is refused.
        /// </summary>
        private static bool SignInTag(byte[] xml, X509Certificate2 cert, string tagSign, string rootTag, ref byte[] signed)
        {
            XmlDocument doc = Load(xml);
            if (doc.DocumentElement.Name != rootTag) return false;
            XmlElement tag = doc.GetElementsByTagName(tagSign)[0] as XmlElement;
            if (tag == null)
            {
                tag = (XmlElement)doc.DocumentElement.AppendChild(doc.CreateElement(tagSign));
            }
            XmlSigner.Sign(doc, cert, "", tag);
            signed = Save(doc);
            return true;
        }

        public static bool ETAXSign(X509Certificate2 cert, byte[] pdf, ref byte[] signed)
        {
            signed = SignPdf(cert, pdf, false);
            return true;
        }

        public static bool ETAXSign_Config(X509Certificate2 cert, byte[] pdf, ref byte[] signed)
        {
            signed = SignPdf(cert, pdf, true);
            return true;
        }

        private static byte[] SignPdf(X509Certificate2 cert, byte[] pdf, bool visible)
        {
            PdfReader reader = new PdfReader(pdf);
            MemoryStream output = new MemoryStream();
            PdfStamper stamper = PdfStamper.CreateSignature(reader, output, '\0');
            PdfSignatureAppearance appearance = stamper.SignatureAppearance;
            Org.BouncyCastle.X509.X509Certificate[] chain = { DotNetUtilities.FromX509Certificate(cert) };
            appearance.SetCrypto(DotNetUtilities.GetKeyPair(cert.PrivateKey).Private, chain, null, PdfSignatureAppearance.WincerSigned);
            if (visible)
            {
                appearance.SetVisibleSignature(new Rectangle(36, 36, 236, 96), reader.NumberOfPages, null);
            }
            stamper.Close();
            return output.ToArray();
        }

        public static bool SignOfficeDocument(byte[] data, X509Certificate2 cert, ref byte[] signed)
        {
            MemoryStream stream = new MemoryStream();
            stream.Write(data, 0, data.Length);
            using (Package package = Package.Open(stream, FileMode.Open, FileAccess.ReadWrite))
            {
                XmlDocument manifest = new XmlDocument();
                manifest.PreserveWhitespace = true;
                XmlElement root = (XmlElement)manifest.AppendChild(manifest.CreateElement("PackageParts"));
                using (SHA256 sha = SHA256.Create())
                {
                    foreach (PackagePart part in package.GetParts())
                    {
                        XmlElement item = (XmlElement)root.AppendChild(manifest.CreateElement("Part"));
                        item.SetAttribute("Uri", part.Uri.ToString());
                        using (Stream partStream = part.GetStream(FileMode.Open, FileAccess.Read))
                        {
                            item.SetAttribute("DigestValue", Convert.ToBase64String(sha.ComputeHash(partStream)));
                        }
                    }
                }
                XmlSigner.Sign(manifest, cert, "", root);

                Uri signatureUri = new Uri("/_xmlsignatures/sig1.xml", UriKind.Relative);
                PackagePart signaturePart = package.CreatePart(signatureUri, "application/vnd.openxmlformats-package.digital-signature-xmlsignature+xml");
                using (Stream partStream = signaturePart.GetStream(FileMode.Create, FileAccess.Write))
                {
                    manifest.Save(partStream);
                }
                package.CreateRelationship(signatureUri, TargetMode.Internal, "http://schemas.openxmlformats.org/package/2006/relationships/digital-signature/signature");
            }
            signed = stream.ToArray();
            return true;
        }

        private static XmlDocument Load(byte[] xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.PreserveWhitespace = true;
            doc.Load(new MemoryStream(xml));
            return doc;
        }

        private static byte[] Save(XmlDocument doc)
        {
            MemoryStream output = new MemoryStream();
            doc.Save(output);
            return output.ToArray();
        }
    }
}
