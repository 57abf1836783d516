/*
 * Converts an HTML string into plain text, using line breaks, tabs and bullets in place of block,
 * table and list structure. ExtractPlainText first reads the charset from a Content-Type meta tag
 * and maps it to a code page, which may cause the string to be decoded again. It then walks the
 * input one character at a time with the LPCTSTR and LPTSTR index structs, collapsing whitespace,
 * decoding entities and passing each tag to ProcessTag. ProcessTag classifies the tag through the
 * Tags table and writes newlines, tabs or bullets into the shared output buffer; for script,
 * style, title and similar tags it jumps over their content. These decisions depend on
 * thread-static state (last tag, inside a cell, inside a list item, preformatted mode), which
 * every full ExtractPlainText call resets before scanning.
 */
using System;
using System.Text;
using System.Globalization;

namespace cyraTec
{
    /// <summary>
    /// Holds only static members and lookup tables; all conversion goes through the static
    /// ExtractPlainText overloads.
    /// </summary>
    public class HtmlConvert
    {

        /// <summary>
        /// Named entity table searched linearly by EntityToChar. Names are compared exactly and
        /// case-sensitively, so "Auml" and "auml" give different characters. Both "hyphen" and
        /// "minus" produce a plain '-'.
        /// </summary>
        static Map_Entity[] Entities=new Map_Entity[]
        {
            new Map_Entity("nbsp",'\u00A0'),
            new Map_Entity("quot",'"'),
            new Map_Entity("amp",'&'),
            new Map_Entity("lt",'<'),
            new Map_Entity("gt",'>'),

            new Map_Entity("auml",'ä'),
            new Map_Entity("ouml",'ö'),
            new Map_Entity("uuml",'ü'),
            new Map_Entity("Auml",'Ä'),
            new Map_Entity("Ouml",'Ö'),
            new Map_Entity("Uuml",'Ü'),
            new Map_Entity("szlig",'ß'),
            new Map_Entity("sect",'§'),
            new Map_Entity("copy",'©'),
            new Map_Entity("reg",'®'),
            new Map_Entity("laquo",'«'),
            new Map_Entity("raquo",'»'),
            new Map_Entity("plusmn",'±'),
            new Map_Entity("micro",'µ'),
            new Map_Entity("para",'¶'),
            new Map_Entity("iquest",'¿'),
            new Map_Entity("divide",'÷'),
            new Map_Entity("pound",'£'),
            new Map_Entity("cent",'¢'),
            new Map_Entity("yen",'¥'),
            new Map_Entity("euro",'€'),
            new Map_Entity("iexcl",'¡'),
            new Map_Entity("curren",'¤'),
            new Map_Entity("brvbar",'¦'),
            new Map_Entity("uml",'¨'),
            new Map_Entity("ordf",'ª'),
            new Map_Entity("not",'¬'),
            new Map_Entity("shy",'\u00AD'),
            new Map_Entity("macr",'¯'),
            new Map_Entity("deg",'°'),
            new Map_Entity("sup2",'²'),
            new Map_Entity("sup3",'³'),
            new Map_Entity("acute",'´'),
            new Map_Entity("middot",'·'),
            new Map_Entity("cedil",'¸'),
            new Map_Entity("sup1",'¹'),
            new Map_Entity("ordm",'º'),
            new Map_Entity("frac14",'¼'),
            new Map_Entity("frac12",'½'),
            new Map_Entity("frac34",'¾'),
            new Map_Entity("Agrave",'À'),
            new Map_Entity("Aacute",'Á'),
            new Map_Entity("Acirc",'Â'),
            new Map_Entity("Atilde",'Ã'),
            new Map_Entity("Aring",'Å'),
            new Map_Entity("AElig",'Æ'),
            new Map_Entity("Ccedil",'Ç'),
            new Map_Entity("Egrave",'È'),
            new Map_Entity("Eacute",'É'),
            new Map_Entity("Ecirc",'Ê'),
            new Map_Entity("Euml",'Ë'),
            new Map_Entity("Igrave",'Ì'),
            new Map_Entity("Iacute",'Í'),
            new Map_Entity("Icirc",'Î'),
            new Map_Entity("Iuml",'Ï'),
            new Map_Entity("ETH",'Ð'),
            new Map_Entity("Ntilde",'Ñ'),
            new Map_Entity("Ograve",'Ò'),
            new Map_Entity("Oacute",'Ó'),
            new Map_Entity("Ocirc",'Ô'),
            new Map_Entity("Otilde",'Õ'),
            new Map_Entity("times",'×'),
            new Map_Entity("Oslash",'Ø'),
            new Map_Entity("Ugrave",'Ù'),
            new Map_Entity("Uacute",'Ú'),
            new Map_Entity("Ucirc",'Û'),
            new Map_Entity("Yacute",'Ý'),
            new Map_Entity("THORN",'Þ'),
            new Map_Entity("agrave",'à'),
            new Map_Entity("aacute",'á'),
            new Map_Entity("acirc",'â'),
            new Map_Entity("atilde",'ã'),
            new Map_Entity("aring",'å'),
            new Map_Entity("aelig",'æ'),
            new Map_Entity("ccedil",'ç'),
            new Map_Entity("egrave",'è'),
            new Map_Entity("eacute",'é'),
            new Map_Entity("ecirc",'ê'),
            new Map_Entity("euml",'ë'),
            new Map_Entity("igrave",'ì'),
            new Map_Entity("iacute",'í'),
            new Map_Entity("icirc",'î'),
            new Map_Entity("iuml",'ï'),
            new Map_Entity("eth",'ð'),
            new Map_Entity("ntilde",'ñ'),
            new Map_Entity("ograve",'ò'),
            new Map_Entity("oacute",'ó'),
            new Map_Entity("ocirc",'ô'),
            new Map_Entity("otilde",'õ'),
            new Map_Entity("oslash",'ø'),
            new Map_Entity("ugrave",'ù'),
            new Map_Entity("uacute",'ú'),
            new Map_Entity("ucirc",'û'),
            new Map_Entity("yacute",'ý'),
            new Map_Entity("thorn",'þ'),
            new Map_Entity("yuml",'ÿ'),
            new Map_Entity("apos",'\''),
            new Map_Entity("hyphen",'-'),
            new Map_Entity("minus",'-')
        };
        
