// Stand-ins for two outside PDF helpers that can't be had here, built on iTextSharp.LGPLv2.Core:
// PdfMerge's clsPdfMerge, and iTextSharp 5's PdfConcatenate, which the port lacks.
using System;
using System.IO;
using iTextSharp.text;
using iTextSharp.text.pdf;

namespace PdfMerge
{
    public static class clsPdfMerge
    {
        /// <summary>
        /// Writes the sources' pages, and their form fields, one after another into destination,
        /// which may be one of the sources; false on failure.
        /// </summary>
        public static bool MergeFiles(string destination, string[] sources)
        {
            try
            {
                MemoryStream output = new MemoryStream();
                PdfCopyFields copy = new PdfCopyFields(output);
                foreach (string source in sources)
                {
                    copy.AddDocument(new PdfReader(File.ReadAllBytes(source)));
                }
                copy.Close();
                File.WriteAllBytes(destination, output.ToArray());
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}

namespace iTextSharp.text.pdf
{
    public class PdfConcatenate
    {
        private readonly Document document = new Document();
        private readonly PdfCopy copy;

        public PdfConcatenate(Stream os)
        {
            copy = new PdfCopy(document, os);
        }

        /// <summary>
        /// Adds the reader's pages, those chosen by SelectPages when it was called.
        /// </summary>
        public void AddPages(PdfReader reader)
        {
            if (!document.IsOpen()) document.Open();
            for (int i = 1; i <= reader.NumberOfPages; i++)
            {
                copy.AddPage(copy.GetImportedPage(reader, i));
            }
            copy.FreeReader(reader);
        }

        public void Close()
        {
            document.Close();
        }
    }
}
