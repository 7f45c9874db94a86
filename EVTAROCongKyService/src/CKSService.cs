/*
 * Signs documents for connected clients through a service contract: XML invoices, PDF, Office,
 * insurance and text payloads go to signing libraries with a certificate held in the static Common
 * class. Byte-array methods return a KetQua whose Code is "00" with the signed bytes, or "01" with
 * a UTF-16 error text. Invoice methods update each DataInvoice in place, setting Status 1 or -1
 * and replacing XmlContent. SetCurrentClient must be called before any activity is logged, since
 * ShowMessage writes nothing while no client is set. Legacy xls and doc files are signed through a
 * temporary file that the finally blocks remove.
 */
using EVTARO.CKSServiceInterface;
using SignLib2003;
using GarbeVik;
using System.ServiceModel;
using ESignLibrary;
using System.IO;
using System;
using System.Xml;
using System.Text;
using com.fts.ics.schemas.v1.xmldisg;
using SignLog;

namespace EVTARO.CongKyService
{
    /// <summary>
    /// IncludeExceptionDetailInFaults sends exception details to the caller inside faults, which is
    /// how errors rethrown by SignatureInvoice reach clients.
    /// </summary>
    [ServiceBehavior(IncludeExceptionDetailInFaults = true)]
    public class CKSService : ICKSService
    {
        /// <summary>
        /// Set by SetCurrentClient; its NameClient appears in each log line written by ShowMessage,
        /// and while it is null no line is written.
        /// </summary>
        private EVTARO.CKSServiceInterface.ClientConnect currentClient;
        /// <summary>
        /// Temporary file path for xls and doc signing. Because it is an instance field, it keeps
        /// the last assigned path, and the finally blocks delete whatever path it holds.
        /// </summary>
        private string path_File;
        private Patient[] pat;
        /// <summary>
        /// Returned UTF-16 encoded in KetQua.Content when a signer returns false without throwing.
        /// </summary>
        private string mssLoi = "Ký không thành công";
        /// <summary>
        /// Log file for SignatureInvoices, placed in the application's base directory rather than
        /// the working directory.
        /// </summary>
        private string fileLog = AppDomain.CurrentDomain.BaseDirectory + "CongKyService.txt";
        /// <summary>
        /// Receives the legacy-format signer created for each xls or doc request.
        /// </summary>
        private SignLib2003.SignDocument signOffice2003;

        public CKSService()
        {
            // The array has a fixed length of three, so the valid indexes for GetPatient and
            // SetPatient are 0 to 2.
            pat = new Patient[3];
            //create three patients
            pat[0] = new Patient();
            pat[0].FirstName = "Bob";
            pat[0].LastName = "Chandler";

            pat[1] = new Patient();
            pat[1].FirstName = "Joe";
            pat[1].LastName = "Klink";

            pat[2] = new Patient();
            pat[2].FirstName = "Sally";
            pat[2].LastName = "Wilson";
        }

        public void SetCurrentClient(EVTARO.CKSServiceInterface.ClientConnect client)
        {
            this.currentClient = client;
        }


        /// <summary>
        /// Hàm lấy dữ liệu trong mảng Patient
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public Patient GetPatient(int index)
        {
            // GetUpperBound(0) is 2 here. Index 2 returns the third entry, while 3 or -1 fall
            // through to a new empty Patient instead of throwing.
            if (index <= pat.GetUpperBound(0) && index > -1)
            {
                return pat[index];
            }
            else
            {
                return new Patient();
            }
        }

        public void SetPatient(int index, Patient patient)
        {
            // Out-of-range indexes are ignored without any error, and the array never grows.
            if (index <= pat.GetUpperBound(0) && index > -1)
            {
                pat[index] = patient;
            }
        }

