/*
 * Each test copies the sample declaration, its HTML templates and times.ttf into a new temp
 * folder, since xUnit creates a fresh instance per test and Edit rewrites the copied XML in place.
 * The constructor points clsCreatePDF at that copy, and a test may change one node of a sample
 * file. The outcome is read back with iTextSharp: AllText joins the decoded page and form streams,
 * whose text sits in parenthesized PDF strings, and Images counts image objects. The other tests
 * call AddFieldToPDF, the TripleDES pair, CreateBarcode, GetMSTFromLastSignPdf and InsertAPicture
 * directly.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using CreatePDF;
using DocumentFormat.OpenXml.Packaging;
using ESignLibrary;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using Xunit;

namespace CreatePDF.Tests
{
    /// <summary>
    /// clsCreatePDF as a program calls it, on a fresh copy of the example's sample declaration.
    /// </summary>
    public class clsCreatePDFTests
    {
        /// <summary>
        /// Format N gives 32 hex digits with no hyphens, so each test instance writes into a folder
        /// of its own.
        /// </summary>
        private readonly string startup = Path.Combine(Path.GetTempPath(), "createpdf-" + Guid.NewGuid().ToString("N"));
        private readonly clsCreatePDF pdf = new clsCreatePDF();

        public clsCreatePDFTests()
        {
            string bin = AppDomain.CurrentDomain.BaseDirectory;
            // The match runs on the whole path, so every file under a Sample or HtmFile folder
            // comes along with the font.
            foreach (string file in Directory.GetFiles(bin, "*", SearchOption.AllDirectories)
                .Where(f => f.Contains("Sample") || f.Contains("HtmFile") || f.EndsWith("times.ttf")))
            {
                // Cutting off the output folder keeps each file's relative layout; TrimStart stops
                // the rest from starting with '/', which would make Path.Combine drop startup.
                string copy = Path.Combine(startup, file.Substring(bin.Length).TrimStart('/'));
                Directory.CreateDirectory(Path.GetDirectoryName(copy));
                File.Copy(file, copy);
            }
            pdf.StartupPath = startup;
            pdf.sPathDatabase = Path.Combine(startup, "Sample", "Database.xml");
            // This tax code is the one that names the Data folder in PdfPath.
            pdf.sKey_MADN = "0101234567";
        }

        /// <summary>
        /// Sets the inner text of the first node the XPath finds, or removes that node when value
        /// is null; an XPath that matches nothing throws NullReferenceException.
        /// </summary>
        private void Edit(string file, string xpath, string value)
        {
            string path = Path.Combine(startup, "Sample", file);
            XmlDocument doc = new XmlDocument();
            doc.Load(path);
            XmlNode node = doc.SelectSingleNode(xpath);
            if (value == null) node.ParentNode.RemoveChild(node);
            else node.InnerText = value;
            doc.Save(path);
        }

        /// <summary>
        /// Absolute form of the relative path that the first test expects back, taken under the
        /// startup folder.
        /// </summary>
        private string PdfPath
        {
            get { return Path.Combine(startup, "Data", "0101234567", "FilePDF", "2026", "TK_106.pdf"); }
        }

        /// <summary>
        /// The text of every content stream, pages and the forms they draw alike.
        /// </summary>
        private static string AllText(PdfReader reader)
        {
            StringBuilder text = new StringBuilder();
            // Object 0 heads the free list, so the scan covers object numbers 1 to XrefSize - 1.
            for (int i = 1; i < reader.XrefSize; i++)
            {
                PrStream stream = reader.GetPdfObject(i) as PrStream;
                // && binds tighter than ||, so this keeps streams with no Subtype, as page
                // contents are, and Form XObjects, and drops images and other subtyped streams.
                if (stream != null && stream.Get(PdfName.Subtype) == null || stream != null && PdfName.Form.Equals(stream.Get(PdfName.Subtype)))
                {
                    // GetStreamBytes returns the stream decompressed; code page 1252 maps each
                    // byte to one char, so (Hoa don so 0000124) reads as written, with a ')'
                    // inside a string escaped as \).
                    text.Append(Encoding.GetEncoding(1252).GetString(PdfReader.GetStreamBytes(stream)));
                }
            }
            return text.ToString();
        }

        /// <summary>
        /// Counts image XObjects in the whole file, so an image stored once but drawn on several
        /// pages counts once.
        /// </summary>
        private static int Images(PdfReader reader)
        {
            int count = 0;
            for (int i = 1; i < reader.XrefSize; i++)
            {
                PrStream stream = reader.GetPdfObject(i) as PrStream;
                if (stream != null && PdfName.Image.Equals(stream.Get(PdfName.Subtype))) count++;
            }
            return count;
        }

        /// <summary>
        /// content must match the saved file byte for byte, and the returned path, relative with a
        /// leading backslash, is also written to File 1's database entry with status 1.
        /// </summary>
        [Fact]
        public void CreateFilePDF_PrintsTheSampleWithItsAppendixInvoicesAndBarcodes()
        {
            string path = "";
            byte[] content = null;

            Assert.Equal("", pdf.CreateFilePDF("1", ref path, ref content));

            Assert.Equal(@"\Data\0101234567\FilePDF\2026\TK_106.pdf", path);
            Assert.Equal(File.ReadAllBytes(PdfPath), content);
            PdfReader reader = new PdfReader(content);
            Assert.Equal(4, reader.NumberOfPages);
            string text = AllText(reader);
            Assert.Contains("(Nguoi nop thue: Cong ty Mau)", text);
            Assert.Contains("(Hang hoa B)", text);
            Assert.Contains("(0000124)", text);
            Assert.Contains("(Hoa don so 0000124)", text);
            // Two barcodes, one a page of the declaration and its appendix, and the invoice image.
            Assert.Equal(3, Images(reader));
            XmlDocument db = new XmlDocument();
            db.Load(pdf.sPathDatabase);
            Assert.Equal(path, db.SelectSingleNode("//File[id='1']/filePath").InnerText);
            Assert.Equal("1", db.SelectSingleNode("//File[id='1']/status").InnerText);
        }

        /// <summary>
        /// With type 180 the invoice image still comes through but no barcode does, so exactly one
        /// image remains.
        /// </summary>
        [Fact]
        public void CreateFilePDF_AddsTheInvoicesOfG10_180WithoutBarcodes()
        {
            Edit("Database.xml", "//File/type", "180");
            string path = "";

            Assert.Equal("", pdf.CreateFilePDF("1", ref path));

            PdfReader reader = new PdfReader(PdfPath);
            Assert.Equal(4, reader.NumberOfPages);
            Assert.Equal(1, Images(reader));
            Assert.Contains("(Hoa don so 0000124)", AllText(reader));
        }

        /// <summary>
        /// With typeIn 1 the page is landscape and the declaration's values also land in form
        /// fields; soLan comes through as an empty field.
        /// </summary>
        [Fact]
        public void CreateFilePDF_PrintsLandscapeWithTheFieldsInTheForm()
        {
            Edit("Database.xml", "//File/typeIn", "1");
            Edit("Database.xml", "//File/sendType", "G01");
            string path = "";

            Assert.Equal("", pdf.CreateFilePDF("1", ref path));

            PdfReader reader = new PdfReader(PdfPath);
            Assert.Equal(2, reader.NumberOfPages);
            // GetPageSizeWithRotation swaps width and height for a rotated page, so this holds for
            // a rotated portrait page as well as a landscape one.
            Assert.True(reader.GetPageSizeWithRotation(1).Width > reader.GetPageSizeWithRotation(1).Height);
            Assert.Contains("(TO KHAI THUE \\(ngang\\))", AllText(reader));
            Assert.Equal(2, Images(reader));
            Assert.Equal("0101234567", reader.AcroFields.GetField("mst"));
            Assert.Equal("2500000", reader.AcroFields.GetField("ct02_2"));
            Assert.Equal("kydientu", reader.AcroFields.GetField("nguoiKy"));
            Assert.Equal("", reader.AcroFields.GetField("soLan"));
            Assert.Equal("0000124", reader.AcroFields.GetField("pl01_2"));
        }

        /// <summary>
        /// Three cases with sendType G01: the sample header shows the agent line, a header without
        /// the D_40 cell shows it too, and only a header whose D_40 is 0 hides it.
        /// </summary>
        [Fact]
        public void CreateFilePDF_ShowsTheAgentHeaderUnlessD40IsAnotherValue()
        {
            Edit("Database.xml", "//File/sendType", "G01");
            string path = "";
            Assert.Equal("", pdf.CreateFilePDF("1", ref path));
            Assert.Contains("(Dai ly thue: Dai ly Thue Mau)", AllText(new PdfReader(PdfPath)));

            Edit("Header_01.xml", "//Cell[@CellID='D_40']", null);
            Assert.Equal("", pdf.CreateFilePDF("1", ref path));
            Assert.Contains("(Dai ly thue: Dai ly Thue Mau)", AllText(new PdfReader(PdfPath)));

            // Rewrites the header whole, with D_40 set to 0 as its only cell.
            File.WriteAllText(Path.Combine(startup, "Sample", "Header_01.xml"), "<Envelope><Cells><Cell CellID=\"D_40\" Value=\"0\" /></Cells></Envelope>");
            Assert.Equal("", pdf.CreateFilePDF("1", ref path));
            Assert.DoesNotContain("Dai ly thue", AllText(new PdfReader(PdfPath)));
        }

        /// <summary>
        /// Footer.htm stays deleted for the second call, so the test expects the locked PDF to be
        /// reported before the missing template.
        /// </summary>
        [Fact]
        public void CreateFilePDF_AnswersAMissingTemplateAndALockedPdf()
        {
            string path = "";
            File.Delete(Path.Combine(startup, "HtmFile", "Footer.htm"));
            Assert.Equal("Không tìm thấy File " + startup + @"\HtmFile\Footer.htm", pdf.CreateFilePDF("1", ref path));

            Directory.CreateDirectory(Path.GetDirectoryName(PdfPath));
            // FileShare.None keeps the PDF opened exclusively until the block ends, and that is
            // how CreateFilePDF finds it open.
            using (new FileStream(PdfPath, FileMode.Create, FileAccess.ReadWrite, FileShare.None))
            {
                string expected = "File " + startup + @"\Data\0101234567\FilePDF\2026\TK_106.pdf đang mở.";
                Assert.StartsWith(expected, pdf.CreateFilePDF("1", ref path));
            }
        }

        [Fact]
        public void CreateFilePDF_RefusesAGiaHanOtherThanBlankOrX()
        {
            // Puts Y in the header's pipe-separated values, a gia han value that is neither blank
            // nor X.
            Edit("TK_106.xml", "//Header/FieldValue", "Cong ty Mau|0101234567|12/2026|0|Y|||Nguyen Van A|");
            string shown = null;
            // CreateFilePDF shows its error in a modal frmErrHandle dialog and waits, so another
            // thread must read and close that dialog before the call can return.
            Thread closer = new Thread(() =>
            {
                // Reads the dialog until it shows the report, then closes it as a user would.
                DateTime deadline = DateTime.Now.AddSeconds(30);
                while (DateTime.Now < deadline)
                {
                    Thread.Sleep(100);
                    Form box = Application.OpenForms.OfType<GarbeVik.frmErrHandle>().FirstOrDefault();
                    if (box == null) continue;
                    // The dialog's controls must be read on its own thread, hence Invoke; Find
                    // searches child controls recursively.
                    shown = (string)box.Invoke(new Func<string>(() => box.Controls.Find("txtErrorDescription", true)[0].Text));
                    // A dialog showing other text is still closed in the last second before the
                    // deadline, so the test can't hang on it.
                    if (shown.Contains("Lỗi trường gia hạn") || DateTime.Now.AddSeconds(1) > deadline)
                    {
                        box.Invoke(new Action(box.Close));
                        return;
                    }
                }
            });
            closer.Start();
            // Starting path as x lets the assert see CreateFilePDF clear it to an empty string.
            string path = "x";

            string message = pdf.CreateFilePDF("1", ref path);

            // Join ensures the thread has finished writing shown before it is checked.
            closer.Join();
            Assert.Contains("Lỗi trường gia hạn", message);
            Assert.Equal("", path);
            Assert.StartsWith("Lỗi tạo file pdf (FilePDF)", shown);
            Assert.Contains("Lỗi trường gia hạn", shown);
        }

        [Fact]
        public void AddFieldToPDF_FillsTheHtmlAndTheFormAndTrimsTheSigningDate()
        {
            MemoryStream output = new MemoryStream();
            Document document = new Document();
            PdfWriter writer = PdfWriter.GetInstance(document, output);
            document.Open();

            // Names and values pair up by position in the two pipe-separated lists and fill the
            // $name$ marks; the asserts expect " 15 / 12 / 2026 " to become 15/12/2026 and "A 1"
            // to become A1, on the page and in the fields alike.
            pdf.AddFieldToPDF(document, writer, "mst|ngayKy|maLyDoGiaHan", "0101234567| 15 / 12 / 2026 |A 1", "<p>MST $mst$ ngay $ngayKy$ ly do $maLyDoGiaHan$</p>");
            document.Close();

            PdfReader reader = new PdfReader(output.ToArray());
            Assert.Contains("(MST 0101234567 ngay 15/12/2026 ly do A1)", AllText(reader));
            Assert.Equal("15/12/2026", reader.AcroFields.GetField("ngayKy"));
            Assert.Equal("A1", reader.AcroFields.GetField("maLyDoGiaHan"));
        }

        [Fact]
        public void Encrypt_TripleDES_IsUndoneByDecrypt_TripleDES()
        {
            // Mono has no CryptDeriveKey, which both derive their key with.
            Assert.SkipWhen(Type.GetType("Mono.Runtime") != null, "PasswordDeriveBytes.CryptDeriveKey is not supported by Mono");
            string key = pdf.MD5("khoa mau");
            string secret = pdf.Encrypt_TripleDES("<p>Tờ khai $mst$</p>", key);

            Assert.NotEqual("<p>Tờ khai $mst$</p>", secret);
            Assert.Equal("<p>Tờ khai $mst$</p>", pdf.Decrypt_TripleDES(secret, key));
        }

        [Fact]
        public void CreateBarcode_SharesTheChunksOverThePagesAndCarriesAllTheData()
        {
            string header = new string('H', 40);
            string data = string.Concat(Enumerable.Range(0, 5320).Select(i => (char)('a' + i % 26)));
            List<clsCreatePDF.PDFBarCodeValue> values = new List<clsCreatePDF.PDFBarCodeValue>();

            clsCreatePDF.CreateBarcode(data, header, 800, 3, ref values);

            // The seven chunks go three to page 1 and two each to pages 2 and 3.
            Assert.Equal(new[] { 3, 2, 2 }, values.Select(v => v.Value.Count));
            Assert.Equal(new[] { 1, 2, 3 }, values.Select(v => v.Page));
            // The data holds only the letters a to z, so trimming the '#' padding can't cut real
            // data; joined in order, the chunks give back the input.
            Assert.Equal(data, string.Concat(values.SelectMany(v => v.Value).Select(b => b.Value.TrimEnd('#'))));
            Assert.Equal(header, values[0].Value[0].Header);
            // The test expects the last chunk's header cut to its first 38 characters.
            Assert.Equal(header.Substring(0, 38), values[2].Value[1].Header);

            // Fewer chunks than pages: one a page, numbered after those already made.
            clsCreatePDF.CreateBarcode(data.Substring(0, 1000), header, 800, 3, ref values);
            // values is not cleared between calls, so the new pages carry on at 4, and Skip(3)
            // selects only the second call's entries.
            Assert.Equal(new[] { 4, 5, 6 }, values.Skip(3).Select(v => v.Page));
            Assert.Equal(data.Substring(0, 1000), string.Concat(values.Skip(3).Select(v => v.Value.Single().Value.TrimEnd('#'))));
        }

        [Fact]
        public void GetMSTFromLastSignPdf_ReadsTheSignersTaxCode()
        {
            // Needs a certificate with a private key in CurrentUser\My whose subject holds
            // MST:0309876543; without one, the indexer throws and the test fails at once.
            X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly);
            X509Certificate2 cert = store.Certificates.Find(X509FindType.FindBySubjectName, "MST:0309876543", false)[0];
            store.Close();
            MemoryStream output = new MemoryStream();
            Document document = new Document();
            PdfWriter.GetInstance(document, output);
            document.Open();
            document.Add(new Paragraph("To khai"));
            document.Close();
            byte[] signed = null;

            // An unsigned PDF has no signature and gives an empty tax code.
            Assert.Equal("", clsCreatePDF.GetMSTFromLastSignPdf(output.ToArray()));
            Assert.True(ESign.ETAXSign(cert, output.ToArray(), ref signed));
            Assert.Equal("0309876543", clsCreatePDF.GetMSTFromLastSignPdf(signed));

            // A certificate that the test's own CA issued, signed with the CA in the signature's chain.
            RsaKeyPairGenerator keys = new RsaKeyPairGenerator();
            keys.Init(new KeyGenerationParameters(new SecureRandom(), 1024));
            AsymmetricCipherKeyPair caKey = keys.GenerateKeyPair(), signerKey = keys.GenerateKeyPair();
            Org.BouncyCastle.X509.X509Certificate ca = Issue("CN=Test CA, C=VN", caKey.Public, "CN=Test CA, C=VN", caKey.Private);
            // Only the signer's subject carries MST:, inside UID, so the asserted code can come
            // from no other certificate in the chain.
            Org.BouncyCastle.X509.X509Certificate signer = Issue("CN=Cong ty TNHH Hoang Long, UID=MST:0108889990, C=VN", signerKey.Public, "CN=Test CA, C=VN", caKey.Private);
            MemoryStream chained = new MemoryStream();
            PdfStamper stamper = PdfStamper.CreateSignature(new PdfReader(output.ToArray()), chained, '\0');
            stamper.SignatureAppearance.SetCrypto(signerKey.Private, new[] { signer, ca }, null, PdfSignatureAppearance.WincerSigned);
            stamper.Close();

            Assert.Equal("0108889990", clsCreatePDF.GetMSTFromLastSignPdf(chained.ToArray()));
        }

        /// <summary>
        /// Builds a version 3 certificate signed with issuerKey using SHA-256 with RSA; with
        /// matching subject and issuer and the subject's own key, as for the CA, it is self-signed.
        /// </summary>
        private static Org.BouncyCastle.X509.X509Certificate Issue(string subject, AsymmetricKeyParameter key, string issuer, AsymmetricKeyParameter issuerKey)
        {
            X509V3CertificateGenerator generator = new X509V3CertificateGenerator();
            generator.SetSerialNumber(BigInteger.ValueOf(DateTime.Now.Ticks));
            generator.SetSubjectDN(new X509Name(subject));
            generator.SetIssuerDN(new X509Name(issuer));
            generator.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            generator.SetNotAfter(DateTime.UtcNow.AddYears(1));
            generator.SetPublicKey(key);
            return generator.Generate(new Asn1SignatureFactory("SHA256WithRSA", issuerKey));
        }

        [Fact]
        public void InsertAPicture_AddsAnImagePartToTheWordDocument()
        {
            string docx = Path.Combine(startup, "thu.docx");
            // Disposing the package saves the empty document before InsertAPicture opens the same
            // file.
            using (WordprocessingDocument word = WordprocessingDocument.Create(docx, DocumentFormat.OpenXml.WordprocessingDocumentType.Document))
            {
                word.AddMainDocumentPart().Document = new DocumentFormat.OpenXml.Wordprocessing.Document(new DocumentFormat.OpenXml.Wordprocessing.Body());
            }

            clsCreatePDF.InsertAPicture(docx, Path.Combine(startup, "Sample", "hoadon.png"));

            using (WordprocessingDocument word = WordprocessingDocument.Open(docx, false))
            {
                // Single fails unless exactly one image part was added, and that part's bytes must
                // equal the PNG's.
                ImagePart image = word.MainDocumentPart.ImageParts.Single();
                Assert.Equal("image/png", image.ContentType);
                Assert.Equal(File.ReadAllBytes(Path.Combine(startup, "Sample", "hoadon.png")), ReadAll(image.GetStream()));
            }
        }

        /// <summary>
        /// Copies a part stream into a byte array so it can be compared with the file.
        /// </summary>
        private static byte[] ReadAll(Stream stream)
        {
            MemoryStream copy = new MemoryStream();
            stream.CopyTo(copy);
            return copy.ToArray();
        }
    }
}
