/*
 * Renders a tax declaration and its appendices to PDF. FilePDF finds the declaration's File entry
 * by id in the database XML and reads the HTML templates, decrypting those that carry the
 * encryption tag. It splices in header and footer markers, fills $name$ markers and form fields
 * from the data XML through AddFielDocPDF and AddFieldToContentHTML, and lets HtmlWorker lay out
 * the result. After the document closes, CreateBarcode splits the Envelope/BarCode text into
 * chunks per page and AddImage stamps them as PDF417 images. StartupPath, sPathDatabase and
 * sKey_MADN must be set before FilePDF runs.
 */
using System;
using System.IO;
using System.Xml;
using System.Collections;
using ETASIgn;
using iTextSharp.text;
using iTextSharp.text.pdf;
using System.Text;
using System.Security.Cryptography;
using DocumentFormat.OpenXml.Packaging;
using EVTAROUtilC;
using PdfMerge;
using System.Windows.Forms;
using EVTAROUtilC.XsdToXml;
using System.Collections.Generic;
namespace CreatePDF
{
    /// <summary>
    /// One instance holds the template paths and markers used by a FilePDF run. The path fields are
    /// rewritten during each run, so an instance should serve one run at a time.
    /// </summary>
    public class clsCreatePDF
    {
        /// <summary>
        /// Relative file name passed to SignLog.ErrorLog.WriteToErrorLog by every catch block in
        /// this class that logs.
        /// </summary>
        public string fileLog = "ErrorLog.txt";
        ArrayList strArrHeader_TK = new ArrayList();
        /// <summary>
        /// Markers that FilePDF swaps for template HTML through joinContentFileHTML. A marker whose
        /// variant does not apply is replaced by "" so it does not print literally.
        /// </summary>
        string strHeaderReplace = "$HEADER$";
        string strHeaderNTNNReplace = "$HEADER_NTNN$";
        string strHeaderDaiLyReplace = "$HEADER_DAILY$";
        string strHeaderDaiLy800Replace = "$HEADER_DAILY_800$";
        string strHeaderDaiLyTNDNReplace = "$HEADER_DAILY_TNDN$";
        string strHeader800Replace = "$HEADER_800$";
        string strFooterReplace = "$FOOTER$";

        /// <summary>
        /// Set at the start of each FilePDF run. strHeaderPath, strHeader800Path and strFooterPath
        /// are then overwritten with the appendix templates inside the appendix loop, so after a
        /// run with appendices they hold the PhuLuc_ paths.
        /// </summary>
        string strXmlPath = "";
        string strHeaderPath = "";
        string strHeaderNTNNPath = "";
        string strHeader800Path = "";
        string strHeaderDaiLyPath = "";
        string strHeaderDaiLy800Path = "";
        string strHeaderDaiLyTNDNPath = "";
        string strFooterPath = "";
        private string strPathFileHTM;

        /// <summary>
        /// Separator for packing many field names, and their values, into one string each.
        /// AddFieldToContentHTML splits on it, and the name list and value list must line up index
        /// by index.
        /// </summary>
        char strSpecialCharacter = '|';
        /// <summary>
        /// Database XML that getNodeFileHTML reads and SetpdfPathInFileDatabaseXML rewrites. Its
        /// folder must also hold Header_01.xml, which isDaiLy reads.
        /// </summary>
        public string sPathDatabase = "";
        /// <summary>
        /// Prefixed to every relative path taken from the database. The path handed back in
        /// sPathSave has this prefix removed again.
        /// </summary>
        public string StartupPath = "";
        /// <summary>
        /// Used as the per-taxpayer folder name by PathFolderPDF.
        /// </summary>
        public string sKey_MADN = "";
        /// <summary>
        /// True sends output under DataDemo instead of Data (see PathFolderPDF).
        /// </summary>
        public bool KhaiThu;

        /// <summary>
        /// Writes each field name and value into the PDF as a form field while the HTML is filled.
        /// </summary>
        private EVTAROUtilC.PDFUtil clsPDFUtil = new EVTAROUtilC.PDFUtil();
        /// <summary>
        /// Cache filled by DanhSachToKhai and shared by all instances. It is never cleared, so once
        /// a declaration code is loaded, later edits to HoSoThue.xml for that code are not seen in
        /// the same process.
        /// </summary>
        private static List<HSoThueDTu> _DanhSachToKhai;

