// Stand-in for Syncfusion.Pdf.Parsing.PdfLoadedDocument and Syncfusion.Pdf.PdfPageBase: opening a PDF
// file, extracting each page's text and closing it, the members the module calls, reading through PdfPig.
using System.Collections.Generic;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor;

namespace Syncfusion.Pdf
{
    public class PdfPageBase
    {
        private readonly Page page;

        internal PdfPageBase(Page page)
        {
            this.page = page;
        }

        public string ExtractText() => ContentOrderTextExtractor.GetText(page);
    }
}

namespace Syncfusion.Pdf.Parsing
{
    public class PdfLoadedDocument
    {
        private readonly PdfDocument document;

        public PdfLoadedDocument(string file)
        {
            document = PdfDocument.Open(file);
        }

        /// <summary>The pages in order, each read when it is reached.</summary>
        public IEnumerable<PdfPageBase> Pages
        {
            get
            {
                foreach (Page page in document.GetPages())
                    yield return new PdfPageBase(page);
            }
        }

        /// <summary>Releases the document and what it holds of the file.</summary>
        public void Close(bool completely) => document.Dispose();
    }
}
