/*
 * Rewrites an HTML response while CefSharp streams it, adding one script tag to the document head.
 * Each Filter call decodes the incoming chunk with a decoder kept across calls. On the first chunk
 * it may switch encoding to a meta charset. It inserts the tag into the first chunk that has text
 * and re-encodes the result into the output buffer. Bytes that do not fit are held in an overflow
 * list, written first on the next call, and make the filter return NeedMoreData until they are
 * drained.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using dramevel.nw.nwbc.browser.chromium.util;
using CefSharp;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;

namespace dramevel.nw.nwbc.browser.chromium.Filters
{
    public class InjectInlineScriptResponseFilter : IResponseFilter
    {
        /// <summary>
        /// Per instance, so the charset and encoding set by one filter instance belong to its own
        /// response only.
        /// </summary>
        private string _charsetHttp;
        /// <summary>
        /// Starts as UTF-8 and is replaced by the constructor's charset or, on the first chunk, by
        /// a charset found in the HTML.
        /// </summary>
        private Encoding _encoding = Encoding.UTF8;
        /// <summary>
        /// Created lazily on the first Filter call and reused, so a multi-byte character split
        /// across two chunks is decoded once its last byte arrives.
        /// </summary>
        private Decoder _decoder;
        private readonly string _scriptToInject;

        private const string Doctype = "<!DOCTYPE";
        private const string Html = "<html";
        private const string Head = "<head>";

        private bool _injectionDone;
        
        private bool _encodingDone;

        private readonly StringBuilder _sbDataIn;
        private readonly StringBuilder _sbDataOut;
        /// <summary>
        /// Encoded bytes that did not fit the output buffer, kept in order until a later call
        /// writes them.
        /// </summary>
        private readonly List<byte> _overflow = new List<byte>();

        public InjectInlineScriptResponseFilter(string jsFileName, string nonceValue, string charset)
        {
            _sbDataIn = new StringBuilder();
            _sbDataOut = new StringBuilder();

            // With nonce "abc" and file "x.js" the tag becomes <script nonce="abc" src="x.js"
            // type="text/javascript"></script>; without a nonce the single space keeps "<script
            // src=" well formed.
            var nonce = " ";
            if(nonceValue.IsSet())
            {
                nonce = " nonce=\"" + nonceValue + "\" ";
            }
            
            _scriptToInject = "";
            _scriptToInject += "<script" + nonce + "src=\"" + jsFileName + "\" type=\"text/javascript\"></script>";
            
            if (CharsetHelper.UseDynamicEncoding)
            {
                _charsetHttp = charset;
                _encoding = CharsetHelper.GetEncodingWithFallback(_charsetHttp);
            }
            else
            {
                _encoding = Encoding.UTF8;
                // Marking encoding as done here means the first chunk is never scanned for a meta
                // charset.
                _encodingDone = true;
            }
        }

        bool IResponseFilter.InitFilter()
        {
            return true;
        }

        FilterStatus IResponseFilter.Filter(Stream dataIn, out long dataInRead, Stream dataOut, out long dataOutWritten)
        {
            // Every call reports the whole input as read, because the chunk is fully copied and
            // decoded below.
            dataInRead = dataIn?.Length ?? 0;
            dataOutWritten = 0;

            // Leftover bytes from the previous call go out before new data so the output keeps its
            // order.
            if (_overflow.Count > 0)
            {
                WriteOverflow(dataOut, ref dataOutWritten);
            }

            var dataInMemoryStream = new MemoryStream();
            dataIn?.CopyTo(dataInMemoryStream);

            var dataInBytes = dataInMemoryStream.ToArray();

            if (_decoder == null)
            {
                _decoder = _encoding.GetDecoder();
            }
            var dataInString = DecodeChunk(dataInBytes);

            // try to get charset from meta header, if not set in http response
            if (!_encodingDone && !_charsetHttp.IsSet())
            {
                var charset = CharsetHelper.GetCharsetFromHtmlDocument(dataInString);
                var encoding = CharsetHelper.GetEncodingWithFallback(charset);
                // The chunk is decoded again from the same bytes with a fresh decoder, because the
                // first pass used the old encoding.
                if (!encoding.Equals(Encoding.UTF8))
                {
                    _encoding = encoding;
                    _decoder = _encoding.GetDecoder();
                    dataInString = DecodeChunk(dataInBytes);
                }
            }

            // Set after the first chunk in every case, so meta charset detection runs at most once
            // per response.
            _encodingDone = true;

            // The flag limits insertion to the first chunk that has text, so later chunks pass
            // through unchanged.
            if (dataInString.IsSet() && !_injectionDone)
            {
                if (dataInString.Contains(Head))
                {
                    var headIdx = dataInString.IndexOf(Head, StringComparison.InvariantCultureIgnoreCase);
                    // The tag goes right after "<head>", so it comes before any other head
                    // content.
                    dataInString = dataInString.Insert(headIdx + Head.Length, _scriptToInject);
                }
                else
                {
                    int htmlIdx;
                    // If neither marker is found, this stays -1 and the head block is inserted at
                    // position 0, the start of the chunk.
                    var closingTagIdx = -1;
                    if (dataInString.Contains(Html))
                    {
                        htmlIdx = dataInString.IndexOf(Html, StringComparison.InvariantCultureIgnoreCase);
                        closingTagIdx = dataInString.IndexOf(">", htmlIdx, StringComparison.InvariantCultureIgnoreCase);
                    }
                    else if (dataInString.Contains(Doctype))
                    {
                        htmlIdx = dataInString.IndexOf(Doctype, StringComparison.InvariantCultureIgnoreCase);
                        closingTagIdx = dataInString.IndexOf(">", htmlIdx, StringComparison.InvariantCultureIgnoreCase);
                    }
                    string headWithScript;
                    headWithScript = Head + _scriptToInject + "</head>";
                    // For "<html><body>", htmlIdx is 0 and the ">" is at 5, so "<head>…</head>" is
                    // inserted at 6, just inside the html tag.
                    dataInString = dataInString.Insert(closingTagIdx + 1, headWithScript);
                }

                _injectionDone = true;
            }

            // store overflow items where data write in output was too low!
            WriteString(dataInString, dataOut, ref dataOutWritten);
            if (_overflow.Count > 0)
            {
                // NeedMoreData makes CefSharp call Filter again, and that call flushes the
                // overflow first.
                return FilterStatus.NeedMoreData;
            }

            if (Settings.TraceResponseFilter)
            {
                Log<dramevel.nw.nwbc.util.trace.ambit.Ambits.Chrome>.Verbose("Response Data coming from Server: \n\r\n\r" + Convert.ToString(_sbDataIn));
                Log<dramevel.nw.nwbc.util.trace.ambit.Ambits.Chrome>.Verbose("\n\r\n\rResponse Data used in client: \n\r\n\r" + Convert.ToString(_sbDataOut));
            }

            return FilterStatus.Done;
        }

        private string DecodeChunk(byte[] bytes)
        {
            // Sizes the buffer from the decoder's own count, so bytes it holds back for an
            // incomplete character are not turned into output yet.
            var chars = new char[_decoder.GetCharCount(bytes, 0, bytes.Length)];
            var count = _decoder.GetChars(bytes, 0, bytes.Length, chars, 0);
            return new string(chars, 0, count);
        }

        private void WriteOverflow(Stream dataOut, ref long dataOutWritten)
        {
            // Space is the stream length minus what this call has already written, so a second
            // write in the same call only gets the rest.
            var dataOutSpaceAvailable = dataOut.Length - dataOutWritten;
            var dataOutWriteable = Math.Min(_overflow.Count, dataOutSpaceAvailable);

            if (dataOutWriteable > 0)
            {
                GetTraceDataOut(_overflow.ToArray(), 0, (int)dataOutWriteable);
                dataOut.Write(_overflow.ToArray(), 0, (int) dataOutWriteable);
                dataOutWritten += dataOutWriteable;
            }

            if (dataOutWriteable < _overflow.Count)
            {
                // Only the written prefix is removed; for 10 pending bytes and 4 free, 6 stay for
                // the next call.
                _overflow.RemoveRange(0, (int) dataOutWriteable);
            }
            else
            {
                _overflow.Clear();
            }
        }

        private void WriteString(string str, Stream dataOut, ref long dataOutWritten)
        {
            // The text is re-encoded with the current encoding, which can differ from UTF-8 after
            // charset detection.
            var bytes = _encoding.GetBytes(str);
            var len = bytes.Length;

            var dataOutSpaceAvailable = dataOut.Length - dataOutWritten;
            var dataOutWriteable = Math.Min(len, dataOutSpaceAvailable);

            if (dataOutWriteable > 0)
            {
                GetTraceDataOut(bytes, 0, (int) dataOutWriteable);
                dataOut.Write(bytes, 0, (int) dataOutWriteable);
                dataOutWritten += dataOutWriteable;
            }

            if (dataOutWriteable < len)
            {
                // The tail that did not fit is added after any overflow left from this call's
                // earlier flush, which keeps the byte order.
                _overflow.AddRange(bytes.SubArray((int) dataOutWriteable, (int) (len - dataOutWriteable)));
            }
        }

        private void GetTraceDataOut(byte[] bytes, int startIdx, int length)
        {
            // Each byte is appended as one char, so with tracing on the trace shows bytes rather
            // than decoded characters.
            if (Settings.TraceResponseFilter)
            {
                for (int i = startIdx; i < startIdx + length; i++)
                {
                    _sbDataOut.Append(Convert.ToChar(bytes[i]));
                }
            }
        }

        public void Dispose()
        {
        }
    }
}