        #region PrivateMethod
        /// <summary>
        /// Builds one PhuLuc per PLucs/PLuc element under the given node. Each PLuc must have every
        /// child read here, or SelectSingleNode returns null and InnerText throws. etaxFieldName
        /// and etaxFieldType are parallel comma lists that become MapEtax_XMLFieldType.
        /// </summary>
        private static List<PhuLuc> DanhSachPhuLuc(XmlNode toKhai)
        {
            List<PhuLuc> result = new List<PhuLuc>();
            XmlNodeList nodes = toKhai.SelectNodes("PLucs/PLuc");
            foreach (XmlNode item in nodes)
            {
                PhuLuc pl = new PhuLuc()
                {
                    maPLuc = item.SelectSingleNode("maPLuc").InnerText,
                    tenPLuc = item.SelectSingleNode("tenPLuc").InnerText,
                    schemaName = item.SelectSingleNode("schema").InnerText,
                    moTaBMau = item.SelectSingleNode("moTaBMau").InnerText,
                    schemaRepeat = item.SelectSingleNode("repeatNode").InnerText.Split(',')
                };
                //Khởi tạo liên kết FieldName với file xml
                string sFj = item.SelectSingleNode("etaxFieldName").InnerText;
                string setaxFieldType = item.SelectSingleNode("etaxFieldType").InnerText;

                // An empty etaxFieldName leaves the map empty, and later lookups then fall through
                // unchanged.
                if (sFj.Length > 0)
                {
                    string[] arr = sFj.Split(',');
                    string[] arrType = setaxFieldType.Split(',');
                    // The count check only runs when etaxFieldType is non-empty. Example: names
                    // "a,b" with types "n" gives 1 != 2 and throws, naming the appendix code.
                    if (arrType.Length != arr.Length & setaxFieldType.Length > 0)
                    {
                        throw new Exception("Định nghĩa FieldName etax và xml phụ lục " + pl.maPLuc + " không khớp nhau");
                    }
                    for (int i = 0; i < arr.Length; i++)
                    {
                        // For a repeated name the first type listed is kept and later ones are
                        // ignored.
                        if (!pl.MapEtax_XMLFieldType.ContainsKey(arr[i]))
                        {
                            pl.MapEtax_XMLFieldType.Add(arr[i], arrType[i]);
                        }
                    }
                }
                result.Add(pl);
            }
            return result;
        }
        /// <summary>
        /// Runs FilePDF, then loads the produced file into outContent. The database lookup below
        /// throws a NullReferenceException when sId is not found.
        /// </summary>
        public string CreateFilePDF(string sId, ref string sPathSave, ref Byte[] outContent)
        {
            string sMsg = "";
            XmlNode nodeFileNeedCreate = this.getNodeFileHTML(sId, sPathDatabase);

            FileInfo fi = new FileInfo(sPathDatabase);
            string path = fi.Directory.FullName + "\\" + "Header_01.xml";

            string sXmlPath = "";

            sXmlPath = StartupPath + nodeFileNeedCreate.SelectSingleNode("xmlPath").InnerText.Replace(nodeFileNeedCreate.SelectSingleNode("xmlName").InnerText.Trim()
                , "");
            string sXmlPath_TK = StartupPath + nodeFileNeedCreate.SelectSingleNode("xmlPath").InnerText;

            string[] arrFieldName = new string[0];
            if (nodeFileNeedCreate.SelectSingleNode("listItem").InnerText != "")
            {
                arrFieldName = nodeFileNeedCreate.SelectSingleNode("listItem").InnerText.Split(';');
                for (int i = 0; i < arrFieldName.Length; i++)
                {
                    arrFieldName[i] = sXmlPath + arrFieldName[i];
                }
            }

            //Tao PDF
            sMsg = FilePDF(sId, ref sPathSave);

            // After a failure FilePDF sets sPathSave to "", so this path is just the startup
            // folder and outContent is left as it was. After an early return (locked file, missing
            // template) sPathSave still holds the filePath read from the database, and an existing
            // file there is read.
            if (File.Exists(StartupPath + "\\" + sPathSave) == true)
            {
                outContent = File.ReadAllBytes(StartupPath + @"\" + sPathSave);
            }

            return sMsg;
        }
        public string CreateFilePDF(string sId, ref string sPathSave)
        {
            return FilePDF(sId, ref sPathSave);
        }
        /// <summary>
        /// Produces the PDF for database entry sId and returns "" on success or a message
        /// otherwise. The steps are: main template plus headers, then each appendix template, then
        /// close, then barcode stamping, then attachments for G10;106 and G10;180. The last step
        /// stores the relative path in the database. sPathSave receives the path relative to
        /// StartupPath, or "" when an exception is caught.
        /// </summary>
        public string FilePDF(string sId, ref string sPathSave)
        {
            string sMsg;
            XmlNode nodeFileNeedCreate;

            Document document = new Document();
            // iTextSharp.LGPLv2.Core leaves the output stream open when the document closes, so
            // the stream is closed here before the file is read again.
            FileStream pdfStream = null;
            try
            {
                nodeFileNeedCreate = this.getNodeFileHTML(sId, sPathDatabase);
                FileInfo fiDB = new FileInfo(sPathDatabase);
                string pathHeader = fiDB.Directory.FullName + "\\" + "Header_01.xml";
                sPathSave = nodeFileNeedCreate.SelectSingleNode("filePath ").InnerText;
                string type = nodeFileNeedCreate.SelectSingleNode("sendType").InnerText + ";" + nodeFileNeedCreate.SelectSingleNode("type").InnerText;
                string typephuluc = nodeFileNeedCreate.SelectSingleNode("type").InnerText;
                string typein = nodeFileNeedCreate.SelectSingleNode("typeIn").InnerText;
                // typeIn "0" means portrait A4, and any other value means landscape A4.
                if (typein == "0")
                {
                    document.SetPageSize(iTextSharp.text.PageSize.A4);
                }
                else
                {
                    document.SetPageSize(iTextSharp.text.PageSize.A4.Rotate());
                }

                // Left, right, top and bottom margins in points. AddImage later stamps barcodes
                // from 4 to 54 points below the top edge (4 + 50), which sits inside this 60-point
                // top margin.
                document.SetMargins(36, 36, 60, 36);
                string sPathPDF = "";
                string sPDFFolder = "";
                // Gives <StartupPath>\Data\<sKey_MADN>\FilePDF\<year>, or DataDemo when KhaiThu is
                // set. The folder is created if missing.
                sPDFFolder = PathFolderPDF(sKey_MADN, nodeFileNeedCreate.SelectSingleNode("year").InnerText);
                createFolder(sPDFFolder);
                // string.Replace changes every ".xml" in the name, not only the extension.
                string sFilePDF = nodeFileNeedCreate.SelectSingleNode("xmlName").InnerText.Replace(".xml", ".pdf");
                sPathPDF = sPDFFolder + "\\" + sFilePDF;
                // Removes the file name from xmlPath, leaving its folder. Example: "\Data\X\a.xml"
                // minus "a.xml" gives "\Data\X\", to which appendix file names are appended.
                string fileSrc = StartupPath + nodeFileNeedCreate.SelectSingleNode("xmlPath").InnerText.Replace(nodeFileNeedCreate.SelectSingleNode("xmlName").InnerText.Trim(), "");
                string fileDes = StartupPath + @"\HtmFile\";
                // Checked before FileMode.Create truncates the target. If another program holds it
                // open, the run stops with a message and nothing is written.
                if (TVANClientXmlDBUtility.IsFileLocked(sPathPDF))
                {
                    sMsg = "File " + sPathPDF + " đang mở." + Environment.NewLine + "Bạn phải đóng các file đang mở trước khi thực hiện";
                    return sMsg;
                }

                // FileMode.Create replaces any earlier PDF with the same name.
                pdfStream = new FileStream(sPathPDF, FileMode.Create);
                PdfWriter writer = PdfWriter.GetInstance(document, pdfStream);
                PageEventHelper clsPageEvent = new PageEventHelper();
                // The page event helper is attached before Open so it sees the first page too.
                writer.PageEvent = clsPageEvent;
                document.Open();
                //Tạo file pdf
                strPathFileHTM = StartupPath + nodeFileNeedCreate.SelectSingleNode("pathHTM").InnerText;
                strXmlPath = StartupPath + nodeFileNeedCreate.SelectSingleNode("xmlPath").InnerText;
                
                strHeaderPath = StartupPath + @"\HtmFile\Header.htm";
                strHeaderNTNNPath = StartupPath + @"\HtmFile\Header_NTNN.htm";
                strHeader800Path = StartupPath + @"\HtmFile\Header_800.htm";
                strHeaderDaiLyPath = StartupPath + @"\HtmFile\Header_DaiLy.htm";
                strHeaderDaiLy800Path = StartupPath + @"\HtmFile\Header_DaiLy_800.htm";
                strHeaderDaiLyTNDNPath = StartupPath + @"\HtmFile\Header_DaiLy_TNDN.htm";
                strFooterPath = StartupPath + @"\HtmFile\Footer.htm";
                // All seven shared templates are checked before any is read. A missing one stops
                // the run with a message naming it.
                if (!checkFile(strHeaderPath))
                { sMsg = "Không tìm thấy File " + strHeaderPath; return sMsg; }
                if (!checkFile(strHeaderNTNNPath))
                { sMsg = "Không tìm thấy File " + strHeaderNTNNPath; return sMsg; }
                if (!checkFile(strFooterPath))
                { sMsg = "Không tìm thấy File " + strFooterPath; return sMsg; }

                if (!checkFile(strHeaderDaiLyPath))
                { sMsg = "Không tìm thấy File " + strHeaderDaiLyPath; return sMsg; }
                if (!checkFile(strHeaderDaiLy800Path))
                { sMsg = "Không tìm thấy File " + strHeaderDaiLy800Path; return sMsg; }
                if (!checkFile(strHeaderDaiLyTNDNPath))
                { sMsg = "Không tìm thấy File" + strHeaderDaiLyTNDNPath; return sMsg; }

                if (!checkFile(strHeader800Path))
                { sMsg = "Không tìm thấy File " + strHeader800Path; return sMsg; }

                // getContentFileHTML returns plain text whether or not the file on disk is
                // encrypted.
                string headerHTM = this.getContentFileHTML(strHeaderPath);
                string headerNNHTM = this.getContentFileHTML(strHeaderNTNNPath);
                string header800HTM = this.getContentFileHTML(strHeader800Path);
                string footerHTM = this.getContentFileHTML(strFooterPath);
                string headerDaiLyTNDNHTM = this.getContentFileHTML(strHeaderDaiLyTNDNPath);



                if (!checkFile(strPathFileHTM))
                { sMsg = "Không tìm thấy File" + strPathFileHTM; return sMsg; }
                string contentHTM = this.getContentFileHTML(strPathFileHTM);
                // Splicing is plain string replacement in this order. HTML inserted by an earlier
                // step is searched by later steps, so a marker inside a header or footer template
                // gets filled too.
                contentHTM = this.joinContentFileHTML(contentHTM, footerHTM, strFooterReplace);
                contentHTM = this.joinContentFileHTML(contentHTM, headerNNHTM, strHeaderNTNNReplace);


                string headerDaiLyHTM = "";


                // Decides whether agent headers are inserted; see isDaiLy for the rules.
                var bDailyTNDN = isDaiLy(pathHeader);
                // The TNDN agent header is orientation-independent and is inserted for both page
                // sizes.
                contentHTM = this.joinContentFileHTML(contentHTM, bDailyTNDN ? headerDaiLyTNDNHTM : "", strHeaderDaiLyTNDNReplace);
                // Portrait uses Header.htm and Header_DaiLy.htm, while landscape uses the _800
                // variants. The markers of the other orientation are replaced with "".
                if (typein == "0")
                {
                    contentHTM = this.joinContentFileHTML(contentHTM, headerHTM, strHeaderReplace);
                    contentHTM = this.joinContentFileHTML(contentHTM, "", strHeader800Replace);
                    headerDaiLyHTM = this.getContentFileHTML(strHeaderDaiLyPath);
                    contentHTM = this.joinContentFileHTML(contentHTM, bDailyTNDN ? headerDaiLyHTM : "", strHeaderDaiLyReplace);
                    contentHTM = this.joinContentFileHTML(contentHTM, "", strHeaderDaiLy800Replace);
                }
                else
                {
                    contentHTM = this.joinContentFileHTML(contentHTM, "", strHeaderReplace);
                    contentHTM = this.joinContentFileHTML(contentHTM, header800HTM, strHeader800Replace);
                    headerDaiLyHTM = this.getContentFileHTML(strHeaderDaiLy800Path);
                    contentHTM = this.joinContentFileHTML(contentHTM, bDailyTNDN ? headerDaiLyHTM : "", strHeaderDaiLy800Replace);
                    contentHTM = this.joinContentFileHTML(contentHTM, "", strHeaderDaiLyReplace);
                }

                //Tao File PDF
                if (!checkFile(strXmlPath))
                { sMsg = "Không tìm thấy File" + strXmlPath; return sMsg; }

                // The declaration's "type" value is passed as the declaration code, with no
                // appendix code and isPhuLuc false. The declaration field-type map therefore
                // applies.
                this.AddFielDocPDF(document, writer, strXmlPath, contentHTM, typephuluc, "", false);
                List<PDFBarCodeValue> barCodeValues = new List<PDFBarCodeValue>();
                // At this point barCodeValues is empty, so the main declaration's chunks cover
                // pages 1 to the current page number. A false return (unreadable BarCode node)
                // adds no entries, and those pages then fall to the next call.
                CreateBarcode(strXmlPath, maxBarCodeLength, writer.PageNumber, ref barCodeValues);

                string arrPath = "";
                string outputPath = "";
                string newSPathPDF = "";
                string[] dataType = new string[0];
                string[] arrType = new string[0];
                int pageNumberType = 0;
                //add cac hoa don
                if ((type.Equals("G10;106")) || (type.Equals("G10;180")))
                {
                    // listAttachHD and listHoaDonName are '#' lists read in parallel: path i is
                    // stamped or merged, and name i labels a new page.
                    try
                    {
                        arrPath = nodeFileNeedCreate.SelectSingleNode("listAttachHD").InnerText;
                        outputPath = nodeFileNeedCreate.SelectSingleNode("listHoaDonName").InnerText;
                        newSPathPDF = sPDFFolder + "\\" + nodeFileNeedCreate.SelectSingleNode("xmlName").InnerText.Replace(".xml", ".pdf");
                        dataType = arrPath.Split('#');
                        arrType = outputPath.Split('#');
                    }
                    catch (Exception ex)
                    {
                        SignLog.ErrorLog.WriteToErrorLog(fileLog, ex.Message, ex.StackTrace, "Loi tao file PDF FilePDF");
                        TVANClientXmlDBUtility.ErrorBox(ex, "Lỗi tạo file pdf (FilePDF)");
                        return ex.Message;
                    }

                }
                // listItem and listItemHTM are ';' lists of appendix data files and templates,
                // listTypeIn gives each one's orientation, and listType is a ',' list of appendix
                // codes. All four are read by the same index, so a shorter list throws and the
                // outer catch reports it.
                if (nodeFileNeedCreate.SelectSingleNode("listItem").InnerText != "")
                {
                    string[] arrTypeIn = nodeFileNeedCreate.SelectSingleNode("listTypeIn").InnerText.Split(';');
                    string[] arrTypeP = nodeFileNeedCreate.SelectSingleNode("listType").InnerText.Split(',');
                    string[] arrFieldName1 = nodeFileNeedCreate.SelectSingleNode("listItem").InnerText.Split(';');
                    string[] arrFieldHTM = nodeFileNeedCreate.SelectSingleNode("listItemHTM").InnerText.Split(';');
                    string typein1 = nodeFileNeedCreate.SelectSingleNode("type").InnerText;
                    string addition = nodeFileNeedCreate.SelectSingleNode("addition").InnerText;

                    for (int i = 0; i < arrFieldName1.Length; i++)
                    {
                        string sFilePDF1 = fileSrc + arrFieldName1[i];
                        string sFileHTM = fileDes + arrFieldHTM[i];
                        string typein2 = arrTypeIn[i];
                        // The page size is set before NewPage so the appendix's first page already
                        // uses its own orientation.
                        if (typein2 == "0")
                        {
                            document.SetPageSize(iTextSharp.text.PageSize.A4);
                        }
                        else
                        {
                            document.SetPageSize(iTextSharp.text.PageSize.A4.Rotate());
                        }
                        document.NewPage();
                        document.SetMargins(36, 36, 60, 36);
                        // From here the shared fields point at the appendix header and footer
                        // templates.
                        strHeaderPath = StartupPath + @"\HtmFile\PhuLuc_Header.htm";
                        strHeader800Path = StartupPath + @"\HtmFile\PhuLuc_Header_800.htm";
                        strFooterPath = StartupPath + @"\HtmFile\PhuLuc_Footer.htm";
                        if (!checkFile(strHeaderPath))
                        { sMsg = "Không tìm thấy File" + strHeaderPath; return sMsg; }
                        if (!checkFile(strFooterPath))
                        { sMsg = "Không tìm thấy File" + strFooterPath; return sMsg; }
                        headerHTM = this.getContentFileHTML(strHeaderPath);
                        footerHTM = this.getContentFileHTML(strFooterPath);
                        if (!checkFile(sFileHTM))
                        { sMsg = "Không tìm thấy File" + sFileHTM; return sMsg; }
                        contentHTM = this.getContentFileHTML(sFileHTM);
                        contentHTM = this.joinContentFileHTML(contentHTM, headerHTM, strHeaderReplace);
                        contentHTM = this.joinContentFileHTML(contentHTM, footerHTM, strFooterReplace);
                        if (!checkFile(sFilePDF1))
                        { sMsg = "Không tìm thấy File" + sFilePDF1; return sMsg; }

                        string headerDaiLyHTMPL = "";
                        contentHTM = this.joinContentFileHTML(contentHTM, headerHTM, strHeaderReplace);
                        // An addition value of "B" (any case) brings the agent header into the
                        // appendix, still gated by isDaiLy.
                        if (addition.ToUpper() == "B")
                        {
                            headerDaiLyHTMPL = this.getContentFileHTML(strHeaderDaiLyPath);
                            contentHTM = this.joinContentFileHTML(contentHTM, bDailyTNDN ? headerDaiLyHTMPL : "", strHeaderDaiLyReplace);
                        }

                        // arrTypeP[i] selects the appendix's own field-type map, via isPhuLuc
                        // true.
                        this.AddFielDocPDF(document, writer, sFilePDF1, contentHTM, typephuluc, arrTypeP[i], true);
                        // The page count passed is only the pages added since the last barcode
                        // call, because barCodeValues has one entry per covered page. Example: the
                        // declaration ended on page 2 and this appendix ends on page 5, so 5 - 2 =
                        // 3 pages get entries for pages 3 to 5.
                        CreateBarcode(sFilePDF1, maxBarCodeLength, writer.PageNumber - barCodeValues.Count, ref barCodeValues);
                    }
                }
                // Invoice images start on the page after the last one of the declaration and its
                // appendices.
                pageNumberType = writer.PageNumber + 1;
                document.Close();
                pdfStream.Close();

                // Files of type G10;180 get no barcodes. Every other type has its pages stamped
                // through temp.pdf and copied back over sPathPDF.
                if (!type.Equals("G10;180"))
                { AddImage(sPathPDF, barCodeValues); }

                //them phu luc sau cung: Hoadon
                if ((type.Equals("G10;106")) || (type.Equals("G10;180")))
                {

                    for (int i = 0; i < dataType.Length; i++)
                    {
                        // Any path without a .pdf extension is stamped as an image on its own
                        // page. A PDF path is appended whole by merging.
                        if (clsCreatePDF.checkPictureFormat(dataType[i]))
                        {
                            // Each attachment's page is pageNumberType plus its index, so
                            // attachments are expected in page order. A failure shows a message
                            // and returns it, with no path saved.
                            if (!clsCreatePDF.AddImageMauHD(StartupPath + @"\times.ttf", newSPathPDF, pageNumberType + i, StartupPath + dataType[i], arrType[i]))
                            {
                                ETASIgn.TVANClientXmlDBUtility.MsgBox("Lỗi chèn ảnh vào file pdf (FilePDF)");
                                sPathSave = "";
                                return ("Lỗi chèn ảnh vào file pdf (FilePDF)");
                            }
                        }
                        else
                        {
                            string[] arrT;
                            arrT = new string[2];
                            arrT[0] = newSPathPDF;
                            arrT[1] = StartupPath + dataType[i];
                            // The current output and the attachment are merged back into the same
                            // output file.
                            if (!clsPdfMerge.MergeFiles(newSPathPDF, arrT))
                            {
                                ETASIgn.TVANClientXmlDBUtility.MsgBox("Lỗi trộn file pdf (FilePDF)");
                                sPathSave = "";
                                return ("Lỗi trộn file pdf (FilePDF)");
                            }
                        }
                    }
                    // After the attachments, an optional decision file and then an optional
                    // authorization letter are appended. An empty element skips each one.
                    string fileQuyetDinh = "";
                    fileQuyetDinh = nodeFileNeedCreate.SelectSingleNode("fileQuyetDinh").InnerText;
                    if (fileQuyetDinh.Length > 0)
                    {
                        string[] arrT;
                        arrT = new string[2];
                        arrT[0] = newSPathPDF;
                        arrT[1] = StartupPath + fileQuyetDinh;

                        clsPdfMerge.MergeFiles(newSPathPDF, arrT);
                    }

                    string fileUyQuyen = "";
                    fileUyQuyen = nodeFileNeedCreate.SelectSingleNode("fileGiayUyQuyen").InnerText;
                    if (fileUyQuyen.Length > 0)
                    {
                        string[] arrT;
                        arrT = new string[2];
                        arrT[0] = newSPathPDF;
                        arrT[1] = StartupPath + fileUyQuyen;

                        clsPdfMerge.MergeFiles(newSPathPDF, arrT);
                    }
                }

                // For types other than the two above, newSPathPDF stays empty and the main output
                // path is used.
                sMsg = "";
                if (newSPathPDF.Length == 0)
                { newSPathPDF = sPathPDF; }
                // Stored relative to StartupPath. SetpdfPathInFileDatabaseXML then writes it and
                // marks the entry's status "1".
                sPathSave = newSPathPDF.Replace(StartupPath, "");
                this.SetpdfPathInFileDatabaseXML(sId, sPathSave, this.sPathDatabase);

                return sMsg;
            }
            catch (Exception ex)
            {
                SignLog.ErrorLog.WriteToErrorLog(fileLog, ex.Message, ex.StackTrace, "Loi tao file PDF FilePDF");
                TVANClientXmlDBUtility.ErrorBox(ex, "Lỗi tạo file pdf (FilePDF)");
                string Msg1 = ex.ToString() + Environment.NewLine + ex.StackTrace;
                sPathSave = "";
                return Msg1;
            }
            finally
            {
                // Early returns after Open leave the document and stream open, and this block
                // closes them. Closing a FileStream that is already closed is allowed, so the
                // success path is unaffected.
                if (document.IsOpen() && document.PageNumber > 0)
                {
                    document.Close();
                }
                if (pdfStream != null) pdfStream.Close();
                document = null;
            }
        }

        /// <summary>
        /// Rewrites the matched File entry's filePath and sets status to "1", then saves the whole
        /// database file. sId is placed inside a quoted XPath literal, so an id containing an
        /// apostrophe breaks the expression. An unknown id throws a NullReferenceException.
        /// </summary>
        public void SetpdfPathInFileDatabaseXML(string sId, string pdfPath, string filePath)
        {
            XmlDocument xmlDoc = new System.Xml.XmlDocument();
            xmlDoc.Load(filePath);
            System.Xml.XmlNode rootNode = xmlDoc.SelectSingleNode("/Envelope/Database");
            XmlNode nNode = rootNode.SelectSingleNode("/Envelope/Database/Years/File[id ='" + sId + "']");
            nNode.SelectSingleNode("filePath").InnerText = pdfPath;
            nNode.SelectSingleNode("status").InnerText = "1";
            xmlDoc.Save(filePath);
        }

        /// <summary>
        /// Same table expansion and rendering as the seven-argument overload, but fills fields
        /// through the four-argument AddFieldToContentHTML. That overload applies no field-type map
        /// and also strips spaces from maLyDoGiaHan.
        /// </summary>
        public void AddFielDocPDF(Document document, PdfWriter writer, string sXmlPath, string sHTMLContent)
        {
            try
            {
                string printstring1 = "";
                string printstring2 = "";
                int value = 0;

                XmlDocument xmlDoc = loadXML(sXmlPath);

                System.Xml.XmlNode nodeHeader = getNode(xmlDoc, "Envelope/DataToPDF/Header");
                string nameHeader = string.Empty;
                string valueHeader = string.Empty;


                if (nodeHeader != null)
                {
                    nameHeader = nodeHeader.SelectSingleNode("FieldName").InnerText;
                    valueHeader = nodeHeader.SelectSingleNode("FieldValue").InnerText;
                }

                System.Xml.XmlNodeList ndTables = getNodeList(xmlDoc, "Envelope/DataToPDF/Fields/ToKhai/Tables/Table");
                value = 0;
                string Tablebegin = "";
                string ReTablebegin = "";
                string newTablebegin = "";
                string Tableend = "";
                StringBuilder newContent = new StringBuilder();
                string sfirstContent = "";
                string emptyChar = "";
                bool isMultiRowTable = false;
                StringBuilder listFieldRow = new StringBuilder();
                StringBuilder listFieldRowValue = new StringBuilder();
                string sPosition = "";
                int position = 0;
                //Add Field vao thang
                foreach (System.Xml.XmlNode nodeTable in ndTables)
                {
                    XmlNodeList ndRows = nodeTable.SelectNodes("Row");
                    // A table without a TableID counts as table 0. A non-numeric TableID throws in
                    // int.Parse.
                    value = int.Parse(nodeTable.SelectSingleNode("TableID") == null ? "0" : nodeTable.SelectSingleNode("TableID").InnerText);
                    Tablebegin = "<!--TABLE" + value + "-->";
                    Tableend = "<!--TABLE" + value + "_END-->";
                    position = 0;

                    if (sHTMLContent.Contains(Tablebegin))
                    {
                        isMultiRowTable = true;
                        // The row template runs from the begin marker through the end of the end
                        // marker. The end marker must come after the begin marker, or the length
                        // is negative and Substring throws.
                        ReTablebegin = sHTMLContent.Substring(sHTMLContent.IndexOf(Tablebegin), sHTMLContent.IndexOf(Tableend) - sHTMLContent.IndexOf(Tablebegin) + Tableend.Length);
                        newContent = new StringBuilder();
                        newTablebegin = ReTablebegin;
                    }
                    foreach (System.Xml.XmlNode nodeRow in ndRows)
                    {
                        string nameFieldQD52 = nodeRow.SelectSingleNode("FieldName").InnerText.Trim();
                        string valueFieldQD52 = nodeRow.SelectSingleNode("FieldValue").InnerText.Trim();

                        sPosition = "stt" + value;
                        position++;
                        sPosition = sPosition + "_" + position;

                        if (isMultiRowTable)
                        {
                            nameFieldQD52 = sPosition + strSpecialCharacter + nameFieldQD52;
                            valueFieldQD52 = position + "|" + valueFieldQD52;
                            //Multi Row
                            string[] arrListField = nameFieldQD52.Split(strSpecialCharacter);
                            for (int i = 0; i < arrListField.Length; i++)
                            {
                                if (arrListField[i] != "")
                                {
                                    // Turns a row-specific name into its template marker by
                                    // cutting after the last underscore. Example: "ct5_2" gives
                                    // "$ct5_$", which the row copy then renames to "$ct5_2$".
                                    emptyChar = "$" + arrListField[i].Substring(0, arrListField[i].LastIndexOf('_') + 1) + "$";
                                    if (emptyChar != "")
                                    {
                                        newTablebegin = newTablebegin.Replace(emptyChar, "$" + arrListField[i] + "$");
                                    }
                                }
                            }
                            newContent.Append(newTablebegin);
                            newTablebegin = ReTablebegin;
                            //Multi Row
                        }
                        if (listFieldRow.Length == 0)
                        {
                            listFieldRow.Append(nameFieldQD52);
                        }
                        else
                        {
                            listFieldRow.Append("|" + nameFieldQD52);
                        }


                        if (listFieldRowValue.Length == 0)
                        {
                            listFieldRowValue.Append(valueFieldQD52);
                        }
                        else
                        {
                            listFieldRowValue.Append("|" + valueFieldQD52);
                        }
                    }
                    if (isMultiRowTable)
                    {
                        sfirstContent = newContent.ToString();
                        sHTMLContent = sHTMLContent.Replace(ReTablebegin, sfirstContent);
                    }
                }
                if (nameHeader != "")
                {
                    sHTMLContent = AddFieldToContentHTML(writer, nameHeader, valueHeader, sHTMLContent);
                }
                if (listFieldRowValue.Length > 0)
                {
                    printstring2 = listFieldRowValue.ToString();
                    printstring1 = listFieldRow.ToString();
                    sHTMLContent = AddFieldToContentHTML(writer, printstring1, printstring2, sHTMLContent);
                }
                //Chuyen sang file PDF
                // parse the HTML that you have read earlier:
                List<IElement> seq = iTextSharp.text.html.simpleparser.HtmlWorker.ParseToList(new StringReader(sHTMLContent), null);
                foreach (var item in seq)
                {
                    document.Add(item);
                }
                //Chuyen sang file PDF
            }
            catch (Exception ex)
            {
                SignLog.ErrorLog.WriteToErrorLog(fileLog, ex.Message, ex.StackTrace, "Loi AddFielDocPDF:");
                throw new Exception("Lỗi khi tạo file PDF: " + ex.Message + Environment.NewLine + ex.StackTrace);
            }
        }

        /// <summary>
        /// Fills one template from a data XML and adds the result to the document. For each
        /// Envelope/DataToPDF/Fields/ToKhai/Tables/Table, the block between &lt;!--TABLEn--&gt; and
        /// &lt;!--TABLEn_END--&gt; is copied once per Row, with its $name_$ markers renamed to that
        /// row's names. All Row names and values are joined with '|' for one AddFieldToContentHTML
        /// pass, after the Envelope/DataToPDF/Header pair. Any failure is logged and rethrown as a
        /// new Exception whose message carries the original message and stack trace.
        /// </summary>
        public void AddFielDocPDF(Document document, PdfWriter writer, string sXmlPath, string sHTMLContent, string typetokhai, string typephuluc, bool isPhuLuc)
        {
            try
            {
                string printstring1 = "";
                string printstring2 = "";
                int value = 0;

                XmlDocument xmlDoc = loadXML(sXmlPath);

                System.Xml.XmlNode nodeHeader = getNode(xmlDoc, "Envelope/DataToPDF/Header");
                string nameHeader = string.Empty;
                string valueHeader = string.Empty;


                if (nodeHeader != null)
                {
                    nameHeader = nodeHeader.SelectSingleNode("FieldName").InnerText;
                    valueHeader = nodeHeader.SelectSingleNode("FieldValue").InnerText;
                }

                System.Xml.XmlNodeList ndTables = getNodeList(xmlDoc, "Envelope/DataToPDF/Fields/ToKhai/Tables/Table");
                value = 0;
                string Tablebegin = "";
                string ReTablebegin = "";
                string newTablebegin = "";
                string Tableend = "";
                StringBuilder newContent = new StringBuilder();
                string sfirstContent = "";
                string emptyChar = "";
                bool isMultiRowTable = false;
                StringBuilder listFieldRow = new StringBuilder();
                StringBuilder listFieldRowValue = new StringBuilder();
                string sPosition = "";
                int position = 0;
                //Add Field vao thang
                foreach (System.Xml.XmlNode nodeTable in ndTables)
                {
                    XmlNodeList ndRows = nodeTable.SelectNodes("Row");
                    // A table without a TableID counts as table 0. A non-numeric TableID throws in
                    // int.Parse.
                    value = int.Parse(nodeTable.SelectSingleNode("TableID") == null ? "0" : nodeTable.SelectSingleNode("TableID").InnerText);
                    Tablebegin = "<!--TABLE" + value + "-->";
                    Tableend = "<!--TABLE" + value + "_END-->";
                    position = 0;

                    if (sHTMLContent.Contains(Tablebegin))
                    {
                        isMultiRowTable = true;
                        // The row template runs from the begin marker through the end of the end
                        // marker. The end marker must come after the begin marker, or the length
                        // is negative and Substring throws.
                        ReTablebegin = sHTMLContent.Substring(sHTMLContent.IndexOf(Tablebegin), sHTMLContent.IndexOf(Tableend) - sHTMLContent.IndexOf(Tablebegin) + Tableend.Length);
                        newContent = new StringBuilder();
                        newTablebegin = ReTablebegin;
                    }
                    foreach (System.Xml.XmlNode nodeRow in ndRows)
                    {
                        string nameFieldQD52 = nodeRow.SelectSingleNode("FieldName").InnerText.Trim();
                        string valueFieldQD52 = nodeRow.SelectSingleNode("FieldValue").InnerText.Trim();

                        // Each row gets a serial field named stt<TableID>_<row>, counting from 1
                        // within the table. Example: the second row of table 3 is stt3_2, with the
                        // value 2 prepended to the row's values.
                        sPosition = "stt" + value;
                        position++;
                        sPosition = sPosition + "_" + position;

                        if (isMultiRowTable)
                        {
                            nameFieldQD52 = sPosition + strSpecialCharacter + nameFieldQD52;
                            valueFieldQD52 = position + "|" + valueFieldQD52;
                            //Multi Row
                            string[] arrListField = nameFieldQD52.Split(strSpecialCharacter);
                            for (int i = 0; i < arrListField.Length; i++)
                            {
                                if (arrListField[i] != "")
                                {
                                    // Turns a row-specific name into its template marker by
                                    // cutting after the last underscore. Example: "ct5_2" gives
                                    // "$ct5_$", which the row copy then renames to "$ct5_2$".
                                    emptyChar = "$" + arrListField[i].Substring(0, arrListField[i].LastIndexOf('_') + 1) + "$";
                                    if (emptyChar != "")
                                    {
                                        newTablebegin = newTablebegin.Replace(emptyChar, "$" + arrListField[i] + "$");
                                    }
                                }
                            }
                            newContent.Append(newTablebegin);
                            // Each row starts again from the unrenamed template, because the
                            // previous copy's markers were already renamed.
                            newTablebegin = ReTablebegin;
                            //Multi Row
                        }
                        // Names and values collect across every table and row in one pair of '|'
                        // lists, so index i of each always matches the same field.
                        if (listFieldRow.Length == 0)
                        {
                            listFieldRow.Append(nameFieldQD52);
                        }
                        else
                        {
                            listFieldRow.Append("|" + nameFieldQD52);
                        }


                        if (listFieldRowValue.Length == 0)
                        {
                            listFieldRowValue.Append(valueFieldQD52);
                        }
                        else
                        {
                            listFieldRowValue.Append("|" + valueFieldQD52);
                        }
                    }
                    if (isMultiRowTable)
                    {
                        sfirstContent = newContent.ToString();
                        // The whole template block, markers included, is swapped for the row
                        // copies, so each table's markers are consumed once.
                        sHTMLContent = sHTMLContent.Replace(ReTablebegin, sfirstContent);
                    }
                }
                if (nameHeader != "")
                {
                    // The header pair is filled first. A header field name that also occurs in the
                    // rows is therefore already gone from the HTML when the rows are filled.
                    sHTMLContent = AddFieldToContentHTML(writer, nameHeader, valueHeader, sHTMLContent, typetokhai, typephuluc, isPhuLuc);
                }
                if (listFieldRowValue.Length > 0)
                {
                    printstring2 = listFieldRowValue.ToString();
                    printstring1 = listFieldRow.ToString();
                    sHTMLContent = AddFieldToContentHTML(writer, printstring1, printstring2, sHTMLContent, typetokhai, typephuluc, isPhuLuc);
                }
                //Chuyen sang file PDF
                // parse the HTML that you have read earlier:
                List<IElement> seq = iTextSharp.text.html.simpleparser.HtmlWorker.ParseToList(new StringReader(sHTMLContent), null);
                foreach (var item in seq)
                {
                    document.Add(item);
                }
                //Chuyen sang file PDF
            }
            catch (Exception ex)
            {
                SignLog.ErrorLog.WriteToErrorLog(fileLog, ex.Message, ex.StackTrace, "Loi AddFielDocPDF:");
                throw new Exception("Lỗi khi tạo file PDF: " + ex.Message + Environment.NewLine + ex.StackTrace);
            }
        }


        /// <summary>
        /// Loads every ToKhai with the given maTK from Config\HoSoThue.xml under
        /// Application.StartupPath, not under the StartupPath field. It goes through
        /// getContentFileHTML, so the file may be encrypted. Appendices come from the ToKhai's
        /// parent node. The whole cached list is returned and callers must Find by code. A code
        /// with no match adds nothing, so each later call for it reads the file again.
        /// </summary>
        public static List<HSoThueDTu> DanhSachToKhai(string maTK)
        {
            if (_DanhSachToKhai == null)
            {
                _DanhSachToKhai = new List<HSoThueDTu>();
            }
            if (_DanhSachToKhai.Find(item => item.maTKhai == maTK) == null)
            {
                XmlDocument xml = new XmlDocument();
                clsCreatePDF clsPDF = new clsCreatePDF();
                xml.LoadXml(clsPDF.getContentFileHTML(Application.StartupPath + @"\Config\HoSoThue.xml"));
                XmlNodeList elements = xml.SelectNodes("HSoThueDTu/HSoKhaiThue/ToKhai[maTK='" + maTK + "']");
                foreach (XmlNode element in elements)
                {
                    HSoThueDTu info = new HSoThueDTu()
                    {
                        maTKhai = element.SelectSingleNode("maTK").InnerText,
                        tenTKhai = element.SelectSingleNode("tenTK").InnerText,
                        moTaBMau = element.SelectSingleNode("moTaBMau").InnerText,
                        schemaPath = element.SelectSingleNode("schema").InnerText,
                        schemaRepeat = element.SelectSingleNode("repeatNode").InnerText.Split(','),
                        xslName = element.SelectSingleNode("xslName").InnerText,
                        PhuLuc = DanhSachPhuLuc(element.ParentNode)
                    };
                    //Khởi tạo liên kết FieldName với file xml
                    string sFj = element.SelectSingleNode("etaxFieldName").InnerText;
                    string setaxFieldType = element.SelectSingleNode("etaxFieldType").InnerText;

                    if (sFj.Length > 0)
                    {
                        string[] arr = sFj.Split(',');
                        string[] arrType = setaxFieldType.Split(',');
                        // The count check only runs when etaxFieldType is non-empty. Example:
                        // names "a,b" with types "n" gives 1 != 2 and throws.
                        if (arrType.Length != arr.Length & setaxFieldType.Length > 0)
                        {
                            throw new Exception("Định nghĩa FieldName etax và xml tờ khai không khớp nhau");
                        }
                        for (int i = 0; i < arr.Length; i++)
                        {
                            if (!info.MapEtax_XMLFieldType.ContainsKey(arr[i]))
                            {
                                info.MapEtax_XMLFieldType.Add(arr[i], arrType[i]);
                            }
                        }
                    }
                    _DanhSachToKhai.Add(info);
                }
                xml = null;
                return _DanhSachToKhai;
            }
            return _DanhSachToKhai;
        }

        /// <summary>
        /// Returns value as given. The name, type and isNull arguments do not affect the result.
        /// </summary>
        public string GetValidValue(string fieldName, string value, string type, bool isNull)
        {
            return value;

        }

        /// <summary>
        /// Fills each $name$ marker in the HTML and adds the same name as a PDF form field. The
        /// field-type map is the declaration's, or the appendix's when isPhuLuc is set. An unknown
        /// appendix code gives an empty map, and so does an unknown declaration code. A few names
        /// get special handling before filling. An invalid giaHan value throws, which AddFielDocPDF
        /// wraps and FilePDF reports.
        /// </summary>
        public string AddFieldToContentHTML(PdfWriter writer, string sFieldName, string sFieldValue, string scontentHTML, string typetokhai, string typephuluc, bool isPhuLuc)
        {
            try
            {
                string[] arrValue1;
                string[] arrValue2;
                List<HSoThueDTu> mDanhSachToKhai = DanhSachToKhai(typetokhai);
                HSoThueDTu mToKhai = mDanhSachToKhai.Find(item => item.maTKhai == typetokhai);
                PhuLuc mPhuLuc;
                SortedList mapXMLfieldType = new SortedList();
                if (mToKhai != null)
                {
                    mapXMLfieldType = mToKhai.MapEtax_XMLFieldType;
                    if (isPhuLuc)
                    {
                        mapXMLfieldType = new System.Collections.SortedList();
                        List<PhuLuc> pl = mToKhai.PhuLuc;
                        mPhuLuc = pl.Find(item => item.maPLuc == typephuluc);
                        if (mPhuLuc != null)
                        {
                            mapXMLfieldType = mPhuLuc.MapEtax_XMLFieldType;
                        }
                    }

                }

                arrValue1 = sFieldName.Split(strSpecialCharacter);
                arrValue2 = sFieldValue.Split(strSpecialCharacter);
                // Loops over the values that have a name: a value that contains '|' moves the
                // pairing and would otherwise run past the name array.
                for (int i = 0; i < arrValue2.Length && i < arrValue1.Length; i++)
                {
                        string strFind = "$" + arrValue1[i] + "$";
                        string strY = arrValue2[i];
                        // Every '~' is removed from the value used in both the form field and the
                        // HTML. arrValue2 keeps the '~' unless a later rule overwrites it.
                        while (strY.Contains("~"))
                        {
                            strY = strY.Replace("~", "");
                        }
                        // An empty signer name becomes "kydientu" in both the form field and the
                        // HTML.
                        if (strFind == "$nguoiKy$" && strY.Trim() == "")
                        {
                            strY = "kydientu";
                            arrValue2[i] = strY;
                        }
                        // An empty signing date becomes today's date as dd/MM/yyyy. A given date
                        // has all its spaces removed.
                        if (strFind == "$ngayKy$")
                        {
                            if (strY.Trim() == "")
                            {
                                strY = DateTime.Now.ToString("dd/MM/yyyy");
                                arrValue2[i] = strY;
                            }
                            else
                            {
                                while (strY.IndexOf(" ") >= 0)
                                {
                                    strY = strY.Replace(" ", "");
                                }
                                arrValue2[i] = strY;
                            }
                        }

                        // Only the HTML gets today's date here, because arrValue2 is not changed.
                        // The form field therefore stays empty while the printed text shows the
                        // date.
                        if (strFind == "$ngayKyText$" && strY.Trim() == "")
                        {
                            strY = DateTime.Now.ToString("dd/MM/yyyy");
                        }

                       

                        // A revision count of "0" prints and fills as empty.
                        if (strFind == "$soLan$" && strY.Trim() == "0")
                        {
                            strY = "";
                            arrValue2[i] = strY;
                        }
                        // After spaces are removed, only "", "X" or "x" are accepted. Anything
                        // else throws and stops the PDF.
                        if (strFind == "$giaHan$")
                        {
                            while (strY.IndexOf(" ") >= 0)
                            {
                                strY = strY.Replace(" ", "");
                            }
                            arrValue2[i] = strY;
                            if ((strY != "") & (strY != "X") & (strY != "x"))
                            {
                                throw new Exception("Lỗi trường gia hạn");
                            }
                        }
                        // The type lookup tries the full name, then the name without its row
                        // suffix (see GetXmlFieldName). A name found under neither is left
                        // unmapped.
                        string sType = GetXmlFieldName(mapXMLfieldType, arrValue1[i]);
                        if (mapXMLfieldType.Contains(sType))
                        {
                            arrValue2[i] = GetValidValue(arrValue1[i], arrValue2[i], mapXMLfieldType[sType].ToString(), false);
                        }

                        clsPDFUtil.pdfAddFieldWithValue(writer, arrValue1[i], arrValue2[i], true);
                        // Every occurrence of $name$ is replaced. A value that itself contains
                        // another field's $name$ marker is filled again when that field comes up.
                        scontentHTML = AddDataFromXmlToHTML(scontentHTML, strFind, strY);
                }

                return scontentHTML;
            }
            catch (Exception ex)
            {
                SignLog.ErrorLog.WriteToErrorLog(fileLog, ex.Message, ex.StackTrace, "Loi AddFieldToContentHTML:");
                throw;
            }
        }

        /// <summary>
        /// Returns the key to look up in the map. The exact name is tried first, then the part
        /// before the last underscore. Example: "ct5_2" is looked up as "ct5_2", then "ct5". A name
        /// with no match is returned unchanged. An underscore at index 0 is not treated as a suffix
        /// separator.
        /// </summary>
        private string GetXmlFieldName(System.Collections.SortedList mapFieldName, string sFieldName)
        {
            string temp = sFieldName;
            if (sFieldName.LastIndexOf('_') > 0)
            {
                temp = sFieldName.Substring(0, sFieldName.LastIndexOf('_'));
            }
            if (mapFieldName.ContainsKey(sFieldName))
            {
                return sFieldName;
            }
            else if (mapFieldName.ContainsKey(temp))
            {
                return temp;
            }
            return sFieldName;
        }

        /// <summary>
        /// Same filling as the seven-argument overload, without the field-type map, and with spaces
        /// also stripped from maLyDoGiaHan. Values past the end of the name list are skipped by the
        /// index check inside the loop.
        /// </summary>
        public string AddFieldToContentHTML(PdfWriter writer, string sFieldName, string sFieldValue, string scontentHTML)
        {
            try
            {
                string[] arrValue1;
                string[] arrValue2;
                arrValue1 = sFieldName.Split(strSpecialCharacter);
                arrValue2 = sFieldValue.Split(strSpecialCharacter);
                for (int i = 0; i < arrValue2.Length; i++)
                {
                    if (i < arrValue1.Length)
                    {
                        string strFind = "$" + arrValue1[i] + "$";
                        string strY = arrValue2[i];
                        while (strY.Contains("~"))
                        {
                            strY = strY.Replace("~", "");
                        }
                        if (strFind == "$nguoiKy$" && strY.Trim() == "")
                        {
                            strY = "kydientu";
                            arrValue2[i] = strY;
                        }
                        if (strFind == "$ngayKy$")
                        {
                            if (strY.Trim() == "")
                            {
                                strY = DateTime.Now.ToString("dd/MM/yyyy");
                                arrValue2[i] = strY;
                            }
                            else
                            {
                                while (strY.IndexOf(" ") >= 0)
                                {
                                    strY = strY.Replace(" ", "");
                                }
                                arrValue2[i] = strY;
                            }
                        }

                        if (strFind == "$ngayKyText$" && strY.Trim() == "")
                        {
                            strY = DateTime.Now.ToString("dd/MM/yyyy");
                        }
                        if (strFind == "$soLan$" && strY.Trim() == "0")
                        {
                            strY = "";
                            arrValue2[i] = strY;
                        }
                        if (strFind == "$giaHan$")
                        {
                            while (strY.IndexOf(" ") >= 0)
                            {
                                strY = strY.Replace(" ", "");
                            }
                            arrValue2[i] = strY;
                            if ((strY != "") & (strY != "X") & (strY != "x"))
                            {
                                throw new Exception("Lỗi trường gia hạn");
                            }
                        }
                        if (strFind == "$maLyDoGiaHan$")
                        {
                            while (strY.IndexOf(" ") >= 0)
                            {
                                strY = strY.Replace(" ", "");
                            }
                            arrValue2[i] = strY;
                        }

                        clsPDFUtil.pdfAddFieldWithValue(writer, arrValue1[i], arrValue2[i], true);
                        scontentHTML = AddDataFromXmlToHTML(scontentHTML, strFind, strY);
                    }
                }

                return scontentHTML;
            }
            catch (Exception ex)
            {
                SignLog.ErrorLog.WriteToErrorLog(fileLog, ex.Message, ex.StackTrace, "Loi AddFieldToContentHTML:");
                throw;
            }
        }
        /// <summary>
        /// Fills one set of fields into the HTML and adds the parsed result to the document.
        /// Exceptions are logged and not rethrown, so the caller cannot tell whether anything was
        /// added.
        /// </summary>
        public void AddFieldToPDF(Document document, PdfWriter writer, string sFieldName, string sFieldValue, string sHTML)
        {
            try
            {
                string sResultAddFieldToHTML = AddFieldToContentHTML(writer, sFieldName, sFieldValue, sHTML);
                List<IElement> seq = iTextSharp.text.html.simpleparser.HtmlWorker.ParseToList(new StringReader(sResultAddFieldToHTML), null);

                foreach (var item in seq)
                {
                    document.Add(item);
                }
            }
            catch (Exception ex)
            {
                SignLog.ErrorLog.WriteToErrorLog(fileLog, ex.Message, ex.StackTrace, "Loi AddFieldToPDF:");
            }
        }

        /// <summary>
        /// Reads the database file from disk on every call and returns the File element with the
        /// given id, or null when none matches. The id goes into a quoted XPath literal.
        /// </summary>
        public XmlNode getNodeFileHTML(string sId, string pathFile)
        {
            XmlDocument xmlDoc = new System.Xml.XmlDocument();
            xmlDoc.Load(pathFile);
            System.Xml.XmlNode rootNode = xmlDoc.SelectSingleNode("/Envelope/Database");
            XmlNode nNode = rootNode.SelectSingleNode("/Envelope/Database/Years/File[id ='" + sId + "']");
            return nNode;
        }
        /// <summary>
        /// The file is opened read-only and closed before returning, so the same path can be
        /// written afterwards.
        /// </summary>
        public XmlDocument loadXML(string sXmlPath)
        {
            XmlDocument xmlDoc = new XmlDocument();
            using (FileStream fs = new FileStream(sXmlPath, FileMode.Open, FileAccess.Read))
            {
                xmlDoc.Load(fs);
            }
            return xmlDoc;
        }

        public XmlNodeList getNodeList(XmlDocument oXml, string sNodePath)
        {
            return oXml.SelectNodes(sNodePath);
        }

        public XmlNode getNode(XmlDocument oXml, string sNodePath)
        {
            return oXml.SelectSingleNode(sNodePath);
        }

        public XmlNode getNode(XmlNode sNode, string sNodePath)
        {
            return sNode.SelectSingleNode(sNodePath);
        }
        /// <summary>
        /// Returns a file's text. When the text contains the tag, the tag is removed and the
        /// remainder is decrypted with Decrypt_TripleDES. The key is the MD5 hex digest of a fixed
        /// string. Untagged files are returned as read. The rethrown exception keeps the message
        /// and the original's InnerException, but not the original's type or stack.
        /// </summary>
        public string getContentFileHTML(string sFilePath)
        {
            try
            {
                string sReturnValue = "";
                string strContent = "";
                string keyPass = "";
                keyPass += "TEMPLATE_KEY_PLACEHOLDER";
                keyPass = this.MD5(keyPass);
                string enc_tag = "[" + System.Convert.ToChar(69)
                                + System.Convert.ToChar(78)
                                + System.Convert.ToChar(67)
                                + System.Convert.ToChar(79)
                                + System.Convert.ToChar(68)
                                + System.Convert.ToChar(69)
                                +"]";
                strContent = System.IO.File.ReadAllText(sFilePath);

                // Decrypt
                if (strContent.Contains(enc_tag))
                {
                    strContent = strContent.Replace(enc_tag, "");
                    strContent = this.Decrypt_TripleDES(strContent, keyPass);
                }
                sReturnValue = strContent;

                return sReturnValue;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message, ex.InnerException);
            }
        }
        /// <summary>
        /// Replaces every occurrence of sCharPlace with sContentJoin. string.Replace throws
        /// ArgumentException on an empty marker, so the marker must be non-empty.
        /// </summary>
        public string joinContentFileHTML(string sContentHTML, string sContentJoin, string sCharPlace)
        {
            return sContentHTML.Replace(sCharPlace, sContentJoin);
        }