        /// <summary>
        /// Tag codes produced by GetTag. A tag with separate handling for its opening and closing
        /// forms has an _S and _E pair. tgUnknown (0) means "ignore this tag", and it is also used
        /// as the end code for tags whose closing form should be ignored.
        /// </summary>
        internal enum TAGS
        {
            tgUnknown=0,
            tgBr,
            tgPara_S,
            tgPara_E,
            tgDiv_S,
            tgDiv_E,
            tgTable_S,
            tgTable_E,
            tgTr_S,
            tgTr_E,
            tgTd_S,
            tgTd_E,
            tgTh_S,
            tgTh_E,
            tgOl_S,
            tgOl_E,
            tgUl_S,
            tgUl_E,
            tgLi_S,
            tgLi_E,
            tgH_S,
            tgH_E,
            tgPre_S,
            tgPre_E,
            tgSpan_S,
            tgTitle_S,
            tgStyle_S,
            tgOption_S,
            tgXml_S,
            tgScript_S,
            tgIfFields_S,
            tgIfSupportLists_S,
        };

        /// <summary>
        /// Maps lower-case tag names to their start and end codes. GetTag returns the first entry
        /// whose name matches the whole tag name, so "p" does not match "pre". The headings h1 to
        /// h6 share a single pair of codes. Entries whose end code is tgUnknown, such as br and
        /// span, have closing tags that are dropped.
        /// </summary>
        static Map_Tags[] Tags=new Map_Tags[]
        {
            new Map_Tags("br",TAGS.tgBr,TAGS.tgUnknown),
            new Map_Tags("p", TAGS.tgPara_S, TAGS.tgPara_E ),
            new Map_Tags("table", TAGS.tgTable_S, TAGS.tgTable_E ),
            new Map_Tags("tr", TAGS.tgTr_S, TAGS.tgTr_E ),
            new Map_Tags("td", TAGS.tgTd_S, TAGS.tgTd_E ),
            new Map_Tags("th", TAGS.tgTh_S, TAGS.tgTh_E ),
            new Map_Tags("ol", TAGS.tgOl_S, TAGS.tgOl_E ),
            new Map_Tags("ul", TAGS.tgUl_S, TAGS.tgUl_E ),
            new Map_Tags("li", TAGS.tgLi_S, TAGS.tgLi_E ),
            new Map_Tags("div", TAGS.tgDiv_S, TAGS.tgDiv_E ),
            new Map_Tags("span", TAGS.tgSpan_S, TAGS.tgUnknown ),
            new Map_Tags("h1", TAGS.tgH_S, TAGS.tgH_E ),
            new Map_Tags("h2", TAGS.tgH_S, TAGS.tgH_E ),
            new Map_Tags("h3", TAGS.tgH_S, TAGS.tgH_E ),
            new Map_Tags("h4", TAGS.tgH_S, TAGS.tgH_E ),
            new Map_Tags("h5", TAGS.tgH_S, TAGS.tgH_E ),
            new Map_Tags("h6", TAGS.tgH_S, TAGS.tgH_E ),
            new Map_Tags("pre", TAGS.tgPre_S, TAGS.tgPre_E ),
            new Map_Tags("title",TAGS.tgTitle_S,TAGS.tgUnknown),
            new Map_Tags("style",TAGS.tgStyle_S,TAGS.tgUnknown),
            new Map_Tags("option",TAGS.tgOption_S,TAGS.tgUnknown),
            new Map_Tags("xml",TAGS.tgXml_S,TAGS.tgUnknown),
            new Map_Tags("script",TAGS.tgScript_S,TAGS.tgUnknown),
            new Map_Tags("!--[if supportfields]",TAGS.tgIfFields_S,TAGS.tgUnknown),
            new Map_Tags("![if !supportlists]",TAGS.tgIfSupportLists_S,TAGS.tgUnknown)
        };
        
