/*
 * Tests HtmlConvert.ExtractPlainText through two helpers. Text calls the short overload and
 * returns only the extracted text. ReadAsForm round-trips encoded bytes through a temporary file
 * read with Encoding.Default, which gives the method the same mis-decoded string the form would
 * pass it. The charset tests then check that the meta charset is found, its code page is reported,
 * and the text is decoded again correctly. Other tests cover block layout, entities, quotes,
 * hidden content and comments.
 */
using System.IO;
using System.Text;
using cyraTec;
using Xunit;

public class HtmlConvertTests
{
    /// <summary>
    /// The {0} placeholder takes the charset name; stHtml embeds this text and is filled in later
    /// with string.Format.
    /// </summary>
    const string Meta = "<meta http-equiv=\"Content-Type\" content=\"text/html; charset={0}\">";

    // Write the bytes to a file and read it back as frmMain does.
    static string ReadAsForm(byte[] bytes)
    {
        // GetTempFileName creates the file, and the finally block deletes it even if the write or
        // read throws.
        string stPath = Path.GetTempFileName();
        try
        {
            File.WriteAllBytes(stPath, bytes);
            using (StreamReader reader = new StreamReader(stPath, Encoding.Default))
                return reader.ReadToEnd();
        }
        finally
        {
            File.Delete(stPath);
        }
    }

    static string Text(string stHtml)
    {
        string stText;
        HtmlConvert.ExtractPlainText(stHtml, out stText);
        return stText;
    }

    [Fact]
    public void ConvertsHtmlToPlainText()
    {
        string stHtml = "<html><head><title>Title</title><style>p{color:red}</style><script>var x=1;</script></head>"
            + "<body><!-- comment --><h1>Head</h1><p>One &amp; two</p><p>Line<br>break</p>"
            + "<ul><li>A</li><li>B</li></ul><table><tr><td>x</td><td>y</td></tr></table><pre>a  b\nc</pre></body></html>";

        // Title, style, script and comment contents are dropped. Block elements are split by blank
        // lines, list items get " - ", table cells are joined by a tab, and pre keeps its double
        // space.
        Assert.Equal("  \r\nHead\r\n\r\nOne & two\r\n\r\nLine\r\nbreak\r\n\r\n - A\r\n - B\r\n\r\nx\ty\r\na  b\r\nc", Text(stHtml));
    }

    [Fact]
    public void FindsCharsetAndRecodesByItsCodePage()
    {
        string stHtml = "<html><head>" + Meta + "</head><body><p>Gr\u00fc\u00dfe</p></body></html>";
        string stText, stCharset;
        int nCodePage;

        // Code page 28591 is ISO-8859-1, yet the expected reported code page is 1252.
        string stLatin1 = ReadAsForm(Encoding.GetEncoding(28591).GetBytes(string.Format(stHtml, "iso-8859-1")));
        Assert.True(HtmlConvert.ExtractPlainText(stLatin1, out stText, true, out stCharset, out nCodePage));
        Assert.Equal("Gr\u00fc\u00dfe", stText.Trim());
        Assert.Equal("iso-8859-1", stCharset);
        Assert.Equal(1252, nCodePage);

        string stUtf8 = ReadAsForm(new UTF8Encoding(false).GetBytes(string.Format(stHtml, "UTF-8")));
        Assert.True(HtmlConvert.ExtractPlainText(stUtf8, out stText, true, out stCharset, out nCodePage));
        Assert.Equal("Gr\u00fc\u00dfe", stText.Trim());
        Assert.Equal("utf-8", stCharset);
        Assert.Equal(65001, nCodePage);

        string stKorean = ReadAsForm(Encoding.GetEncoding(51949).GetBytes(string.Format(stHtml, "euc-kr").Replace("Gr\u00fc\u00dfe", "\ud55c\uad6d\uc5b4")));
        Assert.True(HtmlConvert.ExtractPlainText(stKorean, out stText, true, out stCharset, out nCodePage));
        Assert.Equal("\ud55c\uad6d\uc5b4", stText.Trim());

        // With no meta tag, the charset comes back empty and the code page is 1252.
        Assert.True(HtmlConvert.ExtractPlainText("<p>plain</p>", out stText, true, out stCharset, out nCodePage));
        Assert.Equal("", stCharset);
        Assert.Equal(1252, nCodePage);

        // An unknown charset is what makes the form warn that the code page is not available.
        Assert.False(HtmlConvert.ExtractPlainText(string.Format(Meta, "x-unknown") + "<p>plain</p>", out stText, true, out stCharset, out nCodePage));
        // The call fails, but the charset name is still returned, the code page is 0, and the text
        // is extracted anyway.
        Assert.Equal("x-unknown", stCharset);
        Assert.Equal(0, nCodePage);
        Assert.Equal("plain", stText.Trim());
    }

    [Fact]
    public void PrefersAsciiQuotesOnlyWhenAsked()
    {
        string stText;
        // The third argument true maps the curly quote entities 8220 and 8221 to ASCII double
        // quotes.
        HtmlConvert.ExtractPlainText("&#8220;q&#8221;", out stText, true);
        Assert.Equal("\"q\"", stText);
        HtmlConvert.ExtractPlainText("&#8220;q&#8221;", out stText, false);
        Assert.Equal("\u201cq\u201d", stText);
    }

    [Fact]
    public void DropsHiddenSpansSoftHyphensAndComments()
    {
        Assert.Equal("ab", Text("<p>a<span style=\"display: none\">hidden</span>b</p>").Trim());
        // Both the &shy; entity and a literal U+00AD character are removed.
        Assert.Equal("xyz", Text("x&shy;y\u00adz"));
        Assert.Equal("ac", Text("<p>a<!-- <b>hidden</b> -->c</p>").Trim());
        // "<!-" alone does not open a comment: the tag is unknown and left out.
        Assert.Equal("ac", Text("<p>a<!-b>c</p>").Trim());
    }

    [Fact]
    public void KeepsUnknownEntitiesAndTrimsLeadingLineBreaks()
    {
        Assert.Equal("a &foo; b", Text("a &foo; b"));
        // Three leading br tags leave four spaces and a single line break before the text.
        Assert.Equal("    \r\ntext", Text("<br><br><br>text"));
    }
}
