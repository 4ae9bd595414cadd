// Part of the stand-in for the Internet Explorer control (AxSHDocVw): reads what the control
// needs from a page's HTML: its title, its text, its links and a meta refresh.
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace AxSHDocVw
{
    /// <summary>A link of the shown page: its text, its address and the window it targets.</summary>
    public class HtmlLink
    {
        public string Text;
        public string Url;
        public string Target;

        /// <summary>True for a link that opens a new window: a target other than _self, _parent and _top.</summary>
        public bool OpensNewWindow
        {
            get
            {
                if (string.IsNullOrEmpty(Target)) return false;
                string t = Target.ToLowerInvariant();
                return t != "_self" && t != "_parent" && t != "_top";
            }
        }

        public override string ToString()
        {
            return (OpensNewWindow ? "[new window] " : "") + Text + "  <" + Url + ">";
        }
    }

    /// <summary>The parts of a page's HTML the control shows and follows.</summary>
    public class HtmlPage
    {
        private const RegexOptions Opts = RegexOptions.IgnoreCase | RegexOptions.Singleline;

        public string Title = "";
        public string Text = "";
        public readonly List<HtmlLink> Links = new List<HtmlLink>();
        /// <summary>The address a meta refresh sends to, after RefreshSeconds; Nothing without one.</summary>
        public string RefreshUrl;
        public int RefreshSeconds;

        public static HtmlPage Parse(string html, string baseUrl)
        {
            HtmlPage page = new HtmlPage();
            html = html ?? "";
            Match title = Regex.Match(html, "<title[^>]*>(.*?)</title>", Opts);
            if (title.Success) page.Title = Decode(Regex.Replace(title.Groups[1].Value, "<[^>]*>", "")).Trim();

            foreach (Match a in Regex.Matches(html, "<a\\b([^>]*)>(.*?)</a>", Opts))
            {
                string href = Attribute(a.Groups[1].Value, "href");
                if (href == null) continue;
                page.Links.Add(new HtmlLink
                {
                    Url = Resolve(baseUrl, Decode(href)),
                    Target = Attribute(a.Groups[1].Value, "target"),
                    Text = Collapse(Decode(Regex.Replace(a.Groups[2].Value, "<[^>]*>", "")))
                });
            }

            foreach (Match meta in Regex.Matches(html, "<meta\\b([^>]*)>", Opts))
            {
                if (!string.Equals(Attribute(meta.Groups[1].Value, "http-equiv"), "refresh", StringComparison.OrdinalIgnoreCase)) continue;
                Match content = Regex.Match(Decode(Attribute(meta.Groups[1].Value, "content") ?? ""), "^\\s*(\\d+)\\s*(?:[;,]\\s*url\\s*=\\s*['\"]?([^'\"]*))?", Opts);
                if (!content.Success) continue;
                page.RefreshSeconds = int.Parse(content.Groups[1].Value);
                page.RefreshUrl = Resolve(baseUrl, content.Groups[2].Success ? content.Groups[2].Value.Trim() : baseUrl);
                break;
            }

            page.Text = ToText(html);
            return page;
        }

        /// <summary>The page's text: blocks and rows on their own lines, cells split by tabs, no scripts or styles.</summary>
        public static string ToText(string html)
        {
            string s = Regex.Replace(html ?? "", "<(script|style|head|title)\\b.*?</\\1\\s*>", "", Opts);
            s = Regex.Replace(s, "<!--.*?-->", "", Opts);
            s = Regex.Replace(s, "\\s+", " ");
            s = Regex.Replace(s, "<br\\b[^>]*>", "\n", Opts);
            s = Regex.Replace(s, "</?(p|div|tr|table|h[1-6]|li|ul|ol|form|hr|pre|blockquote)\\b[^>]*>", "\n", Opts);
            s = Regex.Replace(s, "</t[dh]\\s*>", "\t", Opts);
            s = Regex.Replace(s, "<[^>]*>", "");
            s = Decode(s);
            StringBuilder text = new StringBuilder();
            foreach (string line in s.Split('\n'))
            {
                string l = line.Trim(' ').TrimEnd('\t');
                if (l.Length > 0) text.Append(l).Append("\r\n");
            }
            return text.ToString();
        }

        private static string Attribute(string attributes, string name)
        {
            Match m = Regex.Match(attributes, "\\b" + Regex.Escape(name) + "\\s*=\\s*(?:\"([^\"]*)\"|'([^']*)'|([^\\s>]+))", Opts);
            if (!m.Success) return null;
            return m.Groups[1].Success ? m.Groups[1].Value : m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value;
        }

        private static string Decode(string s)
        {
            return WebUtility.HtmlDecode(s).Replace('\u00a0', ' ');
        }

        private static string Collapse(string s)
        {
            return Regex.Replace(s, "\\s+", " ").Trim();
        }

        /// <summary>The link's address against the page's: a javascript: or absolute address stays as it is.</summary>
        public static string Resolve(string baseUrl, string href)
        {
            if (href.StartsWith("javascript:", StringComparison.OrdinalIgnoreCase)) return href;
            Uri baseUri;
            Uri result;
            if (Uri.TryCreate(baseUrl, UriKind.Absolute, out baseUri) && baseUri.Scheme.StartsWith("http") && Uri.TryCreate(baseUri, href, out result))
                return result.ToString();
            return href;
        }
    }
}
