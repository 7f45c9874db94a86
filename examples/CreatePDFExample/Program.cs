/*
 * Sets up clsCreatePDF with the startup folder, the sample database and the tax code, then prints
 * the file id given as the first argument, or 1. It reports the saved path, the size and the page
 * count.
 */
using System;
using System.IO;
using System.Windows.Forms;
using CreatePDF;
using iTextSharp.text.pdf;

// Prints the sample declaration (Sample\Database.xml, File 1) to PDF.
class Program
{
    [STAThread]
    static void Main(string[] args)
    {
        clsCreatePDF pdf = new clsCreatePDF();
        pdf.StartupPath = Application.StartupPath;
        pdf.sPathDatabase = Path.Combine(Application.StartupPath, "Sample", "Database.xml");
        pdf.sKey_MADN = "0101234567";

        string path = "";
        byte[] content = null;
        string message = pdf.CreateFilePDF(args.Length > 0 ? args[0] : "1", ref path, ref content);
        // CreateFilePDF signals success with an empty string, and only then is content read.
        if (message != "")
        {
            Console.WriteLine(message);
            return;
        }
        Console.WriteLine("Saved: " + path);
        Console.WriteLine("Size: " + content.Length + " bytes, pages: " + new PdfReader(content).NumberOfPages);
    }
}