        /// <summary>
        /// Hàm ký tài liệu XML
        /// </summary>
        /// <param name="datas"></param>
        /// <returns></returns>
        public DataInvoice[] SignatureInvoices_old(DataInvoice[] datas)
        {
            // Signs every invoice with the single shared certificate. When Common.Cert is null,
            // each entry is returned with Status and XmlContent unchanged.
            String clearMessage;
            foreach (DataInvoice data in datas)
            {
                ShowMessage(data.XmlContent);
                if (Common.Cert != null)
                {
                    try
                    {
                        clearMessage = data.XmlContent;
                        XmlDocument xmlDoc = new XmlDocument();
                        xmlDoc.LoadXml(clearMessage);
                        // On success, the signed XML string replaces XmlContent.
                        clearMessage = SignHelper.Sign(xmlDoc, Common.Cert, Common.URI);
                        data.XmlContent = clearMessage;
                        data.Status = 1;
                    }
                    catch (Exception ex)
                    {
                        // Failure is recorded per item: the exception message replaces the XML and
                        // Status becomes -1, so one bad invoice does not stop the rest.
                        data.XmlContent = ex.Message;
                        data.Status = -1;
                    }
                }
            }
            return datas;
        }


        /// <summary>
        /// Ký hóa đơn điện tử
        /// </summary>
        /// <param name="data">Text hóa đơn</param>
        /// <returns></returns>
        public DataInvoice SignatureInvoice(DataInvoice data)
        {
            ShowMessage(data.XmlContent);
            try
            {
                string clearMessage;
                clearMessage = data.XmlContent;
                XmlDocument xmlDoc = new XmlDocument();
                xmlDoc.LoadXml(clearMessage);
                // Writes a copy of the unsigned XML to Data.xml, resolved against the current
                // working directory, before signing.
                xmlDoc.Save("Data.xml");

                // Without a certificate, the invoice comes back unchanged with its Status as
                // received.
                if (Common.Cert != null)
                {
                    clearMessage = SignHelper.Sign(xmlDoc, Common.Cert, Common.URI);
                    data.XmlContent = clearMessage;
                    data.Status = 1;
                }
                return data;
            }
            catch (System.Exception)
            {

                // Errors are rethrown rather than recorded in Status, so the caller receives a
                // fault.
                throw;
            }


        }


        /// <summary>
        /// Finds a certificate in Common.listCer by substring match on the key text followed by a
        /// comma. For mst "0101", a key starting "0101," matches, and so does any key containing
        /// "0101," elsewhere. The first match in Hashtable enumeration order wins, and that order
        /// is unspecified. Returns null when nothing matches.
        /// </summary>
        public System.Security.Cryptography.X509Certificates.X509Certificate2 GetCertFromHashTable(string mst)
        {
            foreach (System.Collections.DictionaryEntry entry in Common.listCer  )
            {
                if (entry.Key.ToString().IndexOf(mst + ",") >-1)
                {
                    return (System.Security.Cryptography.X509Certificates.X509Certificate2)entry.Value;
                }
            }
            return null ;
        }
        /// <summary>
        /// Signs each invoice with the certificate chosen by its seller tax code, so one batch can
        /// hold invoices from several sellers.
        /// </summary>
        public DataInvoice[] SignatureInvoices(DataInvoice[] datas)
        {
            System.Security.Cryptography.X509Certificates.X509Certificate2 Cert2=null;
            string mstNhn = string.Empty;
            foreach (DataInvoice data in datas)
            {
                ShowMessage(data.XmlContent);
                try
                {

                    string clearMessage;
                    clearMessage = data.XmlContent;
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.LoadXml(clearMessage);

                    // Walks inv:invoice, then inv:invoiceData, then inv:sellerTaxCode by qualified
                    // name. If any element is absent, the indexer returns null and the resulting
                    // NullReferenceException lands in the catch, marking that invoice -1.
                    mstNhn = xmlDoc["inv:invoice"]["inv:invoiceData"]["inv:sellerTaxCode"].InnerXml;
                    Cert2 = GetCertFromHashTable(mstNhn);

                    
                    if (Cert2 != null)
                    {
                        clearMessage = SignHelper.Sign(xmlDoc, Cert2, Common.URI);
                        /*  Lấy cert kiểm tra với Msnb phát sinh
                         */ 
                        data.XmlContent = clearMessage;
                        data.Status = 1;
                    }
                    else
                    {
                        // A missing certificate is logged with the invoice Id, and the invoice is
                        // reported with Status -1 and a fixed message in XmlContent.
                        ErrorLog.WriteToErrorLog(fileLog, data.Id + " _ Không tìm thấy chữ ký số." , "", "SignatureInvoices");
                        data.XmlContent = "Không tìm thấy chữ ký số";
                        data.Status = -1;
                    }
                }
                catch (Exception ex)
                {
                    // Logs the message and stack trace, then continues with the next invoice.
                    ErrorLog.WriteToErrorLog(fileLog, data.Id + " _ " + ex.Message, ex.StackTrace, "SignatureInvoices");
                    data.XmlContent = ex.Message;
                    data.Status = -1;
                }

            }

            // The same array is returned, with each element updated in place.
            return datas;
        }

