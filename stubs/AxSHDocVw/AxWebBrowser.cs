// Stands in for the Internet Explorer control (AxSHDocVw.AxWebBrowser), which does not exist on
// Mono: a WinForms control that fetches a page over HTTP, shows its text, lists its links for the
// user to follow, and raises the browser's navigation events.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using mshtml;
using SHDocVw;

namespace AxSHDocVw
{
    /// <summary>
    /// Navigate fetches the page on a pool thread (sending the cookies set through wininet's
    /// InternetSetCookie for its address) and, on the control's thread, shows its text in a
    /// read-only text box, with its links in a list below: double-clicking a link (or Enter)
    /// follows it. A link with a target other than _self, _parent or _top raises NewWindow3 and,
    /// when no handler cancels it, opens in place. A meta refresh is followed after its delay.
    /// Events: BeforeNavigate2 (cancel stops the navigation), NavigateComplete2, DocumentComplete
    /// (pDisp is the control), NavigateError (HTTP status 400 and above, or an INET_E_ code when
    /// the host cannot be reached or the address is not one). about: addresses show an empty page
    /// at once; javascript: addresses raise BeforeNavigate2 only. Stop abandons the request and a
    /// pending refresh. Print and print preview print the shown text.
    /// </summary>
    public class AxWebBrowser : Control, ISupportInitialize
    {
        private const int INET_E_INVALID_URL = -2146697214;
        private const int INET_E_CANNOT_CONNECT = -2146697212;
        private const int INET_E_RESOURCE_NOT_FOUND = -2146697211;
        private const int INET_E_DOWNLOAD_FAILURE = -2146697208;
        private const int INET_E_CONNECTION_TIMEOUT = -2146697205;
        private const int OLECMDERR_E_NOTSUPPORTED = unchecked((int)0x80040100);
        /// <summary>What the control tells servers it is, as the Internet Explorer control does.</summary>
        public const string UserAgent = "Mozilla/4.0 (compatible; MSIE 7.0; Windows NT 6.1)";

        private readonly TextBox mText;
        private readonly ListBox mLinks;
        private readonly System.Windows.Forms.Timer mRefreshTimer = new System.Windows.Forms.Timer();
        private HTMLDocument mDocument;
        private HtmlPage mPage;
        private tagREADYSTATE mReadyState = tagREADYSTATE.READYSTATE_UNINITIALIZED;
        private string mLocationURL = "";
        private string mLocationName = "";
        private int mGeneration;
        private HttpWebRequest mRequest;
        private string mRefreshUrl;

        public event DWebBrowserEvents2_BeforeNavigate2EventHandler BeforeNavigate2;
        public event DWebBrowserEvents2_NavigateComplete2EventHandler NavigateComplete2;
        public event DWebBrowserEvents2_DocumentCompleteEventHandler DocumentComplete;
        public event DWebBrowserEvents2_NavigateErrorEventHandler NavigateError;
        public event DWebBrowserEvents2_NewWindow3EventHandler NewWindow3;

        public AxWebBrowser()
        {
            mText = new TextBox
            {
                Multiline = true,
                ReadOnly = true,
                WordWrap = false,
                ScrollBars = ScrollBars.Both,
                BackColor = SystemColors.Window,
                Dock = DockStyle.Fill,
                Font = new Font(FontFamily.GenericMonospace, 9f)
            };
            mLinks = new ListBox { Dock = DockStyle.Bottom, Height = 72, Visible = false, IntegralHeight = false };
            mLinks.DoubleClick += (s, e) => FollowSelectedLink();
            mLinks.KeyDown += (s, e) => { if (e.KeyCode == Keys.Enter) FollowSelectedLink(); };
            mRefreshTimer.Tick += (s, e) =>
            {
                mRefreshTimer.Stop();
                if (mRefreshUrl != null) Navigate(mRefreshUrl);
            };
            Controls.Add(mText);
            Controls.Add(mLinks);
        }

