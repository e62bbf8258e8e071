using System;

namespace Kwt
{
  /// <summary>
  /// Trace of one class. Lines go to System.Diagnostics.Trace; FormKwt adds the trace file as a listener
  /// when the Trace setting is on.
  /// </summary>
  internal class KwtTrace
  {
    private string className;

    private KwtTrace(string pClassName)
    {
      this.className = pClassName;
    }

    public static KwtTrace GetInstance(string pClassName)
    {
      return new KwtTrace(pClassName);
    }

    public void Path(string pMethod, string pText) { Write("PATH ", pMethod, pText); }

    public void Debug(string pMethod, string pText) { Write("DEBUG", pMethod, pText); }

    public void Log(string pMethod, string pText) { Write("LOG  ", pMethod, pText); }

    public void Error(string pMethod, string pText) { Write("ERROR", pMethod, pText); }

    public void TraceThrowable(string pMethod, Exception pExc) { Write("ERROR", pMethod, pExc.ToString()); }

    private void Write(string pLevel, string pMethod, string pText)
    {
      System.Diagnostics.Trace.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + KwtConst.SPACE + pLevel +
        KwtConst.SPACE + className + KwtConst.DOT + pMethod + ": " + pText);
    }
  }
}
