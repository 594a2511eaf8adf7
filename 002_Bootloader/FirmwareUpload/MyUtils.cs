/*
 * Shows message boxes titled with the application's product name: information and error boxes with
 * an OK button only, and a Yes/No question whose answer is returned as a DialogResult.
 */
using System.Windows.Forms;

namespace Util
{
    /// <summary>
    /// The message boxes of the upload program.
    /// </summary>
    public static class MyUtils
    {
        public static void MessageInfo(string text)
        {
            MessageBox.Show(text, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        public static void MessageError(string text)
        {
            MessageBox.Show(text, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error);
        }

        public static DialogResult MessageQuestion(string text)
        {
            return MessageBox.Show(text, Application.ProductName, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
        }
    }
}
