// Stands in for the mshtml interop assembly of the Internet Explorer control: the document the
// control shows, whose write replaces (or, while it is open, extends) the shown page.
using System;
using System.Text;

namespace mshtml
{
    public interface IHTMLDocument2
    {
        void write(params object[] psarray);
    }

    /// <summary>
    /// The page AxWebBrowser shows. write after the page is complete starts a new page, as the
    /// browser does; the new HTML is shown at once.
    /// </summary>
    public class HTMLDocument : IHTMLDocument2
    {
        private readonly StringBuilder mHtml = new StringBuilder();
        private readonly Action<HTMLDocument> mChanged;
        private bool mClosed;

        internal HTMLDocument(string url, string html, Action<HTMLDocument> changed)
        {
            Url = url;
            mHtml.Append(html);
            mClosed = true;
            mChanged = changed;
        }

        public string Url { get; private set; }

        public string Html { get { return mHtml.ToString(); } }

        public void write(params object[] psarray)
        {
            if (mClosed)
            {
                mHtml.Length = 0;
                mClosed = false;
            }
            foreach (object part in psarray ?? new object[0])
                mHtml.Append(Convert.ToString(part));
            if (mChanged != null) mChanged(this);
        }

        public void close()
        {
            mClosed = true;
        }
    }
}
