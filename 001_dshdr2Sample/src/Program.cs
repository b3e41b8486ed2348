/*
 * Runs formMain as the main window of a Windows Forms message loop.
 */
using System;
using System.Windows.Forms;

namespace dshdr2Sample
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.Run(new formMain());
        }
    }
}
