/*
 * Entry point: enables visual styles and runs the file-association dialog on an STA thread until
 * it closes.
 */
using NorlaZo.Forms;
using System;
using System.Windows.Forms;

namespace NorlaZo;

internal static class Program
{
    [STAThread]
    static void Main()
    {
        Application.EnableVisualStyles();
        Application.SetCompatibleTextRenderingDefault(false);
        Application.Run(new frmMain());
    }
}