        /// <summary>
        /// Charset names in lower case, compared exactly against the lower-cased meta charset.
        /// Several names, including "us-ascii" and "iso-8859-1", are mapped to code page 1252.
        /// </summary>
        static Map_Codepage[] Codepages=new Map_Codepage[]
        {
            new Map_Codepage("us-ascii",1252),
            new Map_Codepage("windows-1250",1250),
            new Map_Codepage("windows-1251",1251),
            new Map_Codepage("windows-1252",1252),
            new Map_Codepage("windows-1253",1253),
            new Map_Codepage("windows-1254",1254),
            new Map_Codepage("windows-1255",1255),
            new Map_Codepage("windows-1256",1256),
            new Map_Codepage("windows-1257",1257),
            new Map_Codepage("windows-1258",1258),
            new Map_Codepage("iso-8859-1",1252),
            new Map_Codepage("iso-8859-2",28592),
            new Map_Codepage("iso-8859-3",28593),
            new Map_Codepage("iso-8859-4",28594),
            new Map_Codepage("iso-8859-5",28595),
            new Map_Codepage("iso-8859-6",28596),
            new Map_Codepage("iso-8859-7",28597),
            new Map_Codepage("iso-8859-8",28598),
            new Map_Codepage("iso-8859-9",28599),
            new Map_Codepage("iso-8859-15",28605),
            new Map_Codepage("utf-7",65000),
            new Map_Codepage("utf-8",65001),
            new Map_Codepage("utf-16",1200),
            new Map_Codepage("unicodefffe",1201),
            new Map_Codepage("windows-874",874),
            new Map_Codepage("shift_jis",932),
            new Map_Codepage("iso-2022-jp",50220),
            new Map_Codepage("gb2312",936),
            new Map_Codepage("ks_c_5601-1987",949),
            new Map_Codepage("big5",950),
            new Map_Codepage("ibm037",37),
            new Map_Codepage("ibm437",437),
            new Map_Codepage("ibm500",500),
            new Map_Codepage("ibm720",720),
            new Map_Codepage("ibm737",737),
            new Map_Codepage("ibm775",775),
            new Map_Codepage("ibm850",850),
            new Map_Codepage("ibm852",852),
            new Map_Codepage("ibm855",855),
            new Map_Codepage("ibm857",857),
            new Map_Codepage("ibm858",858),
            new Map_Codepage("ibm860",860),
            new Map_Codepage("ibm861",861),
            new Map_Codepage("ibm862",862),
            new Map_Codepage("ibm863",863),
            new Map_Codepage("ibm865",865),
            new Map_Codepage("cp866",866),
            new Map_Codepage("macintosh",10000),
            new Map_Codepage("x-cp20261",20261),
            new Map_Codepage("x-cp50227",50227),
            new Map_Codepage("koi8-r",20866),
            new Map_Codepage("csiso2022jp",50221),
            new Map_Codepage("iso-2022-kr",50225),
            new Map_Codepage("euc-kr",51949),
            new Map_Codepage("euc-jp",51932),
            new Map_Codepage("euc-cn",51936),
            new Map_Codepage("hz-gb-2312",52936),
            new Map_Codepage("gb18030",54936)
        };

        #region global members

        /// <summary>
        /// Code of the last tag that GetTag recognised; unrecognised tags leave it unchanged. The
        /// table and tr cases read it to detect a table opened directly inside a cell and a row
        /// opened directly after its table.
        /// </summary>
        [ThreadStatic] static TAGS lastTag=TAGS.tgUnknown;
        /// <summary>
        /// Set by a td start and cleared by the listed end tags. While it is set, paragraph and div
        /// breaks and trailing-blank trimming are suppressed, so a cell's content stays on one
        /// line.
        /// </summary>
        [ThreadStatic] static bool bInTD=false;
        /// <summary>
        /// Set by an li start. It suppresses paragraph, heading and list breaks so that an item
        /// stays on its " - " line.
        /// </summary>
        [ThreadStatic] static bool bInLI=false;
        /// <summary>
        /// Toggled by pre start and end tags. While it is set, the main loop copies whitespace as
        /// it is and turns each line ending into "\r\n".
        /// </summary>
        [ThreadStatic] static bool bPre=false;

        #endregion

        #region exported functions
        /// <summary>
        /// Same as the full overload with bPreferASCII false; the detected charset and code page
        /// are discarded.
        /// </summary>
        public static bool ExtractPlainText(string stHtml,out string stText)
        {
            string stCharset;
            int nCodePage;
            return HtmlConvert.ExtractPlainText(stHtml,out stText,false,out stCharset,out nCodePage);
        }

        /// <summary>
        /// Same as the full overload, with the detected charset and code page discarded.
        /// </summary>
        public static bool ExtractPlainText(string stHtml,out string stText,bool bPreferASCII)
        {
            string stCharset;
            int nCodePage;
            return HtmlConvert.ExtractPlainText(stHtml,out stText,bPreferASCII,out stCharset,out nCodePage);
        }