        /// <summary>
        /// Reorders the arguments to (content, marker, value) for field filling.
        /// </summary>
        private string AddDataFromXmlToHTML(string strContent, string strFind, string strReplace)
        {
            return joinContentFileHTML(strContent, strReplace, strFind);
        }
        #endregion
        #region Method
        /// <summary>
        /// Example: tax code "X" and year "Y" give &lt;StartupPath&gt;\Data\X\FilePDF\Y, or
        /// DataDemo in place of Data when KhaiThu is set.
        /// </summary>
        public string PathFolderPDF(string sMaSoThue, string sNam)
        {
            return StartupPath + (KhaiThu ? @"\DataDemo\" : @"\Data\") + sMaSoThue + @"\FilePDF\" + sNam;
        }
        /// <summary>
        /// Directory.CreateDirectory also creates any missing parent folders.
        /// </summary>
        public void createFolder(string sPath)
        {
            if (!Directory.Exists(sPath))
            {
                Directory.CreateDirectory(sPath);
            }
        }
        public bool checkFile(string sPath)
        {
            return File.Exists(sPath);
        }
        /// <summary>
        /// Opens a Word document for editing and stores the file's bytes as a new PNG image part of
        /// its main part. Only the part is stored; the body text is not changed.
        /// </summary>
        public static void InsertAPicture(string document, string fileName)
        {
            using (WordprocessingDocument wordprocessingDocument = WordprocessingDocument.Open(document, true))
            {

                MainDocumentPart mainDocumentPart = wordprocessingDocument.MainDocumentPart;
                ImagePart imagePart = mainDocumentPart.AddImagePart(ImagePartType.Png);

                using (FileStream stream = new FileStream(fileName, FileMode.Open))
                {
                    imagePart.FeedData(stream);
                }
            }
        }
        /// <summary>
        /// Takes the last signature in the PDF and returns the DN_MST of its last certificate.
        /// Returns "" when there are no signatures or that signature has no certificates.
        /// </summary>
        public static string GetMSTFromLastSignPdf(Byte[] pdfContent)
        {
            var sigs = PDFUtil.GetSignaturesFromPdf(pdfContent);
            if (sigs.Length > 0 && sigs[sigs.Length - 1].Certificate.Length > 0)
            {
                return sigs[sigs.Length - 1].Certificate[sigs[sigs.Length - 1].Certificate.Length - 1].DN_MST;
            }
            return "";
        }


        /// <summary>
        /// Encrypts the UTF-8 bytes of value with TripleDES and returns Base64. The key comes from
        /// PasswordDeriveBytes.CryptDeriveKey with a size of (128 / 8) * 8 = 128 bits, and
        /// Decrypt_TripleDES with the same key reverses it.
        /// </summary>
        public string Encrypt_TripleDES(string value, string key)
        {
            try
            {
                TripleDESCryptoServiceProvider oTDES = new TripleDESCryptoServiceProvider();
                oTDES.IV = new byte[8];
                PasswordDeriveBytes pdb = new PasswordDeriveBytes(key, new byte[0]);
                oTDES.Key = pdb.CryptDeriveKey("RC2", "MD5", (128 / 8) * 8, new byte[8]);

                MemoryStream ms = new MemoryStream((value.Length * 2) - 1);
                CryptoStream encStream = new CryptoStream(ms, oTDES.CreateEncryptor(), CryptoStreamMode.Write);
                byte[] plainBytes = System.Text.Encoding.UTF8.GetBytes(value);
                encStream.Write(plainBytes, 0, plainBytes.Length);
                encStream.FlushFinalBlock();
                // The length expression reduces to ms.Length. Example: 24 bytes gives 23 + 1 = 24.
                byte[] encryptBytes = new byte[Convert.ToInt32(ms.Length - 1) + 1];
                ms.Position = 0;
                ms.Read(encryptBytes, 0, Convert.ToInt32(ms.Length));
                encStream.Close();
                return System.Convert.ToBase64String(encryptBytes);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message, ex.InnerException);
            }
        }
        /// <summary>
        /// Reverses Encrypt_TripleDES. Input that is not Base64, or that was encrypted with another
        /// key, throws, and the exception is rethrown with its message.
        /// </summary>
        public string Decrypt_TripleDES(string value, String key)
        {
            try
            {
                TripleDESCryptoServiceProvider oTDES = new TripleDESCryptoServiceProvider();
                oTDES.IV = new byte[8];
                PasswordDeriveBytes pdb = new PasswordDeriveBytes(key, new byte[0]);
                oTDES.Key = pdb.CryptDeriveKey("RC2", "MD5", (128 / 8) * 8, new byte[8]);

                byte[] cypherBytes = System.Convert.FromBase64String(value);
                MemoryStream ms = new MemoryStream(value.Length);
                CryptoStream encStream = new CryptoStream(ms, oTDES.CreateDecryptor(), CryptoStreamMode.Write);
                encStream.Write(cypherBytes, 0, cypherBytes.Length);
                encStream.FlushFinalBlock();
                byte[] decryptBytes = new byte[Convert.ToInt32(ms.Length - 1) + 1];
                ms.Position = 0;
                ms.Read(decryptBytes, 0, Convert.ToInt32(ms.Length));
                encStream.Close();
                return System.Text.Encoding.UTF8.GetString(decryptBytes);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message, ex.InnerException);
            }
        }
        /// <summary>
        /// Returns the MD5 of the string's bytes as 32 lowercase hex characters without dashes.
        /// Encoding.Default is used, so non-ASCII input hashes according to the platform's default
        /// encoding.
        /// </summary>
        public String MD5(String s)
        {
            MD5 md = new MD5CryptoServiceProvider();

            byte[] array = System.Text.Encoding.Default.GetBytes(s);
            byte[] tmp = md.ComputeHash(array);

            return BitConverter.ToString(tmp).ToLower().Replace("-", "");

        }