        /// <summary>The designer's saved state of the ActiveX control; the stand-in keeps it and needs none.</summary>
        [Browsable(false)]
        public AxHost.State OcxState { get; set; }

        [Browsable(false)]
        public ContainerControl ContainingControl { get; set; }

        public bool RegisterAsBrowser { get; set; }

        /// <summary>The shown page (an mshtml.IHTMLDocument2) once a navigation has shown one; Nothing before.</summary>
        [Browsable(false)]
        public object Document
        {
            get { return mDocument; }
        }

        [Browsable(false)]
        public tagREADYSTATE ReadyState
        {
            get { return mReadyState; }
        }

        /// <summary>The shown page's title, else its address.</summary>
        [Browsable(false)]
        public string LocationName
        {
            get { return mLocationName; }
        }

        [Browsable(false)]
        public string LocationURL
        {
            get { return mLocationURL; }
        }

        /// <summary>The text the control shows.</summary>
        [Browsable(false)]
        public string PageText
        {
            get { return mText.Text; }
        }

        /// <summary>The links of the shown page, as the list below the text offers them.</summary>
        [Browsable(false)]
        public HtmlLink[] Links
        {
            get { return mPage == null ? new HtmlLink[0] : mPage.Links.ToArray(); }
        }

        public void BeginInit()
        {
        }

        public void EndInit()
        {
        }

        public void Navigate(string URL)
        {
            AbandonPending();
            DWebBrowserEvents2_BeforeNavigate2Event before = new DWebBrowserEvents2_BeforeNavigate2Event(this, URL, 0, "", null, "", false);
            if (BeforeNavigate2 != null) BeforeNavigate2(this, before);
            if (before.cancel || IsDisposed) return;
            if (URL.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase)) return;
            int generation = ++mGeneration;
            if (URL.StartsWith("about:", StringComparison.OrdinalIgnoreCase))
            {
                Show(generation, URL, URL, "");
                return;
            }
            mReadyState = tagREADYSTATE.READYSTATE_LOADING;
            SynchronizationContext context = SynchronizationContext.Current;
            ThreadPool.QueueUserWorkItem(delegate
            {
                string finalUrl = URL;
                string html = "";
                int status = Fetch(generation, URL, ref finalUrl, ref html);
                Action done = () => Arrived(generation, URL, finalUrl, status, html);
                if (IsHandleCreated && !IsDisposed)
                {
                    try
                    {
                        BeginInvoke(done);
                        return;
                    }
                    catch (InvalidOperationException)
                    {
                        return;
                    }
                }
                if (context != null) context.Post(delegate { done(); }, null);
                else done();
            });
        }

        /// <summary>Abandons the request in progress and a pending refresh; the shown page stays.</summary>
        public void Stop()
        {
            AbandonPending();
            mGeneration++;
            if (mReadyState != tagREADYSTATE.READYSTATE_UNINITIALIZED) mReadyState = tagREADYSTATE.READYSTATE_COMPLETE;
        }

        /// <summary>Follows a link of the shown page as a click would.</summary>
        public void FollowLink(HtmlLink link)
        {
            if (link.OpensNewWindow)
            {
                DWebBrowserEvents2_NewWindow3Event e = new DWebBrowserEvents2_NewWindow3Event(null, false, 0, mLocationURL, link.Url);
                if (NewWindow3 != null) NewWindow3(this, e);
                if (e.cancel || IsDisposed) return;
            }
            Navigate(link.Url);
        }

        /// <summary>Print and print preview are supported, and enabled while a page is shown.</summary>
        public OLECMDF QueryStatusWB(OLECMDID cmdID)
        {
            if (cmdID != OLECMDID.OLECMDID_PRINT && cmdID != OLECMDID.OLECMDID_PRINTPREVIEW) return 0;
            if (mDocument == null) return 0;
            return OLECMDF.OLECMDF_SUPPORTED | OLECMDF.OLECMDF_ENABLED;
        }

        public void ExecWB(OLECMDID cmdID, OLECMDEXECOPT cmdexecopt)
        {
            object none = null;
            ExecWB(cmdID, cmdexecopt, ref none, ref none);
        }