        /// <summary>
        /// Returns true when the charset resolved to a known code page (a missing charset counts as
        /// 1252) and any recoding succeeded. An unknown charset returns false and leaves the string
        /// as given. The text is produced either way.
        /// </summary>
        public static bool ExtractPlainText(string stHtml,out string stText,bool bPreferASCII,out string stCharset,out int nCodePage)
        {

            // ExtractCharset returns "" when no Content-Type meta is found, and
            // GetCodepageFromName maps "" to 1252.
            stCharset=ExtractCharset(stHtml).ToLower();
            nCodePage=HtmlConvert.GetCodepageFromName(stCharset);
            bool isOK=nCodePage>0;
            // Recoding happens only when the declared page differs from the system default. The
            // string is turned back into bytes with the default encoding and then read again with
            // the declared one.
            if(nCodePage>0 && nCodePage!=Encoding.Default.CodePage)
            {
                try
                {
                    // Recode string
                    Encoding iso=Encoding.Default;
                    // If GetEncoding throws for an unsupported page, stHtml has not yet been
                    // reassigned, so conversion continues on the original text.
                    byte[] bytes=iso.GetBytes(stHtml);
                    iso=Encoding.GetEncoding(nCodePage);
                    stHtml=iso.GetString(bytes);
                }
                catch
                {
                    // ignore errors. Perhaps the extracted charset was not valud.
                    isOK=false;
                }
            }

            // Create target-buffer and pointers. A single source character can
            // expand to two (e.g. line breaks in PRE-mode), and a trailing
            // unterminated tag may add a few more.
            char[] szTgtBuf=new char[stHtml.Length*2+8];
            // szSrc reads the input. szTrg is the write position in szTgtBuf, and szTrgStart stays
            // at index 0 so that helper methods can look back over what has already been written.
            LPCTSTR szSrc=new LPCTSTR(stHtml);
            LPTSTR szTrg=new LPTSTR(szTgtBuf);
            LPTSTR szTrgStart=szTrg;

            // Init globals
            lastTag=TAGS.tgUnknown;
            // These must be reset on each call because they are thread-static and would otherwise
            // carry over from the previous conversion on the same thread.
            bInTD=false;
            bInLI=false;
            bPre=false;

            // Ends when DeRef returns '\0', which happens at the end of the string or at an
            // embedded NUL character.
            for(;szSrc.DeRef!=(char)0;szSrc++)
            {
                char c=szSrc.DeRef;
                // A '<' is treated as the start of a tag only when the next character is visible
                // and is not another '<'. Thus "a < b" and "<<" are copied as text.
                if(c=='<' && szSrc[1]>' ' && szSrc[1]!='<')
                {
                    // ProcessTag moves szSrc to the last character it consumed, and the loop's ++
                    // then steps past it.
                    ProcessTag(szTrgStart,ref szTrg,ref szSrc);
                    // SzSrc points to the closing '>' -> length 0
                }
                else
                {
                    if(!bPre)
                    {
                        // Outside PRE mode, each run of whitespace becomes at most one space, and
                        // whitespace is dropped at the start of the output or after a space or
                        // newline. Example: "a \r\n  b" becomes "a b".
                        if(c==' ' || c=='\r' || c=='\n' || c=='\t')
                        {
                            // szTrg[-1] is read only when szTrg is past the start, because ||
                            // short-circuits.
                            if(szTrg==szTrgStart || szTrg[-1]==' ' || szTrg[-1]=='\n')
                                // THis is a start of a line
                                continue;
                            else
                                c=' ';
                        }
                    }
                    else
                    {
                        // We are in PRE-mode, so copy lines as they are.
                        if(c=='\n')
                        {
                            szTrg.Append("\r\n");
                            continue;
                        }
                        else if (c=='\r')
                        {
                            // A CR followed by LF is skipped so that the LF writes the single
                            // "\r\n". A lone CR is written as "\r\n" on its own.
                            if(szSrc[1]=='\n')
                                continue;
                            else
                            {
                                szTrg.Append("\r\n");
                                continue;
                            }
                        }
                    }
                    // EntityToChar moves szSrc onto the ';' only when it decodes the entity.
                    // Otherwise it returns '&' and leaves szSrc in place, so the rest of the
                    // entity text is copied literally.
                    if(c=='&' && szSrc[1]>' ')
                    {
                        c=HtmlConvert.EntityToChar(ref szSrc,bPreferASCII);
                    }
                    // Ignore SOFT-HYPHEN.
                    if(c!='\u00AD')
                    {
                        // The soft hyphen is dropped both as a literal character and as the
                        // decoded result of &shy;.
                        szTrg.DeRef=c;
                        szTrg++;                        
                    }
                }
            }
            // The NUL terminator ends the FrontLineBreaks scan. It is not part of the result,
            // because the output length is taken from szTrg.mIdx.
            szTrg.DeRef=(char)0;
            
            // Cut off front line breaks
            LPTSTR szFirstNonSpace;
            // Leading line breaks are typically written by block tags at the start of the
            // document, since LeadingNewlines finds none before the beginning of the buffer.
            int nCRLF=FrontLineBreaks(szTrgStart,out szFirstNonSpace);
            // Everything before the last "\r\n" is overwritten with spaces, so a single leading
            // line break remains. Example: "\r\n\r\nHi" has nCRLF = 2. The pointer walks back from
            // 'H' (index 4) to the '\r' at index 2, then steps to index 1, and indexes 1 and 0
            // become spaces, giving "  \r\nHi".
            if(nCRLF>1)
            {   
                // Set dest-ptr before first '\r', so that scan will start at the
                // position where the first '\r' has been before.
                for(;szFirstNonSpace.DeRef!='\r';szFirstNonSpace--) ;
                // Steps to the character before that '\r', so the final "\r\n" itself is not
                // overwritten.
                szFirstNonSpace--;

                // Fill it
                for(;szFirstNonSpace>=szTrgStart;szFirstNonSpace--)
                    szFirstNonSpace.DeRef=' ';
            }

            // Write output
            stText=new string(szTgtBuf,0,szTrg.mIdx);
            // The buffer's contents do not affect the return value; only the charset and recoding
            // outcome do.
            return isOK;
        }

        /// <summary>
        /// Returns number of line breaks at beginning of szSrc (which may contain blanks)
        /// and stores the pointer of the first character that is neither '\r', '\n', ' ' or '\t' in
        /// szFirstNonSpace.
        /// </summary>
        static int FrontLineBreaks(LPTSTR szSrc,out LPTSTR szFirstNonSpace)
        {
            // Only '\n' is counted. '\r', space, no-break space and tab are passed over without
            // counting. Example: " \r\n\t\r\nX" returns 2 and points at 'X'.
            int nCRLF=0;
            for(;szSrc.DeRef!=(char)0;szSrc++)
            {
                // When a character outside these three blanks is found, the scan stops unless that
                // character is '\n', which is counted. The loop also stops at the NUL terminator,
                // in which case the pointer is left there.
                if(szSrc.DeRef!='\r' && szSrc.DeRef!=' ' && szSrc.DeRef!='\u00A0' && szSrc.DeRef!='\t')
                {
                    if(szSrc.DeRef!='\n')
                        break;
                    nCRLF++;
                }
            }
            // szSrc is a copy, so the caller's pointer is not moved.
            szFirstNonSpace=szSrc;
            return nCRLF;
        }

