/*
 * Enables visual styles, then runs a new Form1 as the main window until it closes.
 */
using System;
using System.Windows.Forms;

namespace _022121_00_R10_00
{
    internal static class Program
    {
        [STAThread]
        private static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new Form1());
        }
    }
}
