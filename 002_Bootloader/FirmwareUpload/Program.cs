using System;
using System.Windows.Forms;

namespace Bootloader
{
    static class Program
    {
        /// <summary>
        /// Firmware Upload Programm: runs frmBootloader.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new frmBootloader());
        }
    }
}
