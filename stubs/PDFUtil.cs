// Stand-in for EVTAROUtilC, an outside utility library that can't be had here: PDF form fields and
// signatures through iTextSharp.LGPLv2.Core, and the declaration types that clsCreatePDF fills
// from Config\HoSoThue.xml.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using iTextSharp.text;
using iTextSharp.text.pdf;

namespace EVTAROUtilC
{
    public class PDFUtil
    {
        /// <summary>
        /// Adds a text field holding the value to the form; the page itself shows the HTML, so the
        /// field takes no room on it.
        /// </summary>
        public void pdfAddFieldWithValue(PdfWriter writer, string name, string value, bool readOnly)
        {
            TextField field = new TextField(writer, new Rectangle(0, 0), name);
            field.Text = value;
            if (readOnly) field.Options = BaseField.READ_ONLY;
            writer.AddAnnotation(field.GetTextField());
        }

        /// <summary>
        /// The PDF's signatures in the order they were made, each with its certificates from the
        /// top of the chain down to the signer's, which comes last.
        /// </summary>
        public static PdfSignature[] GetSignaturesFromPdf(byte[] pdf)
        {
            PdfReader reader = new PdfReader(pdf);
            AcroFields fields = reader.AcroFields;
            List<PdfSignature> result = new List<PdfSignature>();
            foreach (string name in fields.GetSignatureNames())
            {
                List<PdfCertificate> chain = new List<PdfCertificate>();
                foreach (Org.BouncyCastle.X509.X509Certificate cert in fields.VerifySignature(name).SignCertificateChain)
                {
                    Match mst = Regex.Match(cert.SubjectDN.ToString(), @"MST:([^,+]*)");
                    chain.Add(new PdfCertificate { DN_MST = mst.Success ? mst.Groups[1].Value.Trim() : "" });
                }
                chain.Reverse();
                result.Add(new PdfSignature { Certificate = chain.ToArray() });
            }
            reader.Close();
            return result.ToArray();
        }

        /// <summary>
        /// Removes every signature field, signed or blank; pdf receives the new PDF's bytes.
        /// </summary>
        public static void RemoveAllSignaturesFromPdf(ref object pdf)
        {
            PdfReader reader = new PdfReader((byte[])pdf);
            MemoryStream output = new MemoryStream();
            PdfStamper stamper = new PdfStamper(reader, output);
            List<string> names = new List<string>(stamper.AcroFields.GetSignatureNames());
            names.AddRange(stamper.AcroFields.GetBlankSignatureNames());
            foreach (string name in names)
            {
                stamper.AcroFields.RemoveField(name);
            }
            stamper.Close();
            pdf = output.ToArray();
        }
    }

    public class PdfSignature
    {
        public PdfCertificate[] Certificate;
    }

    public class PdfCertificate
    {
        /// <summary>
        /// The tax code from the subject's MST: entry, "" when there is none.
        /// </summary>
        public string DN_MST;
    }
}

namespace EVTAROUtilC.XsdToXml
{
    public class HSoThueDTu
    {
        public string maTKhai { get; set; }
        public string tenTKhai { get; set; }
        public string moTaBMau { get; set; }
        public string schemaPath { get; set; }
        public string[] schemaRepeat { get; set; }
        public string xslName { get; set; }
        public List<PhuLuc> PhuLuc { get; set; }
        public SortedList MapEtax_XMLFieldType { get; set; } = new SortedList();
    }

    public class PhuLuc
    {
        public string maPLuc { get; set; }
        public string tenPLuc { get; set; }
        public string schemaName { get; set; }
        public string moTaBMau { get; set; }
        public string[] schemaRepeat { get; set; }
        public SortedList MapEtax_XMLFieldType { get; set; } = new SortedList();
    }
}
