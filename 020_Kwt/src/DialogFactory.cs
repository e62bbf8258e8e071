/*
 * Shows the application's message boxes with the program title as caption: information, error, and
 * a Yes/No question asking whether to save the named document.
 */
using System.Windows.Forms;

namespace Kwt
{
  static class DialogFactory
  {
    public static void OpenInfoDialog(string pText)
    {
      MessageBox.Show(pText, KwtConst.APPL_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Information);
    }

    public static void OpenErrorDialog(string pText)
    {
      MessageBox.Show(pText, KwtConst.APPL_TITLE, MessageBoxButtons.OK, MessageBoxIcon.Error);
    }

    public static DialogResult OpenAskToSaveDialog(string pDocName)
    {
      return MessageBox.Show("Save changes to '" + pDocName + "'?", KwtConst.APPL_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
    }
  }
}