        /// <summary>
        /// Reads the D_40 cell of Header_01.xml, beside the database, to decide whether agent
        /// headers are inserted. A load error is logged before the fallback. A D_40 cell without a
        /// Value attribute throws inside the try and ends the same way.
        /// </summary>
        private bool isDaiLy(string headerPath)
        {
            XmlDocument xmlDoc = new System.Xml.XmlDocument();
            try
            {

                xmlDoc.Load(headerPath);
                System.Xml.XmlNode rootNode = xmlDoc.SelectSingleNode("Envelope/Cells/Cell[@CellID ='D_40']");
                if (rootNode != null)
                {
                    // A D_40 value other than "1" turns the agent header off. A missing cell or an
                    // unreadable file both turn it on.
                    return rootNode.Attributes["Value"].Value.Trim() == "1";
                }
                return true;
            }
            catch (Exception ex)
            {
                SignLog.ErrorLog.WriteToErrorLog(fileLog, ex.Message, ex.StackTrace, "Loi isDaiLy(" + headerPath + ")");
                return true;
            }
            finally
            {
                xmlDoc = null;
            }
        }
        #endregion

        #region PdfMethod
        /// <summary>
        /// Total characters per barcode, header included. The data per barcode is this minus the
        /// header length.
        /// </summary>
        public static int maxBarCodeLength = 800;