        /// <summary>
        /// OLECMDID_PRINT prints the shown text, after the print dialog unless the option is
        /// OLECMDEXECOPT_DONTPROMPTUSER; OLECMDID_PRINTPREVIEW shows it in the print preview.
        /// </summary>
        public void ExecWB(OLECMDID cmdID, OLECMDEXECOPT cmdexecopt, ref object pvaIn, ref object pvaOut)
        {
            switch (cmdID)
            {
                case OLECMDID.OLECMDID_PRINT:
                    using (PrintDocument document = PrintDocumentOfText())
                    {
                        if (cmdexecopt != OLECMDEXECOPT.OLECMDEXECOPT_DONTPROMPTUSER)
                        {
                            using (PrintDialog dialog = new PrintDialog { Document = document, UseEXDialog = true })
                            {
                                if (dialog.ShowDialog(FindForm()) != DialogResult.OK) return;
                            }
                        }
                        document.Print();
                    }
                    break;
                case OLECMDID.OLECMDID_PRINTPREVIEW:
                    using (PrintDocument document = PrintDocumentOfText())
                    using (PrintPreviewDialog preview = new PrintPreviewDialog { Document = document })
                    {
                        preview.ShowDialog(FindForm());
                    }
                    break;
                default:
                    throw new COMException("Command not supported", OLECMDERR_E_NOTSUPPORTED);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                AbandonPending();
                mRefreshTimer.Dispose();
            }
            base.Dispose(disposing);
        }

        private void AbandonPending()
        {
            mRefreshTimer.Stop();
            mRefreshUrl = null;
            HttpWebRequest request = mRequest;
            mRequest = null;
            if (request != null) request.Abort();
        }

        private void FollowSelectedLink()
        {
            HtmlLink link = mLinks.SelectedItem as HtmlLink;
            if (link != null) FollowLink(link);
        }

