using System;
using System.Windows.Forms;

namespace LocalRalvavanAccounts
{
    static class Program
    {
        /// <summary>
        /// Shows the local RALVAVAN accounts (started by the tray app's account selection).
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.Run(new Form2());
        }
    }
}