        /// <summary>
        /// Signs an Office document with the shared certificate. data is both the input and the ref
        /// output, so on success it holds the signed bytes, which are returned in Content with Code
        /// "00".
        /// </summary>
        public KetQua SignatureCloufdOffice_TBNT(byte[] data)
        {            
            ShowMessage(data);
            KetQua kq = new KetQua();
            try
            {
                bool isSigned = ESign.SignOfficeDocument(data, Common.Cert, ref data);

                if (isSigned)
                {
                    kq.Content = data;
                    kq.Code = "00";
                    return kq;
                }
                else
                {
                    kq.Code = "01";
                    // A false result without an exception gives Code "01" with the fixed failure
                    // text.
                    kq.Content = Encoding.Unicode.GetBytes(mssLoi);
                    return kq;
                }
            }
            catch (Exception ex)
            {
                kq.Code = "01";
                kq.Content = Encoding.Unicode.GetBytes(ex.Message);
                return kq;
            }
        }

        /// <summary>
        /// Signs a PDF. withConfig defaults to true and selects ETAXSign_Config; false uses plain
        /// ETAXSign. Both follow the same 00/01 KetQua convention.
        /// </summary>
        public KetQua SignaturePdf(byte[] data, bool withConfig = true)
        {            
            ShowMessage(data);
            KetQua kq = new KetQua();
            try
            {
                bool isSigned;
                if (!withConfig)
                {
                    isSigned = ESign.ETAXSign(Common.Cert, data, ref data);
                }
                else
                {
                    isSigned = ESign.ETAXSign_Config(Common.Cert, data, ref data);
                }
                if (isSigned)
                {
                    kq.Content = data;
                    kq.Code = "00";
                    return kq;
                
                }
                else
                {
                    kq.Code = "01";
                    kq.Content = Encoding.Unicode.GetBytes(mssLoi);
                    return kq;
                }
            }
            catch (Exception ex)
            {
                kq.Code = "01";
                kq.Content = Encoding.Unicode.GetBytes(ex.Message);
                return kq;
            }
        }

        /// <summary>
        /// Signs raw XML bytes with the shared certificate and returns the same KetQua convention
        /// as the other byte-array methods.
        /// </summary>
        public KetQua SignatureXML(byte[] data)
        {

            ShowMessage(data);
            KetQua kq = new KetQua();
            try
            {
                bool isSigned = ESign.SignXmlDocument(data, Common.Cert, ref data);

                if (isSigned)
                {
                    kq.Content = data;
                    kq.Code = "00";
                    return kq;

                }
                else
                {
                    kq.Code = "01";
                    kq.Content = Encoding.Unicode.GetBytes(mssLoi);
                    return kq;
                }
            }
            catch (Exception ex)
            {
                kq.Code = "01";
                kq.Content = Encoding.Unicode.GetBytes(ex.Message);
                return kq;
            }
        }

        /// <summary>
        /// Signs text with the GarbeVik library. onlySign true uses the static Sign; false creates
        /// an instance and calls SignCongKyPhanTan with the given boundary.
        /// </summary>
        public KetQuaVelnonex SignatureVELNONEX(string data, bool onlySign = true, string boundary = "")
        {
            
            ShowMessage(data);
            // Both branches assign this before it is read.
            bool isSigned = true;
            KetQuaVelnonex kq = new KetQuaVelnonex();
            try
            {
                if (onlySign)
                {
                    isSigned = GarbeVik.clsSign.Sign(data, Common.Cert, ref data);
                }
                else
                {
                    GarbeVik.clsSign sign = new GarbeVik.clsSign();
                     isSigned = sign.SignCongKyPhanTan(data, Common.Cert, ref data,boundary);
                }                

                if (isSigned)
                {
                    kq.Code = "00";
                    kq.XmlContent = data;
                }
                else
                {
                    kq.Code = "01";
                    // A false result returns whatever data holds after the call, not the fixed
                    // failure text used by the KetQua methods.
                    kq.XmlContent = data;
                }
                return kq;
            }
            catch (Exception ex)
            {
                kq.Code = "01";
                // The exception message replaces the content, with Code "01".
                kq.XmlContent = ex.Message;
                return kq;
            }
        }