        /// <summary>
        /// One barcode: a data chunk ending in '#', and the header text that AddImage prefixes to
        /// it.
        /// </summary>
        public struct BarCodeImage
        {
            public string Value;
            public string Header;
            public Image img;
        }
        /// <summary>
        /// Page is the 1-based page number in the finished file. Value lists the barcodes stamped
        /// side by side on that page.
        /// </summary>
        public struct PDFBarCodeValue
        {
            public int Page;
            public List<BarCodeImage> Value;
        }
        /// <summary>
        /// tạo barcode với giá trị barCode, barCode có độ dài bằng maxBarcodeLength độc lập với File phụ lục hay file XML
        /// </summary>
        /// <param name="barCode"></param>
        /// <param name="maxBarcodeLength"></param>
        /// <param name="barCodeValue"></param>
        /// <returns></returns>
        public static bool CreateBarcode(string barCode, string header, int maxBarcodeLength, int soTrang, ref List<PDFBarCodeValue> barCodeValue)
        {
            int soHeader = 0;
            int[] soMa = new int[soTrang];
            for (int i = 0; i < soTrang; i++)
            {
                soMa[i] = 1;
            }
            int lengthHeader = header.Length;
            int lengthFile = barCode.Length;
            // This is a ceiling division done as an integer quotient plus one when a remainder is
            // left.
            soHeader = lengthFile / (maxBarcodeLength - lengthHeader);
            if (soHeader * (maxBarcodeLength - lengthHeader) < lengthFile)
            {
                soHeader++;
            }
            // With fewer chunks than pages, every page gets exactly one chunk and the chunk length
            // is shrunk so the data spreads over all pages. Example: 3 pages, 1000 data chars, 40
            // header chars gives chunks of 334 and a limit of 374.
            if (soHeader < soTrang)
            {
                maxBarcodeLength = (lengthFile + soTrang - 1) / soTrang + lengthHeader;
                soHeader = soTrang;
            }
            else
            {
                // Chunks are shared out evenly and the remainder goes to the first pages. Example:
                // 7 chunks over 3 pages gives 3, 2, 2.
                int thuongsohd = soHeader / soTrang;
                int dusohd = soHeader - thuongsohd * soTrang;
                for (int j = 0; j < soTrang; j++)
                {
                    soMa[j] = thuongsohd;
                }
                for (int j = 0; j < dusohd; j++)
                {
                    soMa[j]++;
                }
            }
            int soTrangDaCo = barCodeValue.Count;
            // Chunks are taken from the data one after another, over all pages.
            int chunk = 0;
            for (int i = soTrangDaCo + 1; i <= soTrang + soTrangDaCo; i++)
            {
                PDFBarCodeValue temp = new PDFBarCodeValue();
                temp.Page = i;
                temp.Value = new List<BarCodeImage>();

                string strValue = "";
                for (int k = 0; k < soMa[i - 1 - soTrangDaCo]; k++)
                {
                    strValue = "";
                    for (int j = 0; j < maxBarcodeLength - lengthHeader; j++)
                    {
                        if ((chunk * (maxBarcodeLength - lengthHeader) + j) >= lengthFile) break;
                        strValue += barCode[chunk * (maxBarcodeLength - lengthHeader) + j];
                    }
                    chunk++;
                    BarCodeImage img = new BarCodeImage();
                    img.Value = strValue + "#";
                    // Every barcode on the very first page of the whole list keeps the full
                    // header. The list stays empty until that page's entry is added after this
                    // loop. All later barcodes keep at most the header's first 38 characters.
                    if (barCodeValue.Count == 0)
                    {
                        img.Header = header;
                    }
                    else
                    {
                        if (header.Length > 38)
                        {
                            img.Header = header.Substring(0, 38);
                        }
                        else img.Header = header;
                    }
                    temp.Value.Add(img);
                }
                barCodeValue.Add(temp);
            }
            return true;
        }
        /// <summary>
        /// Tạo barcode , barCode có độ dài bằng mxaBarcodeLength và phụ thuộc vào cấu trúc File PDF đầu vào
        /// </summary>
        /// <param name="xmlFile"></param>
        /// <param name="maxBarcodeLength"></param>
        /// <param name="barCodeValue"></param>
        /// <returns></returns>
        public static bool CreateBarcode(string xmlFile, int maxBarcodeLength, int soTrang, ref List<PDFBarCodeValue> barCodeValue)
        {
            try
            {
                XmlDocument xml = new XmlDocument();
                xml.Load(xmlFile);
                XmlNode node = xml.SelectSingleNode("Envelope/BarCode");
                string strFile = node.ChildNodes[1].OuterXml;
                string strHeader = node.ChildNodes[0].OuterXml;
                return CreateBarcode(strFile, strHeader,maxBarcodeLength, soTrang, ref barCodeValue);
            }
            catch
            { return false; }
        }
        /// <summary>
        /// Nhúng các barcode vào File PDF
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="barCodeValue"></param>
        /// <returns></returns>
        public static bool AddImage(string fileName, List<PDFBarCodeValue> barCodeValue)
        {
            PdfReader reader = new PdfReader(fileName);
            try
            {
                FileStream output = new FileStream("temp.pdf", FileMode.Create);
                PdfStamper pdfStamper = new PdfStamper(reader, output);
                int index = 1;
                int total = 0;
                for (int i = 0; i < barCodeValue.Count; i++)
                {
                    total += barCodeValue[i].Value.Count;
                }
                // The total barcode count is padded to three digits, e.g. 12 becomes "012".
                string tongSotrang = total.ToString();
                while (tongSotrang.Length < 3)
                {
                    tongSotrang = "0" + tongSotrang;
                }
                for (int i = 0; i < barCodeValue.Count; i++)
                {
                    PdfContentByte cb = pdfStamper.GetOverContent(barCodeValue[i].Page);
                    float width = reader.GetPageSizeWithRotation(barCodeValue[i].Page).Width;
                    float height = reader.GetPageSizeWithRotation(barCodeValue[i].Page).Height;
                    float kichThuocBarCode = 112;
                    float khoangCachHaiBarCode = 40;
                    // The first barcode is placed so that the row ends near the right edge.
                    // Example: two barcodes on a 595-point-wide page start at x = 595 - 20 - 2 *
                    // 152 = 271, and the next at 423, ending at 535.
                    float haiBarCode = barCodeValue[i].Value.Count * (kichThuocBarCode + khoangCachHaiBarCode);
                    for (int j = 0; j < barCodeValue[i].Value.Count; j++)
                    {
                        string soTrang = index.ToString();
                        while (soTrang.Length < 3)
                        {
                            soTrang = "0" + soTrang;
                        }
                        index++;
                        string strHeader = barCodeValue[i].Value[j].Header;
                        // Characters 32 to 37 of the header are replaced by this barcode's 3-digit
                        // sequence number and the 3-digit total. Example: the 5th of 12 gives
                        // "005012". A header shorter than 32 characters throws and ends with
                        // false.
                        strHeader = strHeader.Substring(0, 32) + soTrang + tongSotrang + (strHeader.Length >= 38 ? strHeader.Substring(38) : "");
                        BarcodePdf417 p = new BarcodePdf417();
                        // A fixed-rectangle PDF417 with 32 rows and 7 columns, scaled to 112 by 50
                        // points and placed 4 points below the page's top edge.
                        p.Options = BarcodePdf417.PDF417_FIXED_RECTANGLE;
                        p.CodeRows = 32;
                        p.CodeColumns = 7;
                        p.SetText(strHeader + barCodeValue[i].Value[j].Value);
                        Image img = p.GetImage();
                        img.ScaleAbsolute(kichThuocBarCode, 50);
                        img.SetAbsolutePosition(width - 20 - haiBarCode, height - 4 - img.ScaledHeight);
                        cb.AddImage(img);
                        haiBarCode = haiBarCode - img.ScaledWidth - khoangCachHaiBarCode;
                    }
                    cb.ClosePath();
                }
                pdfStamper.Close();
                output.Close();
                reader.Close();

                File.Copy("temp.pdf", fileName, true);

                return true;
            }
            catch
            { return false; }
        }


