/*
 * Starts the gateway's main window on its own STA thread and waits for it to load. It then builds
 * a net.tcp ChannelFactory from the binding name and the Port setting in App.config.
 * GatewayCollection makes xUnit create one instance for all tests in the "Gateway" collection.
 * Documents builds the inputs to sign and verifies the outputs: it checks each signature against
 * the certificate it carries and compares the signer with Common.Cert.
 */
using System;
using System.Configuration;
using System.IO;
using System.IO.Packaging;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.ServiceModel;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using EVTARO.CKSServiceInterface;
using EVTARO.CongKyService;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Xunit;

namespace Gateway.Tests
{
    /// <summary>
    /// The gateway as the program joins it: its window, on a thread of its own, loads the
    /// certificates and opens the ServiceHost from App.config; tests call it over a client channel.
    /// </summary>
    public class GatewayFixture : IDisposable
    {
        /// <summary>
        /// Assigned on the UI thread. Other threads read it only after the loaded event is set.
        /// </summary>
        public frmMain Window;
        private readonly Thread ui;
        private readonly ChannelFactory<ICKSService> factory;

        public GatewayFixture()
        {
            // Set from the window's Load handler, so channels are built only after the window has
            // loaded.
            ManualResetEvent loaded = new ManualResetEvent(false);
            ui = new Thread(() =>
            {
                Window = new frmMain();
                Window.Load += (s, e) => loaded.Set();
                Application.Run(Window);
            });
            // Windows Forms needs a single-threaded apartment on the thread that runs the message
            // loop.
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            // If the window has not loaded within 60 seconds, the fixture fails, and so does every
            // test in the collection.
            Assert.True(loaded.WaitOne(TimeSpan.FromSeconds(60)), "the gateway's window did not load");
            // "CKSBinding" must name a netTcpBinding in the test's config. The port comes from the
            // same AppSettings key so the client reaches the host's address.
            factory = new ChannelFactory<ICKSService>(new NetTcpBinding("CKSBinding"),
                "net.tcp://127.0.0.1:" + ConfigurationManager.AppSettings["Port"] + "/CKSService");
        }

        public ICKSService Client()
        {
            // Each call opens a new session. The caller is responsible for closing it.
            return factory.CreateChannel();
        }

        public string Log()
        {
            // Invoke runs the read on the UI thread, because the control that holds the log may
            // only be touched from the thread that created it.
            return (string)Window.Invoke(new Func<string>(() => Common.objText.Text));
        }

        public void Dispose()
        {
            // The factory is closed first, then the window is closed on its own thread, which ends
            // Application.Run. Join waits at most 30 seconds.
            factory.Close();
            Window.Invoke(new Action(Window.Close));
            ui.Join(TimeSpan.FromSeconds(30));
        }
    }

    [CollectionDefinition("Gateway")]
    public class GatewayCollection : ICollectionFixture<GatewayFixture> { }

    /// <summary>
    /// Documents to sign and checks of what comes back.
    /// </summary>
    public static class Documents
    {
        public static byte[] Pdf()
        {
            // Builds a one-page PDF with one paragraph. MemoryStream.ToArray works even after the
            // stream has been closed.
            MemoryStream output = new MemoryStream();
            Document document = new Document();
            PdfWriter.GetInstance(document, output);
            document.Open();
            document.Add(new Paragraph("Tờ khai"));
            document.Close();
            return output.ToArray();
        }

        public static byte[] Package(string partName, string contentType)
        {
            MemoryStream stream = new MemoryStream();
            using (Package package = System.IO.Packaging.Package.Open(stream, FileMode.Create))
            {
                PackagePart part = package.CreatePart(new Uri(partName, UriKind.Relative), contentType);
                using (StreamWriter writer = new StreamWriter(part.GetStream()))
                {
                    writer.Write("<root>du lieu</root>");
                }
                package.CreateRelationship(part.Uri, TargetMode.Internal, "http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument");
            }
            // Read after the using block, because disposing the package is what writes its
            // contents to the stream.
            return stream.ToArray();
        }

        /// <summary>
        /// Checks every XML signature in the document against the certificate in its KeyInfo and
        /// returns that certificate.
        /// </summary>
        public static X509Certificate2 VerifyXml(XmlDocument doc, string referenceUri)
        {
            // Matching on the XML-DSig namespace finds the Signature element whatever prefix it
            // has.
            XmlNodeList signatures = doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl);
            Assert.Equal(1, signatures.Count);
            SignedXml signedXml = new SignedXml(doc);
            signedXml.LoadXml((XmlElement)signatures[0]);
            // An empty referenceUri expects the whole document to be signed, and "#data" expects
            // the element with Id="data".
            Assert.Equal(referenceUri, ((Reference)signedXml.SignedInfo.References[0]).Uri);
            X509Certificate2 cert = null;
            foreach (KeyInfoClause clause in signedXml.KeyInfo)
            {
                // The certificate used is the first one in the last X509Data clause.
                if (clause is KeyInfoX509Data data) cert = (X509Certificate2)data.Certificates[0];
            }
            // With the second argument true, only the signature value is checked and not the
            // certificate chain.
            Assert.True(signedXml.CheckSignature(cert, true));
            return cert;
        }

        public static XmlDocument Xml(byte[] data)
        {
            XmlDocument doc = new XmlDocument();
            // Whitespace is kept so that the digests are checked against the document exactly as
            // it arrived.
            doc.PreserveWhitespace = true;
            doc.Load(new MemoryStream(data));
            return doc;
        }

        /// <summary>
        /// Checks the PDF's one signature and returns the position of its box.
        /// </summary>
        public static float[] VerifyPdf(byte[] pdf)
        {
            PdfReader reader = new PdfReader(pdf);
            AcroFields fields = reader.AcroFields;
            Assert.Single(fields.GetSignatureNames());
            string name = fields.GetSignatureNames()[0];
            Assert.True(fields.VerifySignature(name).Verify());
            // Leading zeros are trimmed from both sides and the signer's serial is printed in
            // upper-case hex. For example, "0A1B" and 0xa1b both become "A1B".
            Assert.Equal(Common.Cert.SerialNumber.TrimStart('0'), fields.VerifySignature(name).SigningCertificate.SerialNumber.ToString(16).ToUpper().TrimStart('0'));
            // Returns page, left, bottom, right and top for each widget of the signature field.
            return fields.GetFieldPositions(name);
        }
    }
}
