/*
 * These tests call each operation of the ICKSService contract over a client channel to the one
 * gateway that GatewayFixture starts. They then check the returned XML, PDF or package with the
 * helpers in Documents. Most of the checks compare the signer with Common.Cert, so they depend on
 * the gateway having chosen that certificate. xUnit builds a new instance for each test and
 * disposes it afterwards, so the channels a test opens through Client() are closed once that test
 * ends.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Packaging;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;
using EVTARO.CKSServiceInterface;
using EVTARO.CongKyService;
using Xunit;

namespace Gateway.Tests
{
    /// <summary>
    /// The collection name ties this class to GatewayCollection, so every test in it shares one
    /// GatewayFixture, which xUnit passes to the constructor.
    /// </summary>
    [Collection("Gateway")]
    public class CKSServiceTests : IDisposable
    {
        /// <summary>
        /// Content types for the main part of the test packages, so the package reads as a Word
        /// document or an Excel workbook.
        /// </summary>
        private const string Docx = "application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml";
        private const string Xlsx = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml";
        private readonly GatewayFixture gateway;

        /// <summary>
        /// Holds the channels opened during one test, so Dispose can close them even when an
        /// assertion fails partway through.
        /// </summary>
        private readonly List<ICKSService> clients = new List<ICKSService>();

        public CKSServiceTests(GatewayFixture gateway)
        {
            this.gateway = gateway;
        }

        /// <summary>
        /// A new client session, closed after the test as a client closes it.
        /// </summary>
        private ICKSService Client()
        {
            // The channel is recorded before it is returned, so it is closed whether or not the
            // test finishes.
            clients.Add(gateway.Client());
            return clients[clients.Count - 1];
        }

        public void Dispose()
        {
            // Channels made by ChannelFactory also implement IClientChannel, so the cast lets each
            // session be closed the way a client ends it.
            foreach (ICKSService client in clients) ((IClientChannel)client).Close();
        }

        /// <summary>
        /// The invoiceData element carries Id="data", which the signature must reference as
        /// "#data". The sellerTaxCode is what SignatureInvoices uses to choose a certificate. Both
        /// values are pasted in without escaping, so they must not contain XML markup characters.
        /// </summary>
        private static string Invoice(string id, string sellerTaxCode)
        {
            return "<inv:invoice xmlns:inv=\"urn:invoice\"><inv:invoiceData Id=\"data\"><inv:invoiceNumber>" + id
                + "</inv:invoiceNumber><inv:sellerTaxCode>" + sellerTaxCode + "</inv:sellerTaxCode></inv:invoiceData></inv:invoice>";
        }

        private static string Message(KetQua result)
        {
            // Failure text comes back as UTF-16 bytes in Content, so it has to be decoded with
            // Encoding.Unicode.
            return Encoding.Unicode.GetString(result.Content);
        }

        [Fact]
        public void SignatureInvoice_SignsTheDataElementWithTheChosenCertificate()
        {
            DataInvoice result = Client().SignatureInvoice(new DataInvoice { Id = "1", XmlContent = Invoice("1", "0101234567") });

            Assert.Equal(1, result.Status);
            // The returned XML text is encoded back to bytes so it can be parsed. VerifyXml then
            // requires exactly one signature whose first reference is "#data".
            X509Certificate2 signer = Documents.VerifyXml(Documents.Xml(Encoding.UTF8.GetBytes(result.XmlContent)), "#data");
            Assert.Equal(Common.Cert.Thumbprint, signer.Thumbprint);
        }

        [Fact]
        public void SignatureInvoices_PicksEachSellersCertificateAndRefusesAnUnknownCode()
        {
            string log = AppDomain.CurrentDomain.BaseDirectory + "CongKyService.txt";
            // The log is removed first so that the later Contains check can only match an entry
            // from this call. File.Delete does not throw when the file is absent.
            File.Delete(log);

            // Results are matched to requests by position: two tax codes that have certificates,
            // and one that has none.
            DataInvoice[] results = Client().SignatureInvoices(new[] {
                new DataInvoice { Id = "A", XmlContent = Invoice("A", "0101234567") },
                new DataInvoice { Id = "B", XmlContent = Invoice("B", "0309876543") },
                new DataInvoice { Id = "C", XmlContent = Invoice("C", "0999999999") } });

            Assert.Equal(1, results[0].Status);
            // The signer's subject must contain "MST:" followed by this invoice's seller tax code,
            // which shows that a different certificate was picked for each seller.
            Assert.Contains("MST:0101234567", Documents.VerifyXml(Documents.Xml(Encoding.UTF8.GetBytes(results[0].XmlContent)), "#data").Subject);
            Assert.Equal(1, results[1].Status);
            Assert.Contains("MST:0309876543", Documents.VerifyXml(Documents.Xml(Encoding.UTF8.GetBytes(results[1].XmlContent)), "#data").Subject);
            // An unknown code gives Status -1 and returns the error text in XmlContent in place of
            // signed XML. It is also logged as "<Id> _ message.".
            Assert.Equal(-1, results[2].Status);
            Assert.Equal("Không tìm thấy chữ ký số", results[2].XmlContent);
            Assert.Contains("C _ Không tìm thấy chữ ký số.", File.ReadAllText(log));
        }

        [Fact]
        public void SignatureVELNONEX_GivesAPkcs7ThatVerifiesOrTheEnvelopeWithTheBoundary()
        {
            ICKSService client = Client();
            KetQuaVelnonex only = client.SignatureVELNONEX("HEADER|DETAILS|SUMMARY", true, "");
            Assert.Equal("00", only.Code);
            Assert.True(GarbeVik.clsSign.Verify_Sign("HEADER|DETAILS|SUMMARY", only.XmlContent));
            // Changing only the last character must make verification fail, which shows the
            // signature covers the exact text.
            Assert.False(GarbeVik.clsSign.Verify_Sign("HEADER|DETAILS|SUMMARX", only.XmlContent));

            // With false and a boundary, the content and the signature come back as a multipart
            // body. It opens with "--BOUNDARY42" lines and closes with "--BOUNDARY42--".
            KetQuaVelnonex envelope = client.SignatureVELNONEX("HEADER|DETAILS|SUMMARY", false, "BOUNDARY42");
            Assert.Equal("00", envelope.Code);
            Assert.StartsWith("--BOUNDARY42\r\nHEADER|DETAILS|SUMMARY\r\n--BOUNDARY42\r\nContent-Type: application/x-pkcs7-signature", envelope.XmlContent);
            Assert.EndsWith("\r\n--BOUNDARY42--\r\n\r\n", envelope.XmlContent);
        }

        [Fact]
        public void SignatureXML_SignsTheWholeDocument()
        {
            KetQua result = Client().SignatureXML(Encoding.UTF8.GetBytes("<ToKhai><ma>01</ma></ToKhai>"));

            Assert.Equal("00", result.Code);
            XmlDocument doc = Documents.Xml(result.Content);
            Assert.Equal("ToKhai", doc.DocumentElement.Name);
            // An empty reference URI means the signature covers the whole document, and the root
            // is still ToKhai, so the signature sits inside it.
            Documents.VerifyXml(doc, "");
        }

        [Fact]
        public void SignaturePdf_SignsInvisiblyOrWithABoxOnTheLastPage()
        {
            ICKSService client = Client();
            KetQua plain = client.SignaturePdf(Documents.Pdf(), false);
            Assert.Equal("00", plain.Code);
            // The first five values are page, left, bottom, right and top, so right minus left is
            // the box width: zero for an invisible signature.
            float[] position = Documents.VerifyPdf(plain.Content);
            Assert.Equal(0, position[3] - position[1]);

            KetQua boxed = client.SignaturePdf(Documents.Pdf(), true);
            Assert.Equal("00", boxed.Code);
            position = Documents.VerifyPdf(boxed.Content);
            // Documents.Pdf() makes a single page, so page 1 is also the last page.
            Assert.Equal(1, position[0]);
            Assert.True(position[3] - position[1] > 0);
        }

        [Fact]
        public void SignatureCloufdOffice_TBNT_AddsASignaturePartToThePackage()
        {
            KetQua result = Client().SignatureCloufdOffice_TBNT(Documents.Package("/word/document.xml", Docx));

            Assert.Equal("00", result.Code);
            AssertSignedPackage(result.Content, "/word/document.xml");
        }

        private static void AssertSignedPackage(byte[] data, string partName)
        {
            // The result is opened read-only. The signed part must still exist, and the XML at
            // /_xmlsignatures/sig1.xml must list that part and verify against Common.Cert.
            using (Package package = Package.Open(new MemoryStream(data), FileMode.Open, FileAccess.Read))
            {
                Assert.True(package.PartExists(new Uri(partName, UriKind.Relative)));
                XmlDocument manifest = new XmlDocument();
                // Whitespace is kept because dropping it would change the bytes that the signature
                // digests were computed over.
                manifest.PreserveWhitespace = true;
                manifest.Load(package.GetPart(new Uri("/_xmlsignatures/sig1.xml", UriKind.Relative)).GetStream());
                // partName is placed inside XPath quotes, so it must not contain an apostrophe.
                Assert.NotNull(manifest.SelectSingleNode("/PackageParts/Part[@Uri='" + partName + "']"));
                Assert.Equal(Common.Cert.Thumbprint, Documents.VerifyXml(manifest, "").Thumbprint);
            }
        }

        [Fact]
        public void SignatureOffice_SignsPackagesRefusesXlsWithoutLicenceAndPdf()
        {
            ICKSService client = Client();
            KetQua docx = client.SignatureOffice(Documents.Package("/word/document.xml", Docx), "docx");
            Assert.Equal("00", docx.Code);
            AssertSignedPackage(docx.Content, "/word/document.xml");
            KetQua xlsx = client.SignatureOffice(Documents.Package("/xl/workbook.xml", Xlsx), "xlsx");
            Assert.Equal("00", xlsx.Code);
            AssertSignedPackage(xlsx.Content, "/xl/workbook.xml");

            KetQua xls = client.SignatureOffice(new byte[] { 1, 2, 3 }, "xls");
            Assert.Equal("01", xls.Code);
            Assert.Contains("licence key is missing", Message(xls));
            // Besides the error code and message, no temp*.xls file may be left in the working
            // directory after the refused call.
            Assert.Empty(Directory.GetFiles(Environment.CurrentDirectory, "temp*.xls"));

            // PDF is refused through this operation with a generic failure message, even though
            // SignaturePdf accepts the same bytes.
            KetQua pdf = client.SignatureOffice(Documents.Pdf(), "pdf");
            Assert.Equal("01", pdf.Code);
            Assert.Equal("Ký không thành công", Message(pdf));
        }

        [Fact]
        public void SignatureEBH_SignsInTheTagOfEachSystemAndRefusesAWrongRoot()
        {
            ICKSService client = Client();
            // With "VN", the signature has to be added under a CKYDTU_DVI element inside the BHXH
            // root. local-name() is used because the Signature element is in the XML-DSig
            // namespace.
            KetQua vn = client.SignatureEBH(Encoding.UTF8.GetBytes("<BHXH><NoiDung>1</NoiDung></BHXH>"), "xml", false, true, "VN");
            Assert.Equal("00", vn.Code);
            XmlDocument doc = Documents.Xml(vn.Content);
            Documents.VerifyXml(doc, "");
            Assert.NotNull(doc.SelectSingleNode("/BHXH/CKYDTU_DVI/*[local-name()='Signature']"));

            // With "HN", the existing CKyDTu element receives the signature.
            KetQua other = client.SignatureEBH(Encoding.UTF8.GetBytes("<Envelope><CKyDTu/></Envelope>"), "xml", false, true, "HN");
            Assert.Equal("00", other.Code);
            Assert.NotNull(Documents.Xml(other.Content).SelectSingleNode("/Envelope/CKyDTu/*[local-name()='Signature']"));

            // A root other than BHXH under "VN" is refused with code "01".
            KetQua wrongRoot = client.SignatureEBH(Encoding.UTF8.GetBytes("<Envelope/>"), "xml", false, true, "VN");
            Assert.Equal("01", wrongRoot.Code);
            Assert.Equal("Ký không thành công", Message(wrongRoot));

            // With the first flag true and the second false, a PhieuGNHS document is signed inside
            // a CKyDTu element.
            KetQua giayBN = client.SignatureEBH(Encoding.UTF8.GetBytes("<PhieuGNHS><So>7</So></PhieuGNHS>"), "xml", true, false, "VN");
            Assert.Equal("00", giayBN.Code);
            Assert.NotNull(Documents.Xml(giayBN.Content).SelectSingleNode("/PhieuGNHS/CKyDTu/*[local-name()='Signature']"));

            KetQua pdf = client.SignatureEBH(Documents.Pdf(), "pdf", false, false, "VN");
            Assert.Equal("00", pdf.Code);
            Documents.VerifyPdf(pdf.Content);

            // VerifyPdf accepts exactly one signature, so signing an already signed PDF must still
            // leave a single signature.
            KetQua signedAgain = client.SignatureEBH(pdf.Content, "pdf", false, false, "VN");
            Assert.Equal("00", signedAgain.Code);
            Documents.VerifyPdf(signedAgain.Content);
        }

        [Fact]
        public void GetSubjectCommonCert_GivesTheChosenCertificate()
        {
            byte[] raw = Client().GetSubjectCommonCert();

            // The returned bytes are parsed as a certificate, and its thumbprint must match
            // Common.Cert.
            Assert.Equal(Common.Cert.Thumbprint, new X509Certificate2(raw).Thumbprint);
        }

        [Fact]
        public void SetCurrentClient_NamesTheClientInTheWindowsLogOnLaterCalls()
        {
            ICKSService client = Client();
            client.SignatureXML(Encoding.UTF8.GetBytes("<a/>"));
            // The log is shared by every test on the fixture, so the client name must not appear
            // before SetCurrentClient is called.
            Assert.DoesNotContain("[May-khach-1]", gateway.Log());

            client.SetCurrentClient(new ClientConnect { NameClient = "May-khach-1", IPClient = "127.0.0.1" });
            client.SignatureXML(Encoding.UTF8.GetBytes("<a/>"));

            // After SetCurrentClient, later calls on the same session write the given name into
            // the window's log.
            Assert.Contains(" Xử lý dữ liệu [May-khach-1] ", gateway.Log());
        }

        [Fact]
        public void GetPatientAndSetPatient_KeepEachClientsPatientsWithinRange()
        {
            ICKSService client = Client();
            // Each new session starts with default patients. Index 3 is out of range and yields a
            // patient whose LastName is null.
            Assert.Equal("Chandler", client.GetPatient(0).LastName);
            Assert.Null(client.GetPatient(3).LastName);

            client.SetPatient(2, new Patient { FirstName = "An", LastName = "Nguyen" });
            // Setting index 3 is ignored, so the later read still has a null LastName.
            client.SetPatient(3, new Patient { FirstName = "Ngoai", LastName = "Pham vi" });

            Assert.Equal("Nguyen", client.GetPatient(2).LastName);
            Assert.Null(client.GetPatient(3).LastName);
            // A fresh session still sees the default at index 2, which shows SetPatient changed
            // only this client's copy.
            Assert.Equal("Wilson", Client().GetPatient(2).LastName);
        }
    }
}
