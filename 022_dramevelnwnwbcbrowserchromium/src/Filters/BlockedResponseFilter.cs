using System.Text;
using CefSharp;
using System;
using System.IO;

namespace dramevel.nw.nwbc.browser.chromium.Filters
{
  /// <summary>
  /// Response filter for blocked content based in the CefSharp DownloadResponseFilter which writes the error text to the 
  /// response.
  /// </summary>
  public class BlockedResponseFilter : IResponseFilter
  {
    private readonly string _errorText;
    private bool _firstCall = true;
    private static readonly Encoding Encoding = Encoding.UTF8;

    public BlockedResponseFilter(string errorText)
    {
      _errorText = errorText;
    }

    bool IResponseFilter.InitFilter()
    {
      return true;
    }

    FilterStatus IResponseFilter.Filter(Stream dataIn, out long dataInRead, Stream dataOut, out long dataOutWritten)
    {
      // All input is reported as read, so the original body is dropped.
      dataInRead = dataIn?.Length ?? 0;
      dataOutWritten = 0;

      // The error text is written only on the first call; later calls write nothing and report
      // Done.
      if (_firstCall)
      {
        // The size passed is the UTF-8 byte count, not the character count.
        WriteString(_errorText, Encoding.GetByteCount(_errorText), dataOut, ref dataOutWritten);
        _firstCall = false;
      }
      return FilterStatus.Done;
    }
    
    private void WriteString(string str, int stringSize, Stream dataOut, ref long dataOutWritten)
    {
      //ensure we don't try to write more data than we the buffer allows
      var buffer = dataOut.Length - dataOutWritten;
      // Text longer than the output buffer is cut off. For example, a 4096-byte buffer and a
      // 5000-byte message write the first 4096 bytes, and Done ends the stream.
      var maxWrite = Math.Min(stringSize, buffer);
      if (maxWrite > 0)
      {
        var bytes = Encoding.GetBytes(str);
        dataOut.Write(bytes, 0, (int) maxWrite);
        dataOutWritten += maxWrite;
      }
    }

    public void Dispose()
    {

    }
  }
}
