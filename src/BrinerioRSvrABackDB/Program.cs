using System;
using System.Windows.Forms;

namespace BrinerioRSvrABackDB
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Application.Run(new frmMain());
        }
    }
}
