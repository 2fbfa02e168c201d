// Stand-in for the Windows COM library mshtml (the HTML document object model): only the members the help viewer calls.
// It works on the HTML text written to it: the title, the body's text as innerText shows it, and finding text in it
// and pasting HTML over what was found.
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

namespace mshtml
{
    public interface IHTMLDocument2
    {
        void write(params object[] psarray);
        void close();
        string title { get; }
        IHTMLElement body { get; }
    }

    public interface IHTMLElement
    {
        string innerText { get; }
    }

    public interface IHTMLBodyElement
    {
        IHTMLTxtRange createTextRange();
    }

    public interface IHTMLTxtRange
    {
        string text { get; }
        bool findText(string String, int count, int Flags);
        void pasteHTML(string html);
        void collapse(bool Start);
    }

    public class HTMLDocumentClass : IHTMLDocument2
    {
        internal StringBuilder html = new StringBuilder();

        public void write(params object[] psarray)
        {
            foreach (object item in psarray)
                html.Append(item);
        }

        /// <summary>
        /// Does nothing in this stub. MSHTML's close ends the write stream and renders what was
        /// written, whereas here every reader parses the stored HTML text directly.
        /// </summary>
        public void close()
        {
        }

        public string title
        {
            get
            {
                Match m = Regex.Match(html.ToString(), "<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                return m.Success ? WebUtility.HtmlDecode(m.Groups[1].Value).Trim() : "";
            }
        }

        public IHTMLElement body
        {
            get { return new HTMLBody(this); }
        }

        /// <summary>
        /// MSHTML's innerText gives line breaks for tags such as br and p. This stub gives a single
        /// space for each tag in this list instead.
        /// </summary>
        static readonly string[] BlockTags = { "br", "p", "div", "li", "ul", "ol", "tr", "td", "table", "h1", "h2", "h3", "h4", "h5", "h6" };

        // The body's text, with whitespace runs made one space and block tags made a space;
        // from[i] and to[i] are where the text's character i starts and ends in the HTML.
        internal string Text(out List<int> from, out List<int> to, out int bodyStart)
        {
            string h = html.ToString();
            Match open = Regex.Match(h, "<body[^>]*>", RegexOptions.IgnoreCase);
            int headEnd = h.IndexOf("</head>", StringComparison.OrdinalIgnoreCase);
            bodyStart = open.Success ? open.Index + open.Length : headEnd < 0 ? 0 : headEnd + 7;
            int stop = h.IndexOf("</body", bodyStart, StringComparison.OrdinalIgnoreCase);
            stop = stop < 0 ? h.Length : stop;
            StringBuilder text = new StringBuilder();
            from = new List<int>();
            to = new List<int>();
            for (int i = bodyStart, next; i < stop; i = next)
            {
                char c = h[i];
                next = i + 1;
                if (c == '<')
                {
                    int close = h.IndexOf('>', i);
                    next = close < 0 ? stop : close + 1;
                    string name = Regex.Match(h.Substring(i + 1, next - i - 1), @"^\w+").Value.ToLowerInvariant();
                    if (name == "script" || name == "style" || name == "title")
                    {
                        int end = h.IndexOf("</" + name, next, StringComparison.OrdinalIgnoreCase);
                        close = end < 0 ? -1 : h.IndexOf('>', end);
                        next = close < 0 ? stop : close + 1;
                    }
                    if (Array.IndexOf(BlockTags, name) < 0)
                        continue;
                    c = ' ';
                }
                else if (c == '&')
                {
                    int semi = h.IndexOf(';', i);
                    if (semi > i && semi - i < 10)
                    {
                        string decoded = WebUtility.HtmlDecode(h.Substring(i, semi - i + 1));
                        if (decoded.Length == 1)
                        {
                            c = decoded[0];
                            next = semi + 1;
                        }
                    }
                }
                if (char.IsWhiteSpace(c))
                {
                    if (text.Length == 0 || text[text.Length - 1] == ' ')
                        continue;
                    c = ' ';
                }
                text.Append(c);
                from.Add(i);
                to.Add(next);
            }
            if (text.Length > 0 && text[text.Length - 1] == ' ')
            {
                text.Length--;
                from.RemoveAt(from.Count - 1);
                to.RemoveAt(to.Count - 1);
            }
            return text.ToString();
        }
    }

    class HTMLBody : IHTMLElement, IHTMLBodyElement
    {
        HTMLDocumentClass document;

        public HTMLBody(HTMLDocumentClass document)
        {
            this.document = document;
        }

        public string innerText
        {
            get
            {
                List<int> from, to;
                int bodyStart;
                return document.Text(out from, out to, out bodyStart);
            }
        }

        public IHTMLTxtRange createTextRange()
        {
            return new HTMLTxtRange(document, 0, innerText.Length);
        }
    }

    class HTMLTxtRange : IHTMLTxtRange
    {
        HTMLDocumentClass document;
        int start, end;

        public HTMLTxtRange(HTMLDocumentClass document, int start, int end)
        {
            this.document = document;
            this.start = start;
            this.end = end;
        }

        public string text
        {
            get { return Text().Substring(start, end - start); }
        }

        string Text()
        {
            List<int> from, to;
            int bodyStart;
            return document.Text(out from, out to, out bodyStart);
        }

        static bool IsWordChar(string s, int i)
        {
            return i >= 0 && i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] == '_');
        }

        // Searches forward from the range's start (to the end of the text when the range is collapsed);
        // Flags: 2 whole word, 4 match case. On success the range holds the text found.
        public bool findText(string String, int count, int Flags)
        {
            // The count argument is ignored. MSHTML uses it to set the direction and the number of
            // characters to search, so this stub can only search forward.
            string s = Text();
            int limit = start == end ? s.Length : end;
            StringComparison comparison = (Flags & 4) != 0 ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            for (int i = s.IndexOf(String, start, comparison); i >= 0 && i + String.Length <= limit; i = s.IndexOf(String, i + 1, comparison))
            {
                if ((Flags & 2) != 0 && (IsWordChar(s, i - 1) || IsWordChar(s, i + String.Length)))
                    continue;
                start = i;
                end = i + String.Length;
                return true;
            }
            return false;
        }

        // Puts the HTML in place of the range's text; the range then stands collapsed after it.
        public void pasteHTML(string html)
        {
            List<int> from, to;
            int bodyStart;
            document.Text(out from, out to, out bodyStart);
            int at = start < from.Count ? from[start] : to.Count > 0 ? to[to.Count - 1] : bodyStart;
            int stop = end > start ? to[end - 1] : at;
            document.html.Remove(at, stop - at).Insert(at, html);
            document.Text(out from, out to, out bodyStart);
            int after = from.FindIndex(i => i >= at + html.Length);
            start = end = after < 0 ? from.Count : after;
        }

        public void collapse(bool Start)
        {
            if (Start)
                end = start;
            else
                start = end;
        }
    }
}
