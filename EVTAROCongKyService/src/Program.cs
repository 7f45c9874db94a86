/*
 * Runs the gateway window, frmMain, on a single-threaded apartment message loop.
 */
using System;
using System.Windows.Forms;

namespace EVTARO.CongKyService
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new frmMain());
        }
    }
}