        #endregion
        #region tagprocessing
        /// <summary>
        /// On entry szTagStart points at '&lt;'. On exit it points at the tag's closing '&gt;', or
        /// at the last character of a closing string reached by JumpOver. Output goes through
        /// szTrg, and szTrgStart lets helpers look back over the text already written. The method
        /// reads and updates the thread-static state.
        /// </summary>
        static void ProcessTag(LPTSTR szTrgStart,ref LPTSTR szTrg,ref LPCTSTR szTagStart)
        {
            // Only the first 63 characters of the tag are kept, lower-cased. This is enough for
            // the name, but attributes beyond that point are not seen.
            char[] szText=new char[64];
            int nTextLen=0;
            // Steps past the '<' so that the name and the nesting count start at the first
            // character inside the tag.
            szTagStart++;
            
            // Special handling for Comments. They have to be ignored completely.
            if(szTagStart[0]=='!' && szTagStart[1]=='-' && szTagStart[2]=='-')
            {
                // When "-->" is found, the pointer lands on its final '>' and nothing is written.
                JumpOver(ref szTagStart,"-->");
                return;
            }

            // Find end of Tag
            int nTagLevel=1;
            while(szTagStart.DeRef!=(char)0)
            {
                if(szTagStart.DeRef=='<') nTagLevel++;
                if(szTagStart.DeRef=='>') nTagLevel--;
                if(nTagLevel==0) break;
                if(nTextLen<szText.GetLength(0)-1)
                    szText[nTextLen++]=char.ToLower(szTagStart.DeRef);
                szTagStart++;
            }
            
            // Convert Taginfo to string and get Tag-Code
            string szTag=new string(szText,0,nTextLen);
            // A pointer over the lower-cased copy, used for name matching and the span display
            // check.
            LPCTSTR szTxt=new LPCTSTR(szTag);
            TAGS tag=HtmlConvert.GetTag(szTxt);
            // Unknown tags and ignored closing tags write nothing and leave lastTag unchanged.
            if(tag==TAGS.tgUnknown)
                return;

            // Remove trailing blanks in front of the output of most tags.
            switch(tag)
            {
                // Inline and skipped tags keep the blanks before them, so "word <span>x" keeps its
                // space.
                case TAGS.tgSpan_S: case TAGS.tgStyle_S: case TAGS.tgOption_S: case TAGS.tgXml_S:
                case TAGS.tgIfFields_S: case TAGS.tgIfSupportLists_S:
                    break;
                default:
                    // Trailing blanks are kept inside a cell or list item, where block tags do not
                    // start a new line.
                    if(!(bInTD || bInLI))
                        HtmlConvert.SkipSpaces(szTrgStart,ref szTrg);
                    break;
            }

            switch(tag)
            {
                case TAGS.tgSpan_S:
                {
                    // Handles a display:none style with optional whitespace around the ':'.
                    // Example: for `<span style="display: none">x</span>`, the content is skipped
                    // up to the first "</span>", so "x" does not appear.
                    LPCTSTR szLook=_tcsstr(szTxt,"display");
                    if(szLook.mStr!=null)
                    {
                        // 7 is the length of "display".
                        szLook+=7;
                        SkipWhiteSpaces(ref szLook);
                        if(szLook.DeRef==':')
                        {
                            szLook++;
                            SkipWhiteSpaces(ref szLook);
                            // "none" must begin exactly at the position after the colon and any
                            // whitespace. _tcsstr returns that same pointer only in this case.
                            if(szLook==(_tcsstr(szLook,"none")))
                                JumpOver(ref szTagStart,"</span>");
                        }
                    }
                    break;
                }

                case TAGS.tgTitle_S:
                {
                    JumpOver(ref szTagStart,"</title>");
                    break;
                }
                case TAGS.tgStyle_S:
                {
                    // Cut off Style settings
                    JumpOver(ref szTagStart,"</style>");
                    break;
                }
                case TAGS.tgOption_S:
                {
                    // Cut off combobox options
                    JumpOver(ref szTagStart,"</option>");
                    break;
                }
                case TAGS.tgXml_S:
                {
                    JumpOver(ref szTagStart,"</xml>");
                    break;
                }
                case TAGS.tgScript_S:
                {
                    // Cut off code inside script-tag.
                    JumpOver(ref szTagStart,"</script>");
                    break;
                }

                case TAGS.tgIfFields_S:
                {
                    // Cut off everything between IF fields in DOC-conversion
                    JumpOver(ref szTagStart,"<![endif]-->");
                    break;
                }

                case TAGS.tgIfSupportLists_S:
                {
                    // Cut off everything between IF fields in DOC-conversion
                    JumpOver(ref szTagStart,"<![endif]>");
                    // The skipped Word list-marker block is replaced by a "* " bullet.
                    szTrg.Append("* ");
                    break;
                }

                case TAGS.tgPara_S:
                {
                    // Tops up the trailing newlines to two, giving a blank line. Example: output
                    // ending "text\r\n" has 1, so one more is written; output ending "text" gets
                    // two.
                    int nLeadingNewlines=2-HtmlConvert.LeadingNewlines(szTrgStart,szTrg);
                    if(nLeadingNewlines>0 && !(bInTD || bInLI))
                        HtmlConvert.WriteNewLines(ref szTrg,nLeadingNewlines);
                    break;
                }
                case TAGS.tgDiv_S:
                {
                    // Writes one line break, and only when the output does not already end in one.
                    if(HtmlConvert.LeadingNewlines(szTrgStart,szTrg)==0 && !(bInTD || bInLI))
                        HtmlConvert.WriteNewLines(ref szTrg,1);
                    break;
                }
                case TAGS.tgDiv_E:
                {
                    if(HtmlConvert.LeadingNewlines(szTrgStart,szTrg)==0 && !(bInTD || bInLI))
                        HtmlConvert.WriteNewLines(ref szTrg,1);
                    break;

                }
                case TAGS.tgH_S: case TAGS.tgH_E:
                {
                    // Always insert two leading line-breaks, which results in
                    // a gap between the current paragraph and the headline.
                    int nLeadingNewlines=2-HtmlConvert.LeadingNewlines(szTrgStart,szTrg);
                    // Unlike paragraphs, headings still break inside a table cell and are
                    // suppressed only inside a list item.
                    if(nLeadingNewlines>0 && !bInLI)
                        HtmlConvert.WriteNewLines(ref szTrg,nLeadingNewlines);
                    break;
                }
                case TAGS.tgPara_E:
                {
                    int nLeadingNewlines=2-HtmlConvert.LeadingNewlines(szTrgStart,szTrg);
                    if(nLeadingNewlines>0)
                        if(!(bInTD || bInLI))
                            HtmlConvert.WriteNewLines(ref szTrg,nLeadingNewlines);
                    break;
                }
                case TAGS.tgTable_S: 
                {
                    // Always insert two leading line-breaks, which results in
                    // a gap between the current paragraph and the table.
                    int nLeadingNewlines=lastTag==TAGS.tgTd_S ? 2 : 1;
                    int nNeed=nLeadingNewlines-HtmlConvert.LeadingNewlines(szTrgStart,szTrg);
                    if(nNeed>0)                            
                        HtmlConvert.WriteNewLines(ref szTrg,nNeed);
                    break;
                }
                case TAGS.tgTable_E:
                {
                    if(HtmlConvert.LeadingNewlines(szTrgStart,szTrg)==0)
                        szTrg.Append("\r\n");
                    break;
                }
                case TAGS.tgTr_S:
                {
                    // No row break is added straight after the table start, because the table
                    // start has already written its own. Otherwise a newline is added unless two
                    // are already present.
                    if(lastTag!=TAGS.tgTable_S && HtmlConvert.LeadingNewlines(szTrgStart,szTrg)<2)
                        szTrg.Append("\r\n");
                    break;
                }
                case TAGS.tgTd_S: case TAGS.tgTh_S:
                {

                    // Write TAB after table-data only of this is not the first one,
                    // which would result in ugly gaps on left side!
                    if(HtmlConvert.LeadingNewlines(szTrgStart,szTrg)==0)
                        szTrg.Append("\t");
                    break;
                }
                case TAGS.tgUl_S: case TAGS.tgUl_E: case TAGS.tgOl_S: case TAGS.tgOl_E:
                {
                    // Lists are set off by a blank line before and after, except when nested
                    // inside an item.
                    int nLeadingNewlines=2-HtmlConvert.LeadingNewlines(szTrgStart,szTrg);
                    if(nLeadingNewlines>0 && !bInLI)
                            HtmlConvert.WriteNewLines(ref szTrg,nLeadingNewlines);
                    break;
                }
                case TAGS.tgLi_S:
                {
                    // Each item starts on its own line with a " - " prefix.
                    if(HtmlConvert.LeadingNewlines(szTrgStart,szTrg)==0)
                        szTrg.Append("\r\n");
                    szTrg.Append(" - ");
                    break;
                }
                case TAGS.tgBr:
                {
                    // Each br adds a line break until four are already trailing. After that,
                    // further br tags add nothing, which limits runs of empty lines.
                    if(HtmlConvert.LeadingNewlines(szTrgStart,szTrg)<4)
                        szTrg.Append("\r\n");
                    break;
                }
                case TAGS.tgPre_S: case TAGS.tgPre_E:
                {
                    bPre=(tag==TAGS.tgPre_S);
                    break;
                }
            }
            
            //************** Clear states at end tags **************
            switch(tag)
            {
                case TAGS.tgPara_E: case TAGS.tgTable_E: case TAGS.tgTd_E: 
                case TAGS.tgOl_E: case TAGS.tgUl_E: case TAGS.tgLi_E: case TAGS.tgH_E:
                {
                    // Each of these end tags clears both flags. A td end therefore also ends
                    // list-item mode, and a th end clears neither.
                    bInTD=bInLI=false;
                    break;
                }
                case TAGS.tgTd_S:
                {
                    bInTD=true;
                    break;
                }
                case TAGS.tgLi_S:
                {
                    bInLI=true;
                    break;
                }
            }
            // Recorded after the formatting switch, so the table and tr cases above see the tag
            // that came before this one.
            lastTag=tag;
        }

