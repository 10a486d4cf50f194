// Stand-in for Spire.Pdf's PdfDocument (not served here): loads a PDF file and gives each page's
// text, with PdfPig.
using System.Collections.Generic;
using UglyToad.PdfPig;

namespace Spire.Pdf
{
    public class PdfDocument
    {
        private readonly List<PdfPageBase> _pages = new List<PdfPageBase>();

        /// <summary>The pages, from 0.</summary>
        public IList<PdfPageBase> Pages { get { return _pages; } }

        public void LoadFromFile(string fileName)
        {
            _pages.Clear();
            using (UglyToad.PdfPig.PdfDocument pdf = UglyToad.PdfPig.PdfDocument.Open(fileName))
            {
                foreach (UglyToad.PdfPig.Content.Page page in pdf.GetPages())
                    _pages.Add(new PdfPageBase(page.Text));
            }
        }
    }

    public class PdfPageBase
    {
        private readonly string _text;

        internal PdfPageBase(string text) { _text = text; }

        public string ExtractText() { return _text; }
    }
}
