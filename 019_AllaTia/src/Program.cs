using System;
using System.Windows.Forms;

namespace AllaTia
{
    static class Program
    {
        /// <summary>
        /// Opens the HTML file named by the first argument for editing, with the language "DE" that the
        /// File>Open menu uses too.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Form1 form = new Form1();
            if (args.Length > 0)
                form.OpenDocument(args[0], false, Form1.SaveMode.SAVEMODE_PROMPT, "DE");
            Application.Run(form);
        }
    }
}
