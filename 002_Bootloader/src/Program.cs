/*
 * Starts the Windows Forms application with visual styles and runs Form1 until it closes.
 */
using System;
using System.Windows.Forms;

namespace Bootloader
{
    static class Program
    {
        /// <summary>
        /// Bootloader PIC16f887: runs Form1.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new Form1());
        }
    }
}