        /// <summary>
        /// Draws the image on pageNumber. When the file has fewer pages, AddNewPageWithText first
        /// writes temp1.pdf with one extra page labelled tenHD, and stamping continues from that
        /// copy. Only one page is added, so pageNumber may be at most one past the last page;
        /// otherwise the call ends with false. The result goes through temp.pdf and is copied over
        /// fileName.
        /// </summary>
        public static bool AddImageMauHD(string fontPath, string fileName, int pageNumber, string pathIMG, string tenHD)
        {
            PdfReader reader = new PdfReader(fileName);
            try
            {
                FileStream output = new FileStream("temp.pdf", FileMode.Create);
                PdfStamper pdfStamper = new PdfStamper(reader, output);

                if (reader.NumberOfPages < pageNumber)
                {
                    AddNewPageWithText(fontPath, "temp1.pdf", fileName, tenHD);
                    pdfStamper.Close();
                    output.Close();
                    reader.Close();
                    reader = new PdfReader("temp1.pdf");
                    output = new FileStream("temp.pdf", FileMode.Create);
                    pdfStamper = new PdfStamper(reader, output);
                }
                PdfContentByte cb = pdfStamper.GetOverContent(pageNumber);
                float width = reader.GetPageSizeWithRotation(pageNumber).Width;
                float height = reader.GetPageSizeWithRotation(pageNumber).Height;
                float widthNew = width - 100;
                float heightNew = height - 100;

                Image img = Image.GetInstance(pathIMG);
                float tileWidth = img.ScaledWidth;
                float tileHeight = img.ScaledHeight;
                float scaleWidth = 100;
                float scaleHeight = 100;
                // Each scale is a percentage that fits the image within the page minus 100 points
                // per dimension, and the smaller one is applied. Example: a 1000 x 500 image on a
                // 595 x 842 page gives 49.5 and 100, so it is scaled to 49.5%.
                if (tileWidth >= widthNew)
                {
                    scaleWidth = 100 * widthNew / tileWidth;
                }
                if (tileHeight >= heightNew)
                {
                    scaleHeight = 100 * heightNew / tileHeight;
                }
                if (scaleHeight < scaleWidth)
                {
                    img.ScalePercent(scaleHeight);
                }
                else
                {
                    img.ScalePercent(scaleWidth);
                }

                // The image's lower-left corner is placed 50 points in from the left and bottom
                // edges.
                img.SetAbsolutePosition(cb.PdfDocument.PageSize.Left + 50, cb.PdfDocument.PageSize.Bottom + 50);
                cb.AddImage(img);
                cb.ClosePath();

                pdfStamper.Close();
                output.Close();
                reader.Close();

                File.Copy("temp.pdf", fileName, true);

                return true;
            }
            catch
            { return false; }
        }