        /// <summary>
        /// Hàm ký mảng bytes theo loại file office
        /// </summary>
        /// <param name="data">Mảng bytes</param>
        /// <param name="type_file">Loại file</param>
        /// <returns></returns>
        public KetQua SignatureOffice(byte[] data, string type_file)
        {
            // isSigned starts false, so "pdf" and any unrecognised type_file end with Code "01"
            // and the failure text.
            ShowMessage(data);
            bool isSigned = false;
            KetQua kq = new KetQua();
            try
            {
                switch (type_file)
                {
                    // This method accepts pdf but leaves it unsigned; SignaturePdf and
                    // SignatureEBH sign PDFs.
                    case "pdf":
                        break;

                    case "xlsx":
                        // Open XML formats are signed in memory through ref data.
                        isSigned = ESign.SignOfficeDocument(data, Common.Cert, ref data);

                        break;

                    case "xls":
                        // Legacy binary formats are signed as files. The bytes are written to a
                        // file in the current directory named "temp" plus a 32-hex-digit Guid ("N"
                        // format) plus the extension, so concurrent calls use distinct files.
                        path_File = System.Environment.CurrentDirectory + "\\temp" + Guid.NewGuid().ToString("N") + ".xls";
                        File.WriteAllBytes(path_File, data);

                        // The license key is initialised before each SignDocument is created.
                        SignDocument.InitLicenseKey();


                        signOffice2003 = new SignLib2003.SignDocument(Common.Cert);
                        // Sign works on the file itself, so on success its bytes are read back as
                        // the result.
                        isSigned = signOffice2003.Sign(path_File, true);
                        if (isSigned)
                        {

                            data = File.ReadAllBytes(path_File);
                        }

                        break;

                    case "doc":
                        path_File = System.Environment.CurrentDirectory + "\\temp" + Guid.NewGuid().ToString("N") + ".doc";
                        File.WriteAllBytes(path_File, data);

                        SignDocument.InitLicenseKey();

                        signOffice2003 = new SignLib2003.SignDocument(Common.Cert);
                        isSigned = signOffice2003.Sign(path_File, true);
                        if (isSigned)
                        {

                            data = File.ReadAllBytes(path_File);
                        }
                        break;
                    case "docx":
                        // Handled like xlsx, through the in-memory Office signer.
                        isSigned = ESign.SignOfficeDocument(data, Common.Cert, ref data);

                        break;
                    default:
                        break;
                }
                if (isSigned)
                {
                    kq.Code = "00";
                    kq.Content = data;
                }
                else
                {
                    kq.Code = "01";
                    kq.Content = Encoding.Unicode.GetBytes(mssLoi);
                }
                return kq;
            }
            catch (Exception ex)
            {
                kq.Code = "01";
                kq.Content = Encoding.Unicode.GetBytes(ex.Message);
                return kq;
            }
            finally
            {
                // Each xls or doc call signs its own temporary copy, removed when the call ends.
                if (path_File != null) File.Delete(path_File);
            }
        }

        /// <summary>
        /// Appends a line with the time in day/month/year format and the current client's name to
        /// Common.objText.
        /// </summary>
        private void ShowMessage(object data)
        {
            if (this.currentClient == null) return;

            // Calls come on the host's own threads (Mono's WCF does not dispatch them through the
            // window's synchronization context), so the line is handed to the window's thread.
            string line = Environment.NewLine + String.Format("{0:d/M/yyyy HH:mm:ss}", DateTime.Now) +
                " Xử lý dữ liệu [" + this.currentClient.NameClient + "] ";
            // BeginInvoke queues the append and returns without waiting, so signing does not block
            // on the window.
            Common.objText.BeginInvoke(new Action(() => Common.objText.Text += line));
        }

