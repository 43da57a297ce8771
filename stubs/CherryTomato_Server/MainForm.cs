// STAND-IN for the licence server's licence form (CherryTomato_Server.MainForm), a licence component
// that can't be had. Only the members the tray program calls. As a licence server's stand-in it always
// refuses: no licence is ever valid, no evaluation days are left, the licence is granted to nobody and
// validLicenseEvent is never raised. No key, setting or date changes that.
using System;
using System.Windows.Forms;

namespace CherryTomato_Server
{
    public class MainForm : Form
    {
        public delegate void ValidLicenseEventHandler(bool granted);

        /// <summary>Never raised: no licence is granted.</summary>
        public event ValidLicenseEventHandler validLicenseEvent;

        /// <summary>The form's timer (its owner switches it on and off).</summary>
        public Timer timer = new Timer();

        public MainForm()
        {
            Text = "RALVAVAN License";
            Controls.Add(new Label { Dock = DockStyle.Fill, Text = "No valid licence." });
            // the owner keeps this form: closing it only hides it
            FormClosing += delegate(object sender, FormClosingEventArgs e)
            {
                if (e.CloseReason == CloseReason.UserClosing) { e.Cancel = true; Visible = false; }
            };
        }

        public bool isValidLicense() { return false; }

        /// <summary>No evaluation days: the evaluation has expired.</summary>
        public int evaluationDaysLeft() { return -1; }

        public string grantedTo() { return ""; }
    }
}
