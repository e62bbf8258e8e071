//=========================================================
// Package   : KWT
// File      : Program.cs
// Class     : internal static class Program
// Created   : 11.01.2012
//
// Main program containing the application's
// main entry point
//=========================================================

using System;
using System.Windows.Forms;

namespace Kwt
{
internal static class Program
{
    /// <summary>
    /// Windows Forms needs a single-threaded apartment for its COM-based features, such as the
    /// clipboard and common dialogs.
    /// </summary>
    [STAThread]
    static void Main()
    {
        // Registered before Application.Run, so an exception that reaches the application domain
        // unhandled while the form runs is traced by Handler.
        AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(Handler);
        Application.EnableVisualStyles();
        Application.SetCompatibleTextRenderingDefault(false);
        Application.Run(new FormKwt());
    }

    static private void Handler(object sender, UnhandledExceptionEventArgs args)
    {
        String methName = "Handler";
        KwtTrace trace = KwtTrace.GetInstance("Program");
        Exception e = (Exception) args.ExceptionObject;
        trace.Error(methName, "Unhandled Exception: " + 
               e.Message + Environment.NewLine +
               "Runtime terminating: " + args.IsTerminating.ToString());
        trace.TraceThrowable(methName, e);
        // Flushing pushes buffered trace output out even when the runtime is terminating right
        // after this handler.
        System.Diagnostics.Trace.Flush();
    }
}
}