        /// <summary>
        /// Returns the raw DER bytes of the shared certificate, or null when none is loaded.
        /// </summary>
        public byte[] GetSubjectCommonCert()
        {
            if (Common.Cert != null)
                return Common.Cert.GetRawCertData();
            else
                return null;
        }
        /// <summary>
        /// Signs insurance documents. When isDK is true it overrides type_file and signs XML,
        /// passing a pair of element names. HeThongBHXH "VN" selects SignXmlDocument_BH; any other
        /// value selects the _HN variant.
        /// </summary>
        public KetQua SignatureEBH(byte[] data, string type_file,bool isGiayBN = false,bool isDK = false, string HeThongBHXH ="VN")
        {
            bool isSigned = false;
            KetQua kq = new KetQua();
            ShowMessage(data);
            try
            {
                if (isDK)
                {
                    if (HeThongBHXH == "VN")
                        isSigned = ESign.SignXmlDocument_BH(data, Common.Cert, "CKYDTU_DVI", "BHXH", ref data);
                    else 
                        isSigned = ESign.SignXmlDocument_BH_HN(data, Common.Cert, "CKyDTu", "Envelope", ref data);
                    if (isSigned)
                    {
                        kq.Code = "00";
                        kq.Content = data;
                    }
                    else
                    {
                        kq.Code = "01";
                        kq.Content = Encoding.Unicode.GetBytes(mssLoi);
                    }
                    return kq;
                }
                switch (type_file)
                {
                    case "pdf":
                        object pdfData = data;
                        // Existing signatures are removed first. The helper takes a ref object, so
                        // the bytes are boxed and then cast back to byte[] before signing.
                        EVTAROUtilC.PDFUtil.RemoveAllSignaturesFromPdf(ref pdfData);
                        data = (byte[])pdfData;
                        isSigned = ESign.ETAXSign(Common.Cert,data, ref data);
                        break;

                    case "xlsx":
                        isSigned = ESign.SignOfficeDocument(data, Common.Cert, ref data);
                        break;

                    case "xls":
                        // Same temporary-file route as SignatureOffice, with the finally block
                        // removing the file.
                        path_File = System.Environment.CurrentDirectory + "\\temp" + Guid.NewGuid().ToString("N") + ".xls";
                        File.WriteAllBytes(path_File, data);                       
                            SignDocument.InitLicenseKey();                         

                        signOffice2003 = new SignLib2003.SignDocument(Common.Cert);
                        isSigned = signOffice2003.Sign(path_File, true);
                        if (isSigned)
                        {

                            data = File.ReadAllBytes(path_File);
                        }

                        break;

                    case "doc":
                        path_File = System.Environment.CurrentDirectory + "\\temp" + Guid.NewGuid().ToString("N") + ".doc";
                        File.WriteAllBytes(path_File, data);                  
                        SignDocument.InitLicenseKey(); 
                        signOffice2003 = new SignLib2003.SignDocument(Common.Cert);
                        isSigned = signOffice2003.Sign(path_File, true);
                        if (isSigned)
                        {

                            data = File.ReadAllBytes(path_File);
                        }
                        break;
                    case "docx":
                        isSigned = ESign.SignOfficeDocument(data, Common.Cert, ref data);

                        break;
                    case "xml":
                        // isGiayBN selects the PhieuGNHS names. Otherwise only HeThongBHXH "VN"
                        // signs, so any other system leaves isSigned false and returns "01".
                        if (isGiayBN)
                            isSigned = ESign.SignXmlDocument_BH(data, Common.Cert, "CKyDTu","PhieuGNHS", ref data);
                        else
                        {
                            if (HeThongBHXH == "VN")
                                isSigned = ESign.SignXmlDocument_BH(data, Common.Cert, "CKyDTu", "BaoHiemDienTu", ref data);
                        }
                        break;
                    default:
                        break;
                }
                if (isSigned)
                {
                    kq.Code = "00";
                    kq.Content = data;
                }
                else
                {
                    kq.Code = "01";
                    kq.Content = Encoding.Unicode.GetBytes(mssLoi);
                }
                return kq;
            }
            catch (Exception ex)
            {
                kq.Code = "01";
                kq.Content = Encoding.Unicode.GetBytes(ex.Message);
                return kq;
            }
            finally
            {
                // Each xls or doc call signs its own temporary copy, removed when the call ends.
                if (path_File != null) File.Delete(path_File);
            }
        }
    }
}