        /// <summary>
        /// Searches from the pointer's current index and returns a pointer to the match within the
        /// same string. When there is no match it returns default(LPCTSTR) with a null mStr, which
        /// tests as unequal (==) to any real pointer.
        /// </summary>
        static LPCTSTR _tcsstr(LPCTSTR szSrc,string stFind)
        {
            int nIdx=szSrc.mStr.IndexOf(stFind,szSrc.mIdx)-szSrc.mIdx;
            if(0<=nIdx)
                return szSrc+nIdx;
            else
                return default(LPCTSTR);
        }

        /// <summary>
        /// Advances to the first character above ' ', or stops at the end of the string.
        /// </summary>
        static void SkipWhiteSpaces(ref LPCTSTR szStr)
        {
            while(szStr.DeRef!=(char)0)
            {
                if(szStr.DeRef>' ')
                    return;
                szStr++;
            }
        }

        /// <summary>
        /// Searches case-insensitively with en-US rules from the current index. If the string is
        /// not found, the pointer is left where it was. Example: at the '&gt;' of "&lt;title&gt;"
        /// in "&lt;title&gt;Home&lt;/title&gt;x", the pointer lands on the '&gt;' of
        /// "&lt;/title&gt;", and the loop's ++ reaches 'x'.
        /// </summary>
        static void JumpOver(ref LPCTSTR szSrc, string szSearch)
        {
            CompareInfo ci = CompareInfo.GetCompareInfo("en-US");
            int nJump=ci.IndexOf(szSrc.mStr,szSearch,szSrc.mIdx,CompareOptions.IgnoreCase)-szSrc.mIdx;
            if(0<=nJump)
            {
                szSrc+=nJump;
                // The following -1 is required as the caller will increase
                // the pointer by 1 at the end. And we don't want to loose
                // the last character.
                szSrc+=szSearch.Length-1;
            }
        }