        /// <summary>
        /// Copies every page of sourceFiles into destinationFile with each page's own size. It then
        /// adds a page with text in 15-point bold from the font file, using Identity-H so Unicode
        /// text can be drawn.
        /// </summary>
        public static void AddNewPageWithText(string fontPath, string destinationFile, string sourceFiles, string text)
        {
            FileStream output = null;
            try
            {

                PdfReader reader = new PdfReader(sourceFiles);
                int n = reader.NumberOfPages;
                Document document = new Document(reader.GetPageSizeWithRotation(1));
                output = new FileStream(destinationFile, FileMode.Create);
                PdfWriter writer = PdfWriter.GetInstance(document, output);
                PageEventHelper clsPageEvent = new PageEventHelper();
                writer.PageEvent = clsPageEvent;
                document.Open();
                PdfContentByte cb = writer.DirectContent;
                PdfImportedPage page;
                int rotation;
                int i = 0;
                while (i < n)
                {
                    i++;
                    document.SetPageSize(reader.GetPageSizeWithRotation(i));
                    document.NewPage();
                    page = writer.GetImportedPage(reader, i);
                    rotation = reader.GetPageRotation(i);
                    // Pages rotated by 90 or 270 degrees are drawn with a rotating transform
                    // shifted up by the page height. Other pages are copied as they are.
                    if (rotation == 90 || rotation == 270)
                    {
                        cb.AddTemplate(page, 0, -1f, 1f, 0, 0, reader.GetPageSizeWithRotation(i).Height);
                    }
                    else
                    {
                        cb.AddTemplate(page, 1f, 0, 0, 1f, 0, 0);
                    }
                }
                BaseFont baseFont = BaseFont.CreateFont(fontPath, BaseFont.IDENTITY_H, false);
                Font blackFontBold = new Font(baseFont, 15, Font.BOLD, new BaseColor(0x00, 0x00, 0x00));
                Paragraph paragraph1 = new Paragraph(0,
                    new Chunk(text + "\n", blackFontBold));
                document.NewPage();
                document.SetPageSize(PageSize.A4);
                document.Add(paragraph1);
                document.Add(new Chunk());
                document.Close();
            }
            catch (Exception e)
            {
                System.Console.Error.WriteLine(e.Message);
                System.Console.Error.WriteLine(e.StackTrace);
                // The caller must not go on to open a missing or stale destination file.
                throw;
            }
            finally
            {
                if (output != null) output.Close();
            }

        }

        /// <summary>
        /// Any extension other than .pdf (in any case) counts as a picture. A path FileInfo rejects
        /// returns false, so it is merged as a PDF.
        /// </summary>
        private static bool checkPictureFormat(string strPath)
        {
            try
            {
                FileInfo fi = new FileInfo(strPath);
                if (fi.Extension.ToUpper().Equals(".PDF"))
                { return false; }
                return true;
            }
            catch
            { return false; }
        }
        /// <summary>
        /// Writes only the listed page numbers of the source PDF into a new output file.
        /// </summary>
        private static void AppendToDocument(string sourcePdfPath, string outputPdfPath, List<int> neededPages)
        {
            FileStream inFile = new FileStream(sourcePdfPath, FileMode.Open);
            FileStream os = new FileStream(outputPdfPath, FileMode.Create);
            PdfConcatenate concatenate = new PdfConcatenate(os);
            PdfReader reader = new PdfReader(inFile);

            reader.SelectPages(neededPages);

            concatenate.AddPages(reader);
            reader.Close();

            concatenate.Close();
        }
        #endregion
    }
}