        /// <summary>Gets the page; answers the HTTP status, or an INET_E_ code when there is none.</summary>
        private int Fetch(int generation, string url, ref string finalUrl, ref string html)
        {
            Uri uri;
            if (!Uri.TryCreate(url, UriKind.Absolute, out uri) || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps) || uri.Host.Length == 0)
                return INET_E_INVALID_URL;
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(uri);
            // The browser keeps its own connections, apart from the program's (as wininet does).
            request.ConnectionGroupName = "AxWebBrowser";
            request.UserAgent = UserAgent;
            string cookies = Cookies(url);
            if (cookies.Length > 0) request.Headers[HttpRequestHeader.Cookie] = cookies;
            if (generation == mGeneration) mRequest = request;
            try
            {
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                {
                    finalUrl = response.ResponseUri.ToString();
                    html = Read(response);
                    return (int)response.StatusCode;
                }
            }
            catch (WebException ex)
            {
                HttpWebResponse response = ex.Response as HttpWebResponse;
                if (response != null)
                {
                    using (response) html = Read(response);
                    return (int)response.StatusCode;
                }
                switch (ex.Status)
                {
                    case WebExceptionStatus.NameResolutionFailure: return INET_E_RESOURCE_NOT_FOUND;
                    case WebExceptionStatus.ConnectFailure: return INET_E_CANNOT_CONNECT;
                    case WebExceptionStatus.Timeout: return INET_E_CONNECTION_TIMEOUT;
                    default: return INET_E_DOWNLOAD_FAILURE;
                }
            }
            catch (Exception)
            {
                return INET_E_DOWNLOAD_FAILURE;
            }
        }

        private static string Read(HttpWebResponse response)
        {
            Encoding encoding = Encoding.UTF8;
            try
            {
                if (!string.IsNullOrEmpty(response.CharacterSet)) encoding = Encoding.GetEncoding(response.CharacterSet);
            }
            catch (ArgumentException)
            {
            }
            using (StreamReader reader = new StreamReader(response.GetResponseStream(), encoding))
                return reader.ReadToEnd();
        }

        /// <summary>On the control's thread: raises the error, or shows the page that arrived.</summary>
        private void Arrived(int generation, string url, string finalUrl, int status, string html)
        {
            if (generation != mGeneration || IsDisposed) return;
            mRequest = null;
            if (status >= 400 || status < 0)
            {
                mReadyState = tagREADYSTATE.READYSTATE_COMPLETE;
                DWebBrowserEvents2_NavigateErrorEvent e = new DWebBrowserEvents2_NavigateErrorEvent(this, url, "", status, false);
                if (NavigateError != null) NavigateError(this, e);
                if (e.cancel || generation != mGeneration || IsDisposed) return;
                html = "<html><head><title>" + WebUtility.HtmlEncode(url) + "</title></head><body><p>The page cannot be displayed (" +
                       status + "): " + WebUtility.HtmlEncode(url) + "</p>" + html + "</body></html>";
            }
            Show(generation, url, finalUrl, html);
        }

        private void Show(int generation, string url, string finalUrl, string html)
        {
            mDocument = new HTMLDocument(finalUrl, html, ShowDocument);
            mLocationURL = finalUrl;
            mReadyState = tagREADYSTATE.READYSTATE_INTERACTIVE;
            ShowDocument(mDocument);
            mLocationName = mPage.Title.Length > 0 ? mPage.Title : finalUrl;
            if (NavigateComplete2 != null) NavigateComplete2(this, new DWebBrowserEvents2_NavigateComplete2Event(this, url));
            if (generation != mGeneration || IsDisposed) return;
            mReadyState = tagREADYSTATE.READYSTATE_COMPLETE;
            if (DocumentComplete != null) DocumentComplete(this, new DWebBrowserEvents2_DocumentCompleteEvent(this, url));
            if (generation != mGeneration || IsDisposed || mPage.RefreshUrl == null) return;
            mRefreshUrl = mPage.RefreshUrl;
            mRefreshTimer.Interval = Math.Max(1, mPage.RefreshSeconds * 1000);
            mRefreshTimer.Start();
        }

        private void ShowDocument(HTMLDocument document)
        {
            if (document != mDocument) return;
            mPage = HtmlPage.Parse(document.Html, document.Url);
            mText.Text = mPage.Text;
            mLinks.Items.Clear();
            foreach (HtmlLink link in mPage.Links) mLinks.Items.Add(link);
            mLinks.Visible = mPage.Links.Count > 0;
        }

        private PrintDocument PrintDocumentOfText()
        {
            string[] lines = mText.Lines;
            int next = 0;
            PrintDocument document = new PrintDocument { DocumentName = mLocationName };
            document.BeginPrint += (s, e) => next = 0;
            document.PrintPage += (s, e) =>
            {
                using (Font font = new Font(FontFamily.GenericMonospace, 9f))
                {
                    float lineHeight = font.GetHeight(e.Graphics);
                    float y = e.MarginBounds.Top;
                    StringFormat format = new StringFormat();
                    format.SetTabStops(0, new float[] { 80 });
                    while (next < lines.Length && y + lineHeight <= e.MarginBounds.Bottom)
                    {
                        e.Graphics.DrawString(lines[next], font, Brushes.Black, e.MarginBounds.Left, y, format);
                        y += lineHeight;
                        next++;
                    }
                }
                e.HasMorePages = next < lines.Length;
            };
            return document;
        }

        /// <summary>The cookies the program set for the address through wininet ("" without any).</summary>
        private static string Cookies(string url)
        {
            try
            {
                int size = 4096;
                StringBuilder data = new StringBuilder(size);
                if (InternetGetCookie(url, null, data, ref size)) return data.ToString();
            }
            catch (DllNotFoundException)
            {
            }
            catch (EntryPointNotFoundException)
            {
            }
            return "";
        }

        [DllImport("wininet.dll", CharSet = CharSet.Ansi, SetLastError = true)]
        private static extern bool InternetGetCookie(string lpszUrl, string lpszCookieName, StringBuilder lpszCookieData, ref int lpdwSize);
    }
}