        /// <summary>
        /// Counts the '\n' characters in the run of whitespace just before szTrg, passing over
        /// '\r', space, no-break space and tab, and stopping at the first other character. Example:
        /// "abc\r\n \r\n" gives 2. An empty output gives 0.
        /// </summary>
        static int LeadingNewlines(LPTSTR szTrgLeft,LPTSTR szTrg)
        {
            int nCount=0;
            szTrg--;
            while(szTrg>=szTrgLeft)
            {
                switch(szTrg.DeRef)
                {
                    case '\r': case ' ': case '\u00A0': case '\t':
                        break;
                    case '\n':
                    {
                        nCount++;
                        break;
                    }
                    default:
                        return nCount;
                }
                szTrg--;
            }
            return nCount;
        }

        /// <summary>
        /// Moves the write position back over trailing spaces, no-break spaces and tabs, but never
        /// before szTrgLeft. Trimmed characters stay in the buffer and are overwritten by later
        /// writes.
        /// </summary>
        static void SkipSpaces(LPTSTR szTrgLeft,ref LPTSTR szTrg)
        {
            while(szTrg>szTrgLeft)
            {
                switch(szTrg[-1])
                {
                    case ' ': case '\u00A0': case '\t':
                        break;
                    default:
                        return;
                }
                szTrg--;
            }
        }

        /// <summary>
        /// Writes nCount "\r\n" pairs. Zero or a negative count writes nothing.
        /// </summary>
        static void WriteNewLines(ref LPTSTR szTrg, int nCount)
        {
            for(;nCount>0;nCount--)
                szTrg.Append("\r\n");
        }

        /// <summary>
        /// Returns the first table entry that matches, giving its start or end code depending on
        /// whether the tag was opening or closing. Returns tgUnknown when nothing matches.
        /// </summary>
        static TAGS GetTag(LPCTSTR szTag)
        {
            int nIdx=0;
            for(;nIdx<HtmlConvert.Tags.GetLength(0);nIdx++)
            {
                switch(HtmlConvert.Check_Tag(szTag,HtmlConvert.Tags[nIdx].szTag))
                {
                    case 1:
                        return HtmlConvert.Tags[nIdx].tgStart;
                    case 2:
                        return HtmlConvert.Tags[nIdx].tgEnd;
                }
            }
            return TAGS.tgUnknown;
        }

        /// <summary>
        /// Returns 1 when szTag starts with szComp followed by the end of the string or whitespace.
        /// For example, "p class=x" matches "p" but "pre" does not. Returns 2 when szTag is '/'
        /// followed by exactly szComp; a closing tag with anything after the name returns 0.
        /// </summary>
        static int Check_Tag(LPCTSTR szTag,string szComp)
        {
            // Ending-tags are returned if tagname is preceeded
            // by a '/' slash.
            if(szTag[0]=='/')
            {
                if(HtmlConvert._tcsstr(szTag+1,szComp)==szTag+1)
                {
                    int nLen=szComp.Length;
                    // Indexing past the end yields '\0', so this test checks that the name is the
                    // whole remaining text.
                    if(szTag[nLen+1]==(char)0)
                        return 2;
                }
                return 0;
            }
            if(HtmlConvert._tcsstr(szTag,szComp)==szTag)
            {
                int nLen=szComp.Length;
                switch(szTag[nLen])
                {
                    case (char)0: case ' ': case '\r': case '\n': case '\t':
                        return 1;
                }
            }
            return 0;
        }

        /// <summary>
        /// The distance from '&amp;' to the next ';' must be 2 to 9, so the name is 1 to 8
        /// characters long. When no ';' exists, IndexOf returns -1 and the distance is negative.
        /// Example: "&amp;amp;" gives nText = 4, the name "amp" and nCount = 4, so the pointer
        /// moves onto the ';'.
        /// </summary>
        private static char EntityToChar(ref LPCTSTR szStart,bool bASCII)
        {
            int nText=szStart.mStr.IndexOf(';',szStart.mIdx+1)-szStart.mIdx;
            if(nText<2 || nText>9)
                return '&';
            
            string szText=szStart.mStr.Substring(szStart.mIdx+1,nText-1);
            LPCTSTR szAsciiText=new LPCTSTR(szText);
        
            // OK, lets see whether this is what we want to get...

            int nCount=szText.Length+1;
            // "#x"/"#X" is parsed as hexadecimal and "#" as decimal. Values of zero or less,
            // values above 0xFFFF and parse failures return '&' without advancing, so the text is
            // copied literally.
            if(szAsciiText[0]=='#')
            {
                // unicode char as digits. Determine value...
                int nValue;
                bool bParsed;
                if(szAsciiText[1]=='x' || szAsciiText[1]=='X')
                    bParsed=Int32.TryParse(szText.Substring(2),System.Globalization.NumberStyles.HexNumber,NumberFormatInfo.CurrentInfo,out nValue);
                else
                    bParsed=Int32.TryParse(szText.Substring(1),System.Globalization.NumberStyles.Integer,NumberFormatInfo.CurrentInfo,out nValue);
                if(!bParsed || nValue<=0 || nValue>0xFFFF) // something went wrong, or it needs two chars
                    return '&';

                // OK, it is a correct character-value. Skip the exact number of characters as we go.
                szStart+=nCount;

                // Values below 256 are decoded as a single byte in code page 1252, not used
                // directly as the character code.
                if(nValue<256)
                {
                    // Assume windows-default (West-Europe) codepage and convert to unicode string.
                    byte[] byteVal=new byte[1];
                    byteVal[0]=(byte)nValue;
                    char[] szChar=Encoding.GetEncoding(1252).GetChars(byteVal,0,1);
                    return szChar[0];
                }
                // In ASCII-preferred mode, the listed numeric code points are replaced by '-',
                // '*', '"' or '\''. Named entities are not affected by this setting.
                if(bASCII)
                {
                    switch(nValue)
                    {
                        case 8209: case 8212: case 8211: return '-';
                        case 8226: return '*';
                        case 8220: case 8221: return '"';
                        case 8217: return '\'';
                    }
                }
                return (char)nValue;
            }
            else
            {
                // Try to find an according entry between known tags.
                for(int nIdx=0;nIdx<HtmlConvert.Entities.GetLength(0);nIdx++)
                {
                    // Exact ordinal-free comparison against the entity table; a name is decoded
                    // only if it matches a table entry exactly, including case.
                    if(szText.CompareTo(HtmlConvert.Entities[nIdx].szEntity)==0)
                    {
                        // Mark as translated.
                        szStart+=nCount;
                        return HtmlConvert.Entities[nIdx].Char;
                    }
                }
            }
            return '&';
        }

