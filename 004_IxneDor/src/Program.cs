/*
 * Starts the Windows Forms message loop with an EntitiesDlg as its main window.
 */
using System;
using System.Windows.Forms;

namespace IxneDor
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.Run(new EntitiesDlg());
        }
    }
}
