/*
 * Load puts each CurrentUser\My certificate that has a private key into Common.listCer under its
 * subject and lists the subjects in the drop-down. It then opens the service host on the loopback
 * address, at the port in the Port app setting. Picking a subject sets Common.Cert from that map.
 * Common.objText gets the log box before the host opens, so both are in place for the first client
 * call.
 */
using System;
using System.Configuration;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;
using System.Windows.Forms;

namespace EVTARO.CongKyService
{
    /// <summary>
    /// The gateway's window: the certificates with private keys in CurrentUser\My, the log of the
    /// clients' calls, and the ServiceHost of CKSService, open while the window is.
    /// </summary>
    public class frmMain : Form
    {
        private ComboBox cboCert = new ComboBox();
        private RichTextBox txtLog = new RichTextBox();
        private ServiceHost host;

        public frmMain()
        {
            Text = "EVTARO - Cổng ký số";
            Width = 640;
            Height = 400;
            cboCert.Dock = DockStyle.Top;
            cboCert.DropDownStyle = ComboBoxStyle.DropDownList;
            txtLog.Dock = DockStyle.Fill;
            txtLog.ReadOnly = true;
            // Docking lays out the last-added control first, so the combo takes the top and the
            // log, added first, fills what is left.
            Controls.Add(txtLog);
            Controls.Add(cboCert);
            Load += frmMain_Load;
            FormClosed += frmMain_FormClosed;
            cboCert.SelectedIndexChanged += cboCert_SelectedIndexChanged;
        }

        private void frmMain_Load(object sender, EventArgs e)
        {
            Common.objText = txtLog;
            X509Store store = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            store.Open(OpenFlags.ReadOnly);
            foreach (X509Certificate2 cert in store.Certificates)
            {
                if (!cert.HasPrivateKey) continue;
                Common.listCer[cert.Subject] = cert;
                cboCert.Items.Add(cert.Subject);
            }
            store.Close();
            // Setting the index raises SelectedIndexChanged, so Common.Cert starts as the first
            // certificate; when there is none, it is never set here.
            if (cboCert.Items.Count > 0) cboCert.SelectedIndex = 0;

            host = new ServiceHost(typeof(CKSService), new Uri("net.tcp://127.0.0.1:" + ConfigurationManager.AppSettings["Port"] + "/"));
            host.Open();
        }

        private void cboCert_SelectedIndexChanged(object sender, EventArgs e)
        {
            Common.Cert = (X509Certificate2)Common.listCer[cboCert.SelectedItem];
        }

        private void frmMain_FormClosed(object sender, FormClosedEventArgs e)
        {
            // host is null if Load failed before creating it.
            if (host != null) host.Close();
        }
    }
}