        /// <summary>
        /// Walks the meta tags in order to find one whose http-equiv value begins with
        /// Content-Type. It then returns the charset value inside that same tag, or "" when none is
        /// found.
        /// </summary>
        private static string ExtractCharset(string stHtml)
        {
            int nMetaFound,nCSFound,nTagEnd=0;

            // Find close comparer...
            CompareInfo ci = CompareInfo.GetCompareInfo("en-US");
            
            while(true)
            {
                // Find "META" tag from last search-pos
                nMetaFound=ci.IndexOf(stHtml,"<meta",nTagEnd,CompareOptions.IgnoreCase);

                // .. leaf if no META-tag could be found.
                if(nMetaFound==-1)
                    return "";

                // find position of tag end for later checks.
                nTagEnd=ci.IndexOf(stHtml,'>',nMetaFound);
                // nTagEnd is also where the next meta search starts, so a non-matching tag moves
                // the search forward.
                if(nTagEnd==-1) return "";

                // Look whether this META-tag really is a Content-Type-info
                nCSFound=ci.IndexOf(stHtml,"http-equiv",nMetaFound,CompareOptions.IgnoreCase);
                
                // The search for "http-equiv" is not limited to this tag. If it is not found
                // anywhere after this tag's start, the search gives up entirely.
                if(nCSFound==-1) return "";

                // If Tag-end is _after_ CS-info, then it might actually be what we're looking for.
                if(nTagEnd>=nCSFound)
                {
                    // Move to next char (claw over % to move on. Avoid problems with same strings 
                    // as the one to be searched. It doesn't matter that much anyway.
                    nCSFound+=10;
                    // Skips whitespace, '=' and '"' so that the check below sees the start of the
                    // attribute's value.
                    while(stHtml[nCSFound]<=' ' || stHtml[nCSFound]=='=' || stHtml[nCSFound]=='"')
                        nCSFound++;
                    // Now see whether string is Content-Type (as opposed to content-disposition or whatever else...)
                    if(nCSFound==ci.IndexOf(stHtml,"Content-Type",nCSFound,CompareOptions.IgnoreCase))
                        break; // YES -> this is what we're looking for. So leave the searching-loop.
                    // Otherwise the search continues behind the end of this META-tag.
                }
            }

            // See what is behind it...
            int nCharset,nEnd;
            // The charset must lie between the matched meta's start and its '>'.
            nCharset=ci.IndexOf(stHtml,"charset",nMetaFound,CompareOptions.IgnoreCase);
            if(nCharset==-1 || nCharset>nTagEnd)
                return "";

            // Locate beginning of charset
            nCharset+="charset".Length;
            // Skips whitespace and '=' after "charset". The value then runs up to the first quote,
            // ';', '>', '<', space or tab. Example: `content="text/html; charset=utf-8">` yields
            // "utf-8".
            while(stHtml[nCharset]<=' ' || stHtml[nCharset]=='=')
                nCharset++;

            // Look for end
            nEnd=stHtml.IndexOfAny(new char[]{'"',';','>','<',' ','\t'},nCharset);
            if(nEnd==-1)
                return "";

            // Return extracted charset.
            return stHtml.Substring(nCharset,nEnd-nCharset);
        }
        /// <summary>
        /// An empty name gives 1252, and a name not in the table gives 0. ExtractPlainText treats 0
        /// as failure and skips recoding.
        /// </summary>
        private static int GetCodepageFromName(string stCP)
        {
            if(stCP.Length==0)
                return 1252;
        
            foreach(HtmlConvert.Map_Codepage cp in HtmlConvert.Codepages)
            {
                if(cp.stName==stCP)
                    return cp.nCP;
            }
            return 0;
        }

        #endregion

        /// <summary>
        /// Pairs an entity name, as written between '&amp;' and ';', with the character it decodes
        /// to.
        /// </summary>
        internal struct Map_Entity
        {
            public string szEntity;
            public char Char;
            public Map_Entity(string stEntity, char cChar)
            {
                szEntity=stEntity;
                Char=cChar;
            }
        }

        /// <summary>
        /// Pairs a lower-case tag name with the codes GetTag returns for its opening and closing
        /// forms.
        /// </summary>
        internal struct Map_Tags
        {
            public string szTag;
            public TAGS tgStart;
            public TAGS tgEnd;
            public Map_Tags(string stTag,TAGS Start,TAGS End)
            {
                szTag=stTag;
                tgStart=Start;
                tgEnd=End;
            }
        }

        /// <summary>
        /// Pairs a lower-case charset name with the numeric code page passed to
        /// Encoding.GetEncoding.
        /// </summary>
        internal struct Map_Codepage
        {
            public string stName;
            public int nCP;
            public Map_Codepage(string Name, int CP)
            {
                stName=Name;
                nCP=CP;
            }
        }
    }
}
