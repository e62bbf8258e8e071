' Converts and tidies text that moves between HTML, XML and plain strings. Named HTML entities are
' rewritten as decimal character references, or built back from characters. Line breaks and runs
' of spaces are collapsed, or turned into "<br />" and "<t />" markers and back. Parsed HTML is
' loaded as XML so its align attributes and the matching parse notes can be corrected before the
' same space cleanup runs on the serialized result. Most members are Shared and stateless and
' return a new string, while the entity helpers rewrite a ByRef argument. Several members only
' forward to BExCAServices, EscapingServices or BExFileServices.
Imports System.Text
Imports System.Xml

Imports dramevel.bi.et.common
Imports dramevel.bi.et.common.appl
Imports dramevel.bi.et.common.appl.ef
Imports dramevel.bi.et.common.utils


Imports dramevel.bi.et.common.WAD.xml
Imports dramevel.bi.et.common.BExXMLServices
Imports dramevel.bi.et.common.WAD.uimod


Namespace wadconst
    ''' <summary>
    ''' Holds string helpers only, and declares no fields, so no state is kept between calls. The
    ''' Shared members need no instance. ReplaceEntities and Replaceentity are instance members, so
    ''' a caller must create a WADHTMLEntities object to use them.
    ''' </summary>
    Public Class WADHTMLEntities
        ''' <summary>
        ''' Calls Log.Debug.Assert with a False condition on every call and then returns the input
        ''' string unchanged. Callers therefore get no conversion of named entities to characters
        ''' from this method.
        ''' </summary>
        Public Shared Function HTMLEntities2UCChars(ByVal iString As String) As String
            Log.Debug.Assert(False, "NIY", "")
            Return iString
        End Function
        ''' <summary>
        ''' Works like HTMLEntities2UCChars: a debug assertion with a False condition, then the
        ''' input is returned as given. Numeric references such as "&amp;#233;" are not turned into
        ''' characters here; UCNumberEntities2UCChars further down forwards to BExCAServices for
        ''' that.
        ''' </summary>
        Public Shared Function UnicodeEntities2UCChars(ByVal iString As String) As String
            Log.Debug.Assert(False, "NIY", "")
            Return iString
        End Function
        ''' <summary>
        ''' Rewrites each named HTML entity in the table below as a decimal character reference, so
        ''' "&amp;copy;" becomes "&amp;#169;" and "&amp;euro;" becomes "&amp;#8364;". The running
        ''' string is passed ByRef to ReplaceHTMLEntityWithUCCPEntity, so every step works on the
        ''' output of the one before. Matching is ordinal and case-sensitive, which is why
        ''' "&amp;Alpha;" and "&amp;alpha;" have separate rows. Names not in the table, including
        ''' "&amp;amp;", "&amp;lt;", "&amp;gt;" and "&amp;quot;", pass through untouched.
        ''' </summary>
        Public Shared Function HTMLEntities2UnicodeEntities(ByVal iString As String) As String
            Dim lHTMLEncodedstring As String = iString

            ' The order of these calls does not change the result. Every pattern ends with its
            ' semicolon, so no pattern can match inside another: "&sup;" does not match within
            ' "&sup2;" or "&sube;", and "&sigma;" does not match within "&sigmaf;". Also, the
            ' "&#n;" text each step writes contains no named entity for a later step to catch.
            ReplaceHTMLEntityWithUCCPEntity("&nbsp;", 160, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&iexcl;", 161, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&cent;", 162, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&pound;", 163, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&curren;", 164, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&yen;", 165, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&brvbar;", 166, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sect;", 167, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&uml;", 168, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&copy;", 169, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ordf;", 170, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&laquo;", 171, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&not;", 172, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&shy;", 173, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&reg;", 174, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&macr;", 175, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&deg;", 176, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&plusmn;", 177, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sup2;", 178, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sup3;", 179, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&acute;", 180, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&micro;", 181, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&para;", 182, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&middot;", 183, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&cedil;", 184, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sup1;", 185, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ordm;", 186, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&raquo;", 187, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&frac14;", 188, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&frac12;", 189, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&frac34;", 190, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&iquest;", 191, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Agrave;", 192, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Aacute;", 193, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Acirc;", 194, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Atilde;", 195, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Auml;", 196, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Aring;", 197, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&AElig;", 198, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Ccedil;", 199, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Egrave;", 200, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Eacute;", 201, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Ecirc;", 202, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Euml;", 203, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Igrave;", 204, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Iacute;", 205, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Icirc;", 206, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Iuml;", 207, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ETH;", 208, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Ntilde;", 209, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Ograve;", 210, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Oacute;", 211, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Ocirc;", 212, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Otilde;", 213, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Ouml;", 214, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&times;", 215, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Oslash;", 216, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Ugrave;", 217, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Uacute;", 218, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Ucirc;", 219, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Uuml;", 220, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Yacute;", 221, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&THORN;", 222, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&szlig;", 223, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&agrave;", 224, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&aacute;", 225, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&acirc;", 226, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&atilde;", 227, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&auml;", 228, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&aring;", 229, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&aelig;", 230, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ccedil;", 231, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&egrave;", 232, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&eacute;", 233, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ecirc;", 234, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&euml;", 235, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&igrave;", 236, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&iacute;", 237, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&icirc;", 238, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&iuml;", 239, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&eth;", 240, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ntilde;", 241, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ograve;", 242, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&oacute;", 243, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ocirc;", 244, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&otilde;", 245, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ouml;", 246, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&divide;", 247, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&oslash;", 248, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ugrave;", 249, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&uacute;", 250, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ucirc;", 251, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&uuml;", 252, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&yacute;", 253, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&thorn;", 254, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&yuml;", 255, lHTMLEncodedstring)
            ' Here the table leaves the contiguous block 160 to 255 and continues with Greek
            ' letters, punctuation, arrows, mathematical operators and other symbols. Each number
            ' is the standard HTML code point for the name on its row. New rows can go anywhere in
            ' the list, for the reason given above.
            ReplaceHTMLEntityWithUCCPEntity("&fnof;", 402, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Alpha;", 913, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Beta;", 914, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Gamma;", 915, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Delta;", 916, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Epsilon;", 917, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Zeta;", 918, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Eta;", 919, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Theta;", 920, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Iota;", 921, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Kappa;", 922, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Lambda;", 923, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Mu;", 924, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Nu;", 925, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Xi;", 926, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Omicron;", 927, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Pi;", 928, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Rho;", 929, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Sigma;", 931, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Tau;", 932, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Upsilon;", 933, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Phi;", 934, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Chi;", 935, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Psi;", 936, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Omega;", 937, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&alpha;", 945, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&beta;", 946, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&gamma;", 947, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&delta;", 948, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&epsilon;", 949, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&zeta;", 950, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&eta;", 951, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&theta;", 952, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&iota;", 953, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&kappa;", 954, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&lambda;", 955, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&mu;", 956, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&nu;", 957, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&xi;", 958, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&omicron;", 959, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&pi;", 960, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rho;", 961, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sigmaf;", 962, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sigma;", 963, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&tau;", 964, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&upsilon;", 965, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&phi;", 966, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&chi;", 967, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&psi;", 968, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&omega;", 969, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&thetasym;", 977, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&upsih;", 978, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&piv;", 982, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&bull;", 8226, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&hellip;", 8230, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&prime;", 8242, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Prime;", 8243, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&oline;", 8254, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&frasl;", 8260, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&weierp;", 8472, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&image;", 8465, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&real;", 8476, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&trade;", 8482, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&alefsym;", 8501, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&larr;", 8592, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&uarr;", 8593, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rarr;", 8594, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&darr;", 8595, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&harr;", 8596, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&crarr;", 8629, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&lArr;", 8656, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&uArr;", 8657, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rArr;", 8658, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&dArr;", 8659, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&hArr;", 8660, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&forall;", 8704, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&part;", 8706, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&exist;", 8707, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&empty;", 8709, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&nabla;", 8711, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&isin;", 8712, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&notin;", 8713, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ni;", 8715, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&prod;", 8719, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sum;", 8721, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&minus;", 8722, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&lowast;", 8727, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&radic;", 8730, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&prop;", 8733, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&infin;", 8734, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ang;", 8736, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&and;", 8743, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&or;", 8744, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&cap;", 8745, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&cup;", 8746, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&int;", 8747, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&there4;", 8756, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sim;", 8764, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&cong;", 8773, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&asymp;", 8776, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ne;", 8800, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&equiv;", 8801, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&le;", 8804, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ge;", 8805, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sub;", 8834, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sup;", 8835, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&nsub;", 8836, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sube;", 8838, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&supe;", 8839, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&oplus;", 8853, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&otimes;", 8855, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&perp;", 8869, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sdot;", 8901, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&lceil;", 8968, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rceil;", 8969, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&lfloor;", 8970, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rfloor;", 8971, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&lang;", 9001, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rang;", 9002, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&loz;", 9674, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&spades;", 9824, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&clubs;", 9827, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&hearts;", 9829, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&diams;", 9830, lHTMLEncodedstring)
            ' These rows cover Latin Extended letters, spacing modifiers and typographic
            ' punctuation. They come after the symbols instead of in code-point order; their
            ' position has no effect on the output.
            ReplaceHTMLEntityWithUCCPEntity("&OElig;", 338, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&oelig;", 339, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Scaron;", 352, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&scaron;", 353, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Yuml;", 376, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&circ;", 710, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&tilde;", 732, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ensp;", 8194, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&emsp;", 8195, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&thinsp;", 8201, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&zwnj;", 8204, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&zwj;", 8205, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&lrm;", 8206, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rlm;", 8207, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ndash;", 8211, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&mdash;", 8212, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&lsquo;", 8216, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rsquo;", 8217, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&sbquo;", 8218, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&ldquo;", 8220, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rdquo;", 8221, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&bdquo;", 8222, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&dagger;", 8224, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&Dagger;", 8225, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&permil;", 8240, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&lsaquo;", 8249, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&rsaquo;", 8250, lHTMLEncodedstring)
            ReplaceHTMLEntityWithUCCPEntity("&euro;", 8364, lHTMLEncodedstring)

            ' If the input was Nothing, each helper call raised a NullReferenceException, caught
            ' and logged it, and left the value as Nothing. So Nothing is returned here, after one
            ' log entry per table row.
            Return lHTMLEncodedstring
        End Function
        ''' <summary>
        ''' Replaces every occurrence of iStr in cHTML with the decimal reference for iCHR and
        ''' writes the result back through the ByRef parameter. If anything throws, for instance
        ''' when cHTML is Nothing, the exception goes to Log.Debug.Exception and cHTML keeps its
        ''' previous value. The caller's sequence of replacements then simply carries on with the
        ''' next row.
        ''' </summary>
        Private Shared Sub ReplaceHTMLEntityWithUCCPEntity(ByVal iStr As String, ByVal iCHR As Integer, ByRef cHTML As String)
            Try
                ' The "d" format gives plain decimal with no padding, so 160 gives "&#160;" and
                ' 8364 gives "&#8364;".
                Dim lUCCPEntity As String = String.Format("&#{0:d};", iCHR)

                ' String.Replace swaps all non-overlapping matches in one pass and returns the
                ' text unchanged when nothing matches. A row for an entity that is absent
                ' therefore costs one scan and changes nothing.
                cHTML = cHTML.Replace(iStr, lUCCPEntity)

            Catch e As Exception
                Log.Debug.Exception("$ ", e)
            End Try
        End Sub


        ''' <summary>
        ''' The "" &amp; ChrW(160) concatenation turns the Char into a String, so Replace searches
        ''' for a one-character string. The output uses the named form "&amp;nbsp;", unlike
        ''' UCChars2UCEntities, which writes "&amp;#160;" for the same character.
        ''' </summary>
        Public Shared Function UCChars2HTMLEntities(ByVal iStr As String) As String
            ' Only U+00A0 becomes "&nbsp;". Other non-ASCII characters are left as characters.
            Return iStr.Replace("" & ChrW(160), "&nbsp;")
        End Function

        ''' <summary>
        ''' Deletes tabs, line feeds and carriage returns outright instead of replacing them, so the
        ''' words on either side are joined. For example, "a" &amp; vbCrLf &amp; "b" and "a" &amp;
        ''' vbTab &amp; "b" both become "ab". Spaces are kept as they are, and a Nothing argument
        ''' throws NullReferenceException.
        ''' </summary>
        Public Shared Function RemoveLineBreaks(ByVal iStr As String) As String
            Return iStr.Replace(vbTab, "").Replace(vbLf, "").Replace(vbCr, "")
        End Function

        ''*****************************************************************************
        '*   Beschreibung:   
        '*                  1. It removes linebreaks
        '*                  2. It removed doublespaces 
        '*****************************************************************************
        Public Shared Function ReplaceLineBreaksWithSpacesAndCleanseDoubleSpaces(ByVal iStr As String) As String

            ' Turns every CR, LF or CRLF into a single space, treats "&nbsp;" as a space, then
            ' collapses all runs of spaces to one; tabs are not touched. For "a " & vbCrLf & "
            ' b", spaces become markers, giving "a<|>" & vbCrLf & "<|><|>b". The marker-and-CRLF
            ' pair then becomes one space, giving "a <|><|>b". The markers become spaces, giving
            ' "a   b", and the collapse loop ends with "a b".
            Dim lString As String = iStr
            ' The marker "<|>" stands in for each original space, so a space and the line break
            ' beside it can be matched as one pair. Text that already contains the marker would
            ' later be turned into a space like a real one. The check below reports that case
            ' through Log.Debug.Fail, and processing continues either way.
            Dim lTextReplace As String = "<|>"
            If (iStr.IndexOf(lTextReplace) > -1) Then
                Log.Debug.Fail("Ohoo. NOt good replace string", "")
            End If

            lString = lString.Replace(" ", lTextReplace)

            ' Each marker directly before or after a break is merged with that break into one
            ' space. CRLF pairs are matched before lone CR and LF, so a CRLF next to a space is
            ' consumed whole. Any doubled spaces these steps leave are still reduced by the
            ' collapse loop at the end.
            lString = lString.Replace(lTextReplace & vbCrLf, " ")
            lString = lString.Replace(vbCrLf & lTextReplace, " ")

            lString = lString.Replace(lTextReplace & vbCr, " ")
            lString = lString.Replace(vbCr & lTextReplace, " ")

            lString = lString.Replace(lTextReplace & vbLf, " ")
            lString = lString.Replace(vbLf & lTextReplace, " ")

            ' Breaks with no space beside them now become spaces. CRLF is replaced first, so the
            ' pair yields one space rather than two before the collapse step.
            lString = lString.Replace(vbCrLf, " ")
            lString = lString.Replace(vbLf, " ")
            lString = lString.Replace(vbCr, " ")

            ' "&nbsp;" is made a plain space after the line-break steps, so it takes part in the
            ' double-space collapse below.
            lString = lString.Replace("&nbsp;", " ")

            ' Markers that were not next to a break go back to being spaces. Only at this point
            ' are original spaces, converted breaks and former "&nbsp;" entities all plain spaces
            ' together.
            lString = lString.Replace(lTextReplace, " ")

            ' Each Replace pass turns every pair of spaces into one, so a run shrinks by about
            ' half per pass, and the loop ends once no two adjacent spaces remain. A run of five
            ' spaces becomes three, then two, then one. Single leading and trailing spaces are
            ' kept, because nothing trims the string.
            While lString.IndexOf("  ") > -1

                lString = lString.Replace("  ", " ")

            End While

            Return lString

        End Function

        ''*****************************************************************************
        '*   DEscription:   
        '*                  1. it transforms linebreaks in html to brs
        '*****************************************************************************
        Public Shared Function ReplaceLineBreaksWithHTMLtags(ByVal iStr As String) As String

            ' Encodes line breaks and double spaces as markup: CRLF and lone CR each become "<br
            ' />", lone LF characters are dropped, and each pair of spaces becomes "<t />". For
            ' "a" & vbCrLf & "b  c" the result is "a<br />b<t />c". ReplaceBRWithlinebreaks turns
            ' both markers back.
            Dim lString As String = iStr
            Dim lTextReplace As String = "<|>"

            If (iStr.IndexOf(lTextReplace) > -1) Then
                Log.Debug.Fail("Ohoo. NOt good replace string", "")
            End If

            ' Spaces are parked behind the "<|>" marker while the breaks are rewritten. They are
            ' restored one for one afterwards, so the pairing loop sees the same spaces, in the
            ' same places, as the input had.
            lString = lString.Replace(" ", lTextReplace)

            ' setting the string to a unique end-of-paragraph sign
            lString = lString.Replace(vbCrLf, vbCr)

            ' Once CRLF has been folded into CR, any remaining LF had no CR before it. Such an LF
            ' is removed rather than turned into "<br />", so text using only LF line endings
            ' loses its breaks: "a" & vbLf & "b" gives "ab".
            lString = lString.Replace(vbLf, "")

            lString = lString.Replace(vbCr, "<br />")

            lString = lString.Replace(lTextReplace, " ")

            ' Replace works left to right on non-overlapping pairs, so a run of three spaces
            ' becomes "<t /> " and a run of four becomes "<t /><t />". The single space inside "<t
            ' />" or "<br />" is never next to another space. So no pair remains after one pass,
            ' and the loop body runs at most once.
            While lString.IndexOf("  ") > -1

                lString = lString.Replace("  ", "<t />")

            End While

            Return lString

        End Function

        ''*****************************************************************************
        '*   Beschreibung:   ReplaceBRWithlinebreaks
        '*****************************************************************************
        Public Shared Function ReplaceBRWithlinebreaks(ByVal iStr As String) As String

            ' Reverses the markers written by ReplaceLineBreaksWithHTMLtags: each "<br />" becomes
            ' CRLF and each "<t />" becomes two spaces. A round trip does not always restore the
            ' input, because a lone CR comes back as CRLF and lone LF characters were dropped on
            ' the way out. Only these exact spellings are matched, so "<br>" or "<br/>" stay as
            ' they are.
            Dim lString As String = iStr
            lString = lString.Replace("<br />", vbCrLf)
            lString = lString.Replace("<t />", "  ")
            Return lString
        End Function

        ''*****************************************************************************
        '*   Beschreibung:   RemoveDoubleTitleIfOneIsEmpty
        '*****************************************************************************
        Public Shared Function RemoveDoubleTitleIfOneIsEmpty(ByVal iStr As String) As String

            ' Scans the "<title>...</title>" elements of a markup string and removes the empty
            ' ones when exactly one title with text exists. In the other cases handled below, the
            ' input is returned as it was. For example, "<title></title><title>Report</title>"
            ' yields "<title>Report</title>". Two titles with text, or one title with text and no
            ' empty title, return the string unchanged.
            Dim lNeuHTML As String
            Dim lString As String = iStr

            Dim lPosBegin As Integer
            Dim lPosEnd As Integer
            Dim lTitleString As String
            Dim lTitleContent As String

            ' Both lists hold the full element text, tags included, so the later Replace can
            ' search for it verbatim in the original input.
            Dim lArrListTitlesWithContent As New ArrayList
            Dim lArrListTitlesNoContent As New ArrayList

            ' loop until idx = -1 meaning we've gone as far as we can in the string...
            While lString.IndexOf("<title") <> -1

                ' Each pass searches the remaining tail of the string from its start, pairing the
                ' first "<title" with the first "</title>". Scanning stops if no closing tag is
                ' found, or if a "</title>" comes before the next "<title", as with a stray
                ' closing tag. Titles after that point are not classified.
                lPosBegin = lString.IndexOf("<title")
                lPosEnd = lString.IndexOf("</title>")

                If lPosBegin = -1 Then
                    Exit While
                End If

                If lPosEnd = -1 Then
                    Exit While
                End If

                If lPosBegin >= lPosEnd Then
                    Exit While
                End If

                ' The length runs from the opening "<" up to and including "</title>". For
                ' "x<title>A</title>", lPosBegin is 1 and lPosEnd is 9, so the slice is 9 - 1 + 8
                ' = 16 characters, exactly "<title>A</title>".
                lTitleString = lString.Substring(lPosBegin, lPosEnd - lPosBegin + "</title>".Length)

                ' Only a bare "<title>" opening tag is classified. A tag with attributes, such as
                ' "<title lang='en'>", or a longer name starting with "<title" fails StartsWith
                ' and is skipped, although the scan still moves past it. Matching is
                ' case-sensitive, so "<TITLE>" is not seen, and content made only of spaces counts
                ' as non-empty.
                If lTitleString.StartsWith("<title>") AndAlso lTitleString.EndsWith("</title>") Then
                    lTitleContent = lTitleString.Substring("<title>".Length)
                    lTitleContent = lTitleContent.Substring(0, lTitleContent.Length - "</title>".Length)
                    If lTitleContent.Equals(String.Empty) Then
                        lArrListTitlesNoContent.Add(lTitleString)
                    Else
                        lArrListTitlesWithContent.Add(lTitleString)
                    End If
                End If

                ' Cutting the string just after the closing tag lets the next IndexOf calls find
                ' the following title. It also guarantees progress, because the string gets
                ' shorter on every pass.
                lString = lString.Substring(lPosEnd + "</title>".Length)
            End While

            ' The choice depends first on how many titles with text were found. More than one
            ' leaves the input alone. Exactly one leads to removal of the empty title, if there is
            ' one. None returns the input whenever there is at most one empty title.
            Select Case lArrListTitlesWithContent.Count
                Case Is > 1
                    Return iStr
                Case 1
                    If lArrListTitlesNoContent.Count > 0 Then
                        ' Every empty title found is the identical string "<title></title>".
                        ' Replacing the first list entry with an empty string therefore removes
                        ' every empty title in the input in one call.
                        lNeuHTML = iStr.Replace(lArrListTitlesNoContent(0), "")
                    Else
                        Return iStr
                    End If
                Case 0
                    If lArrListTitlesNoContent.Count <= 1 Then
                        Return iStr
                    End If
                    lNeuHTML = iStr
                    Dim j As Integer = 1
                    While j <= lArrListTitlesNoContent.Count

                        j += 1

                    End While
            End Select

            ' and return the newly minted string...
            Return lNeuHTML

        End Function

        ''' <summary>
        ''' Plain-text cleanup of parser output. It delegates to
        ''' ReplaceLineBreaksWithSpacesAndCleanseDoubleSpaces, so breaks and "&amp;nbsp;" become
        ''' spaces and runs of spaces collapse to one.
        ''' </summary>
        Public Overloads Shared Function CleanseParseOutput(ByVal iStr As String) As String
            Return ReplaceLineBreaksWithSpacesAndCleanseDoubleSpaces(iStr)
        End Function

        ''' <summary>
        ''' Applies the align correction to parser output that is well-formed XML, then runs the
        ''' same whitespace cleanup as CleanseParseOutput on the serialized document. A string that
        ''' does not load as XML gets only the whitespace cleanup, and iErrors is left untouched.
        ''' When the input does parse, CorrectAttributeAlign selects nodes from iErrors, so iErrors
        ''' must then be a document and not Nothing.
        ''' </summary>
        Public Overloads Shared Function CleanseParseOutputHTML(ByVal iStr As String, ByRef iErrors As BExXMLDoc) As String

            Dim lHTMLAsXML As New BExXMLDoc

            Try
                ' A parse failure is what selects the fallback path. The exception is not logged,
                ' and the caller cannot tell from the return value which path was taken.
                lHTMLAsXML.LoadXml(iStr)
            Catch ex As Exception
                Return ReplaceLineBreaksWithSpacesAndCleanseDoubleSpaces(iStr)

            End Try

            CorrectAttributeAlign(lHTMLAsXML, iErrors)

            ' OuterXml is the document as re-serialized by the DOM after the align changes, not
            ' the original characters. Line breaks and runs of spaces in that serialization are
            ' collapsed afterwards.
            Return ReplaceLineBreaksWithSpacesAndCleanseDoubleSpaces(lHTMLAsXML.OuterXml)

        End Function

        ''' <summary>
        ''' Rewrites align="middle" to align="center" on td, tr, th and tbody elements. Then it
        ''' deletes from iErrors each HTMLPARSENOTE that reports an align attribute on one of those
        ''' four tags. The "h:" prefix is resolved through xmlnsmgr, so only elements in the
        ''' namespace that manager maps to "h" are matched. Neither ByRef parameter is reassigned;
        ''' both documents are changed in place.
        ''' </summary>
        Private Shared Sub CorrectAttributeAlign(ByRef lXml As BExXMLDoc, ByRef iErrors As BExXMLDoc)
            'table
            Dim ltd As XmlNodeList = lXml.SelectNodes("//h:td[@align='middle']", xmlnsmgr)
            For Each lNode As XmlElement In ltd
                lNode.SetAttribute("align", "center")
            Next
            Dim ltr As XmlNodeList = lXml.SelectNodes("//h:tr[@align='middle']", xmlnsmgr)
            For Each lNode As XmlElement In ltr
                lNode.SetAttribute("align", "center")
            Next
            Dim lth As XmlNodeList = lXml.SelectNodes("//h:th[@align='middle']", xmlnsmgr)
            For Each lNode As XmlElement In lth
                lNode.SetAttribute("align", "center")
            Next
            Dim ltbody As XmlNodeList = lXml.SelectNodes("//h:tbody[@align='middle']", xmlnsmgr)
            For Each lNode As XmlElement In ltbody
                lNode.SetAttribute("align", "center")
            Next

            'remove errors
            Dim lerrTd As XmlNodeList = iErrors.SelectNodes("//HTMLPARSENOTE[@category='Attribute' and @errorcode='4' and PARAMETER[@parno='1' and (@value='<td>' or @value='<tr>' or @value='<th>' or @value='<tbody>')] and PARAMETER[@parno='2' and @value='align']]")
            For Each lNode As XmlNode In lerrTd
                ' An element found by "//" inside a document always has a parent node. A missing
                ' parent is therefore treated as unexpected: it is only traced, and the note stays
                ' in place.
                If lNode.ParentNode IsNot Nothing Then
                    lNode.ParentNode.RemoveChild(lNode)
                Else
                    Log.Trace.Fail("parent is nothing. not expected", "")
                End If

            Next
        End Sub

        'Attributes src are in certain cases not written correct in case of spaces
        Public Shared Sub ClearSrcAttributes_NOTFORUSE(ByVal iXmlElement As BExXMLDoc)
            ' For every img element in the namespace that xmlnsmgr maps to "h", replaces each
            ' "%20" in its src attribute with a space, so "my%20pic.png" becomes "my pic.png".
            ' Other percent escapes, such as "%2F", stay as they are. The document is changed in
            ' place and nothing is returned.
            Dim larrAttributesSetBySrc As New ArrayList()
            Const cSrcAttrName = "src"
            For Each lImgXmlNode As XmlNode In iXmlElement.SelectNodes("//h:img", xmlnsmgr)
                ' The TypeOf test guards the cast, so a matched node that is not an XmlElement is
                ' skipped instead of raising InvalidCastException.
                If TypeOf lImgXmlNode Is XmlElement Then
                    Dim lImgXmlElement As XmlElement = CType(lImgXmlNode, XmlElement)

                    ' GetAttribute returns an empty string, not Nothing, when the attribute is
                    ' missing. The check below therefore tests HasAttribute, so an img without
                    ' src is left as it is.
                    Dim llSrcattr As String = lImgXmlElement.GetAttribute(cSrcAttrName)
                    If lImgXmlElement.HasAttribute(cSrcAttrName) Then
                        'quick fix for escaped spaces which in case of a ref does not appear
                        lImgXmlElement.SetAttribute(cSrcAttrName, llSrcattr.Replace("%20", " "))
                    End If

                End If
            Next
        End Sub

        ''*****************************************************************************
        '*   DEscription:   
        '*                  1. The flag discription converted from RTF to HTML replaces  
        '*                     the blank with &nbsp;
        '*****************************************************************************
        Public Shared Function CleanseParseInputRTFFromConversion(ByVal iStr As String) As String
            ' Forwards to CleanseParseInputRTF, which returns its argument as given. The result
            ' here therefore equals the input, "&nbsp;" entities included.
            Return CleanseParseInputRTF(iStr)
        End Function

        Public Shared Function CleanseParseInputRTF(ByVal iStr As String) As String

            ' The input passes through unchanged. CleanseParseInputRTFFromConversion calls this
            ' method, so anything added here also applies to text coming in through that entry
            ' point.
            Return iStr

        End Function

        Public Shared Function CleanseParseInputHTML(ByVal iStr As String) As String
            ' Returns the input as given. It does not share code with the RTF path, so a change
            ' here affects HTML input only.
            Return iStr
        End Function

        ''*****************************************************************************
        '*   Description:  Removes the spaces between a ">" and a following "<" 
        '*****************************************************************************
        Public Shared Function RemoveSpacesBetweenBrackets(ByVal iStr As String) As String
            ' Walks the string once and deletes runs of plain spaces that sit between a ">" and
            ' the next "<". So "<a>  <b> x <c>" becomes "<a><b> x <c>": the gap before "x" is
            ' kept, because any character other than a space resets the search. Tabs and line
            ' breaks count as such characters, so a gap containing them is kept in full.
            Dim lParseInput As String = iStr
            Dim lStrChar As String = ""
            Dim lLen As Integer = lParseInput.Length
            Dim lClosingIdx As Integer = 0
            Dim lOpeningIdx As Integer = 0
            Dim lFoundClosing As Boolean = False

            While lOpeningIdx < lLen
                lStrChar = lParseInput.Substring(lOpeningIdx, 1)
                Select Case lStrChar
                    Case ">"
                        ' lClosingIdx is the first index after the ">", where a removable gap
                        ' would begin. A later ">" moves it forward, so only the last ">" before a
                        ' "<" counts.
                        lClosingIdx = lOpeningIdx + 1
                        lFoundClosing = True
                    Case " "
                    Case "<"
                        If lFoundClosing AndAlso lClosingIdx <> -1 Then
                            ' Trace for "<a>  <b>": the ">" at index 2 sets lClosingIdx to 3,
                            ' indexes 3 and 4 are spaces, and at the "<" on index 5 the two
                            ' characters from index 3 are removed, giving "<a><b>". lLen is
                            ' refreshed so the loop bound matches the shorter string. lOpeningIdx
                            ' is set to 3, the new position of this "<", so the increment below
                            ' moves on to the character after it. An adjacent "><" gives a count
                            ' of 0 and removes nothing.
                            lParseInput = lParseInput.Remove(lClosingIdx, lOpeningIdx - lClosingIdx)
                            lLen = lParseInput.Length
                            lOpeningIdx = lClosingIdx
                            ' Setting lClosingIdx to -1 and clearing the flag below means the same
                            ' ">" cannot trigger a second removal.
                            lClosingIdx = -1
                        End If
                        lFoundClosing = False
                    Case Else
                        lFoundClosing = False
                End Select

                lOpeningIdx = lOpeningIdx + 1
            End While

            Return lParseInput
        End Function


        ''*****************************************************************************
        '*   Beschreibung: Ein SpaceSpace soll sichtbar werden, d.H. Entities eingefügt
        '*****************************************************************************
        Public Overloads Shared Function UCChars2UCEntities(ByVal iStr As String) As String

            ' Input is expected to contain no "&#" yet, and Log.Debug.Assert reports when it does.
            ' The replacement below does not depend on that check.
            Log.Debug.Assert(iStr.IndexOf("&#") = -1, "No information provided", "")

            ' Only U+00A0 is turned into a reference, e.g. "a" & ChrW(160) & "b" becomes
            ' "a&#160;b". All other characters pass through unchanged.
            Return iStr.Replace("" & ChrW(160), "&#160;")
        End Function

        ''' <summary>
        ''' This method and the three below pass their argument to BExCAServices and return its
        ''' result unchanged. They only make those conversions reachable through WADHTMLEntities.
        ''' </summary>
        Public Shared Function StringUCEntityEncodeIfNecessary(ByVal iStr As String) As String
            Return dramevel.bi.et.common.BExCAServices.StringUCEntityEncodeIfNecessary(iStr)
        End Function

        Public Shared Function UCChars2UCNumberEntities(ByVal istr As String) As String
            Return common.BExCAServices.UCChars2UCNumberEntities(istr)
        End Function

        Public Shared Function StringUCEntityDecodeIfNecessary(ByVal iStr As String) As String
            Return common.BExCAServices.StringUCEntityDecodeIfNecessary(iStr)
        End Function

        Public Shared Function UCNumberEntities2UCChars(ByVal source As String) As String
            Return common.BExCAServices.UCNumberEntities2UCChars(source)
        End Function

        ''********************************************************************
        '*   Beschreibung: Method checks for unicode connection and
        '*                 if required creates a base64 string
        ''********************************************************************
        Public Shared Function EncodeXMLBase64IfRequired(ByVal iString As String) As String

            Dim lString As String
            ' Base64 encoding through EscapingServices.encodeUTF8Base64 is applied only when the
            ' connection from CommunicationFactory reports isUnicodeABAPStack as False. When the
            ' flag is True, the text is returned as given. The flag is read on every call, so the
            ' same input can come back in either form depending on the current connection.
            If Not Communication.CommunicationFactory.SAPConnection.isUnicodeABAPStack Then
                lString = dramevel.bi.et.common.EscapingServices.encodeUTF8Base64(iString)
            Else
                lString = iString
            End If

            Return lString
        End Function

        ''********************************************************************
        '*   Beschreibung: Method checks for unicode connection and
        '*                 if required creates a decoded string out of a base64 string
        ''********************************************************************
        Public Shared Function decodeXMLBase64IfRequired(ByVal iString As String) As String

            ' StripBOM from BExFileServices runs first, so a leading byte-order mark does not hide
            ' the "<" checked next. iString is ByVal, so this reassignment does not reach the
            ' caller.
            iString = BExFileServices.StripBOM(iString)

            Dim lString As String

            ' The first character decides the format. Text starting with "<" or a space is taken
            ' as plain XML and returned as is; anything else is treated as Base64. So text
            ' starting with a tab, a line break or any other character goes down the decode path.
            If iString.StartsWith("<") Or iString.StartsWith(" ") Then
                lString = iString
            Else
                ' If decoding throws, the full input is written to the log and then returned
                ' undecoded. The caller thus receives either the decoded text or the original
                ' string, without the decoding exception.
                Try
                    'Base64-Format is UTF8-enabled -> special decoding needed
                    lString = common.EscapingServices.decodeUTF8Base64(iString)
                Catch e As Exception
                    Log.Debug.Exception("Illegal Format in presumed base64 encoding: " + iString, e)
                    lString = iString
                End Try
            End If

            Return lString
        End Function


#Region "Helper for Entities"

        ''' <summary>
        ''' Does the reverse of HTMLEntities2UnicodeEntities: each character in the table is
        ''' replaced by its named entity, so ChrW(233) becomes "&amp;eacute;" and ChrW(160) becomes
        ''' "&amp;nbsp;". The string is rewritten in place through ByRef. An existing "&amp;" is not
        ''' escaped, so text such as "&amp;amp;" or "&amp;#233;" already in the input is kept as it
        ''' was.
        ''' </summary>
        Public Sub ReplaceEntities(ByRef lhtml As String)
            ' Every inserted name is plain ASCII, and none of the table's characters is ASCII. No
            ' later row can match text written by an earlier one, so the order of rows does not
            ' change the result.
            Replaceentity("&nbsp;", 160, lhtml)
            Replaceentity("&iexcl;", 161, lhtml)
            Replaceentity("&cent;", 162, lhtml)
            Replaceentity("&pound;", 163, lhtml)
            Replaceentity("&curren;", 164, lhtml)
            Replaceentity("&yen;", 165, lhtml)
            Replaceentity("&brvbar;", 166, lhtml)
            Replaceentity("&sect;", 167, lhtml)
            Replaceentity("&uml;", 168, lhtml)
            Replaceentity("&copy;", 169, lhtml)
            Replaceentity("&ordf;", 170, lhtml)
            Replaceentity("&laquo;", 171, lhtml)
            Replaceentity("&not;", 172, lhtml)
            Replaceentity("&shy;", 173, lhtml)
            Replaceentity("&reg;", 174, lhtml)
            Replaceentity("&macr;", 175, lhtml)
            Replaceentity("&deg;", 176, lhtml)
            Replaceentity("&plusmn;", 177, lhtml)
            Replaceentity("&sup2;", 178, lhtml)
            Replaceentity("&sup3;", 179, lhtml)
            Replaceentity("&acute;", 180, lhtml)
            Replaceentity("&micro;", 181, lhtml)
            Replaceentity("&para;", 182, lhtml)
            Replaceentity("&middot;", 183, lhtml)
            Replaceentity("&cedil;", 184, lhtml)
            Replaceentity("&sup1;", 185, lhtml)
            Replaceentity("&ordm;", 186, lhtml)
            Replaceentity("&raquo;", 187, lhtml)
            Replaceentity("&frac14;", 188, lhtml)
            Replaceentity("&frac12;", 189, lhtml)
            Replaceentity("&frac34;", 190, lhtml)
            Replaceentity("&iquest;", 191, lhtml)
            Replaceentity("&Agrave;", 192, lhtml)
            Replaceentity("&Aacute;", 193, lhtml)
            Replaceentity("&Acirc;", 194, lhtml)
            Replaceentity("&Atilde;", 195, lhtml)
            Replaceentity("&Auml;", 196, lhtml)
            Replaceentity("&Aring;", 197, lhtml)
            Replaceentity("&AElig;", 198, lhtml)
            Replaceentity("&Ccedil;", 199, lhtml)
            Replaceentity("&Egrave;", 200, lhtml)
            Replaceentity("&Eacute;", 201, lhtml)
            Replaceentity("&Ecirc;", 202, lhtml)
            Replaceentity("&Euml;", 203, lhtml)
            Replaceentity("&Igrave;", 204, lhtml)
            Replaceentity("&Iacute;", 205, lhtml)
            Replaceentity("&Icirc;", 206, lhtml)
            Replaceentity("&Iuml;", 207, lhtml)
            Replaceentity("&ETH;", 208, lhtml)
            Replaceentity("&Ntilde;", 209, lhtml)
            Replaceentity("&Ograve;", 210, lhtml)
            Replaceentity("&Oacute;", 211, lhtml)
            Replaceentity("&Ocirc;", 212, lhtml)
            Replaceentity("&Otilde;", 213, lhtml)
            Replaceentity("&Ouml;", 214, lhtml)
            Replaceentity("&times;", 215, lhtml)
            Replaceentity("&Oslash;", 216, lhtml)
            Replaceentity("&Ugrave;", 217, lhtml)
            Replaceentity("&Uacute;", 218, lhtml)
            Replaceentity("&Ucirc;", 219, lhtml)
            Replaceentity("&Uuml;", 220, lhtml)
            Replaceentity("&Yacute;", 221, lhtml)
            Replaceentity("&THORN;", 222, lhtml)
            Replaceentity("&szlig;", 223, lhtml)
            Replaceentity("&agrave;", 224, lhtml)
            Replaceentity("&aacute;", 225, lhtml)
            Replaceentity("&acirc;", 226, lhtml)
            Replaceentity("&atilde;", 227, lhtml)
            Replaceentity("&auml;", 228, lhtml)
            Replaceentity("&aring;", 229, lhtml)
            Replaceentity("&aelig;", 230, lhtml)
            Replaceentity("&ccedil;", 231, lhtml)
            Replaceentity("&egrave;", 232, lhtml)
            Replaceentity("&eacute;", 233, lhtml)
            Replaceentity("&ecirc;", 234, lhtml)
            Replaceentity("&euml;", 235, lhtml)
            Replaceentity("&igrave;", 236, lhtml)
            Replaceentity("&iacute;", 237, lhtml)
            Replaceentity("&icirc;", 238, lhtml)
            Replaceentity("&iuml;", 239, lhtml)
            Replaceentity("&eth;", 240, lhtml)
            Replaceentity("&ntilde;", 241, lhtml)
            Replaceentity("&ograve;", 242, lhtml)
            Replaceentity("&oacute;", 243, lhtml)
            Replaceentity("&ocirc;", 244, lhtml)
            Replaceentity("&otilde;", 245, lhtml)
            Replaceentity("&ouml;", 246, lhtml)
            Replaceentity("&divide;", 247, lhtml)
            Replaceentity("&oslash;", 248, lhtml)
            Replaceentity("&ugrave;", 249, lhtml)
            Replaceentity("&uacute;", 250, lhtml)
            Replaceentity("&ucirc;", 251, lhtml)
            Replaceentity("&uuml;", 252, lhtml)
            Replaceentity("&yacute;", 253, lhtml)
            Replaceentity("&thorn;", 254, lhtml)
            Replaceentity("&yuml;", 255, lhtml)
            Replaceentity("&fnof;", 402, lhtml)
            Replaceentity("&Alpha;", 913, lhtml)
            Replaceentity("&Beta;", 914, lhtml)
            Replaceentity("&Gamma;", 915, lhtml)
            Replaceentity("&Delta;", 916, lhtml)
            Replaceentity("&Epsilon;", 917, lhtml)
            Replaceentity("&Zeta;", 918, lhtml)
            Replaceentity("&Eta;", 919, lhtml)
            Replaceentity("&Theta;", 920, lhtml)
            Replaceentity("&Iota;", 921, lhtml)
            Replaceentity("&Kappa;", 922, lhtml)
            Replaceentity("&Lambda;", 923, lhtml)
            Replaceentity("&Mu;", 924, lhtml)
            Replaceentity("&Nu;", 925, lhtml)
            Replaceentity("&Xi;", 926, lhtml)
            Replaceentity("&Omicron;", 927, lhtml)
            Replaceentity("&Pi;", 928, lhtml)
            Replaceentity("&Rho;", 929, lhtml)
            Replaceentity("&Sigma;", 931, lhtml)
            Replaceentity("&Tau;", 932, lhtml)
            Replaceentity("&Upsilon;", 933, lhtml)
            Replaceentity("&Phi;", 934, lhtml)
            Replaceentity("&Chi;", 935, lhtml)
            Replaceentity("&Psi;", 936, lhtml)
            Replaceentity("&Omega;", 937, lhtml)
            Replaceentity("&alpha;", 945, lhtml)
            Replaceentity("&beta;", 946, lhtml)
            Replaceentity("&gamma;", 947, lhtml)
            Replaceentity("&delta;", 948, lhtml)
            Replaceentity("&epsilon;", 949, lhtml)
            Replaceentity("&zeta;", 950, lhtml)
            Replaceentity("&eta;", 951, lhtml)
            Replaceentity("&theta;", 952, lhtml)
            Replaceentity("&iota;", 953, lhtml)
            Replaceentity("&kappa;", 954, lhtml)
            Replaceentity("&lambda;", 955, lhtml)
            Replaceentity("&mu;", 956, lhtml)
            Replaceentity("&nu;", 957, lhtml)
            Replaceentity("&xi;", 958, lhtml)
            Replaceentity("&omicron;", 959, lhtml)
            Replaceentity("&pi;", 960, lhtml)
            Replaceentity("&rho;", 961, lhtml)
            Replaceentity("&sigmaf;", 962, lhtml)
            Replaceentity("&sigma;", 963, lhtml)
            Replaceentity("&tau;", 964, lhtml)
            Replaceentity("&upsilon;", 965, lhtml)
            Replaceentity("&phi;", 966, lhtml)
            Replaceentity("&chi;", 967, lhtml)
            Replaceentity("&psi;", 968, lhtml)
            Replaceentity("&omega;", 969, lhtml)
            Replaceentity("&thetasym;", 977, lhtml)
            Replaceentity("&upsih;", 978, lhtml)
            Replaceentity("&piv;", 982, lhtml)
            Replaceentity("&bull;", 8226, lhtml)
            Replaceentity("&hellip;", 8230, lhtml)
            Replaceentity("&prime;", 8242, lhtml)
            Replaceentity("&Prime;", 8243, lhtml)
            Replaceentity("&oline;", 8254, lhtml)
            Replaceentity("&frasl;", 8260, lhtml)
            Replaceentity("&weierp;", 8472, lhtml)
            Replaceentity("&image;", 8465, lhtml)
            Replaceentity("&real;", 8476, lhtml)
            Replaceentity("&trade;", 8482, lhtml)
            Replaceentity("&alefsym;", 8501, lhtml)
            Replaceentity("&larr;", 8592, lhtml)
            Replaceentity("&uarr;", 8593, lhtml)
            Replaceentity("&rarr;", 8594, lhtml)
            Replaceentity("&darr;", 8595, lhtml)
            Replaceentity("&harr;", 8596, lhtml)
            Replaceentity("&crarr;", 8629, lhtml)
            Replaceentity("&lArr;", 8656, lhtml)
            Replaceentity("&uArr;", 8657, lhtml)
            Replaceentity("&rArr;", 8658, lhtml)
            Replaceentity("&dArr;", 8659, lhtml)
            Replaceentity("&hArr;", 8660, lhtml)
            Replaceentity("&forall;", 8704, lhtml)
            Replaceentity("&part;", 8706, lhtml)
            Replaceentity("&exist;", 8707, lhtml)
            Replaceentity("&empty;", 8709, lhtml)
            Replaceentity("&nabla;", 8711, lhtml)
            Replaceentity("&isin;", 8712, lhtml)
            Replaceentity("&notin;", 8713, lhtml)
            Replaceentity("&ni;", 8715, lhtml)
            Replaceentity("&prod;", 8719, lhtml)
            Replaceentity("&sum;", 8721, lhtml)
            Replaceentity("&minus;", 8722, lhtml)
            Replaceentity("&lowast;", 8727, lhtml)
            Replaceentity("&radic;", 8730, lhtml)
            Replaceentity("&prop;", 8733, lhtml)
            Replaceentity("&infin;", 8734, lhtml)
            Replaceentity("&ang;", 8736, lhtml)
            Replaceentity("&and;", 8743, lhtml)
            Replaceentity("&or;", 8744, lhtml)
            Replaceentity("&cap;", 8745, lhtml)
            Replaceentity("&cup;", 8746, lhtml)
            Replaceentity("&int;", 8747, lhtml)
            Replaceentity("&there4;", 8756, lhtml)
            Replaceentity("&sim;", 8764, lhtml)
            Replaceentity("&cong;", 8773, lhtml)
            Replaceentity("&asymp;", 8776, lhtml)
            Replaceentity("&ne;", 8800, lhtml)
            Replaceentity("&equiv;", 8801, lhtml)
            Replaceentity("&le;", 8804, lhtml)
            Replaceentity("&ge;", 8805, lhtml)
            Replaceentity("&sub;", 8834, lhtml)
            Replaceentity("&sup;", 8835, lhtml)
            Replaceentity("&nsub;", 8836, lhtml)
            Replaceentity("&sube;", 8838, lhtml)
            Replaceentity("&supe;", 8839, lhtml)
            Replaceentity("&oplus;", 8853, lhtml)
            Replaceentity("&otimes;", 8855, lhtml)
            Replaceentity("&perp;", 8869, lhtml)
            Replaceentity("&sdot;", 8901, lhtml)
            Replaceentity("&lceil;", 8968, lhtml)
            Replaceentity("&rceil;", 8969, lhtml)
            Replaceentity("&lfloor;", 8970, lhtml)
            Replaceentity("&rfloor;", 8971, lhtml)
            Replaceentity("&lang;", 9001, lhtml)
            Replaceentity("&rang;", 9002, lhtml)
            Replaceentity("&loz;", 9674, lhtml)
            Replaceentity("&spades;", 9824, lhtml)
            Replaceentity("&clubs;", 9827, lhtml)
            Replaceentity("&hearts;", 9829, lhtml)
            Replaceentity("&diams;", 9830, lhtml)
            Replaceentity("&OElig;", 338, lhtml)
            Replaceentity("&oelig;", 339, lhtml)
            Replaceentity("&Scaron;", 352, lhtml)
            Replaceentity("&scaron;", 353, lhtml)
            Replaceentity("&Yuml;", 376, lhtml)
            Replaceentity("&circ;", 710, lhtml)
            Replaceentity("&tilde;", 732, lhtml)
            Replaceentity("&ensp;", 8194, lhtml)
            Replaceentity("&emsp;", 8195, lhtml)
            Replaceentity("&thinsp;", 8201, lhtml)
            Replaceentity("&zwnj;", 8204, lhtml)
            Replaceentity("&zwj;", 8205, lhtml)
            Replaceentity("&lrm;", 8206, lhtml)
            Replaceentity("&rlm;", 8207, lhtml)
            Replaceentity("&ndash;", 8211, lhtml)
            Replaceentity("&mdash;", 8212, lhtml)
            Replaceentity("&lsquo;", 8216, lhtml)
            Replaceentity("&rsquo;", 8217, lhtml)
            Replaceentity("&sbquo;", 8218, lhtml)
            Replaceentity("&ldquo;", 8220, lhtml)
            Replaceentity("&rdquo;", 8221, lhtml)
            Replaceentity("&bdquo;", 8222, lhtml)
            Replaceentity("&dagger;", 8224, lhtml)
            Replaceentity("&Dagger;", 8225, lhtml)
            Replaceentity("&permil;", 8240, lhtml)
            Replaceentity("&lsaquo;", 8249, lhtml)
            Replaceentity("&rsaquo;", 8250, lhtml)
            Replaceentity("&euro;", 8364, lhtml)
        End Sub

        ''' <summary>
        ''' Replaces each occurrence of the single character ChrW(iCHR) in cHTML with the entity
        ''' text iStr, using the Visual Basic Replace function, and writes the result back through
        ''' ByRef. Any exception is caught and discarded without logging. A failing row therefore
        ''' leaves cHTML as it was, and the remaining rows still run.
        ''' </summary>
        Private Sub Replaceentity(ByVal iStr As String, ByVal iCHR As Integer, ByRef cHTML As String)
            Try
                Dim lNotUCChar As String

                ' ChrW accepts values up to 65535, and every code point in the table is below
                ' that, so each call yields exactly one UTF-16 character to search for.
                lNotUCChar = ChrW(iCHR)

                cHTML = Replace(cHTML, lNotUCChar, iStr)


            Catch ex As Exception
            End Try
        End Sub

#End Region

    End Class


End Namespace
