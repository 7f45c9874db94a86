using iTextSharp.text;
using iTextSharp.text.pdf;

namespace CreatePDF
{
    /// <summary>
    /// Writes the page's number at the foot of each page.
    /// </summary>
    public class PageEventHelper : PdfPageEventHelper
    {
        public override void OnEndPage(PdfWriter writer, Document document)
        {
            ColumnText.ShowTextAligned(writer.DirectContent, Element.ALIGN_CENTER,
                new Phrase(writer.PageNumber.ToString(), new Font(Font.HELVETICA, 8)),
                (document.Left + document.Right) / 2, document.Bottom - 20, 0);
        }
    }
}
