/*
 * Shows a licence nag that keeps coming back. When the user closes it, it is hidden instead and a
 * 600000 ms (ten-minute) timer starts. The tick shows and activates it again while nagging is
 * true. stopNagging clears the flag and stops the timer, so later closes only hide it. Closes for
 * other reasons go ahead normally.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ObroNix
{
    /// <summary>
    /// The licence nag of the browser: once shown, closing it only hides it and it comes back
    /// after a while, until stopNagging() is called (a licence was granted).
    /// </summary>
    public class Form4 : Form
    {
        private Label label1;
        private Timer timer1;
        private bool nagging = true;

        public Form4()
        {
            InitializeComponent();
        }

        public void stopNagging()
        {
            nagging = false;
            timer1.Enabled = false;
        }

        private void Form4_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                this.Visible = false;
                // Starting the timer only while nagging lets the form be hidden for good after
                // stopNagging.
                timer1.Enabled = nagging;
            }
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            // The timer fires once per hide; only the next user close starts it again.
            timer1.Enabled = false;
            if (nagging)
            {
                this.Show();
                this.Activate();
            }
        }

        private void InitializeComponent()
        {
            this.label1 = new System.Windows.Forms.Label();
            this.timer1 = new System.Windows.Forms.Timer();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label1.Name = "label1";
            this.label1.Text = "This copy of RALVAVAN is not licensed.\r\n\r\nPlease activate your license from the RALVAVAN Control Center (tray icon menu: Activate License).";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // timer1
            // 
            this.timer1.Interval = 600000;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // Form4
            // 
            this.ClientSize = new System.Drawing.Size(360, 140);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Form4";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "RALVAVAN License";
            this.TopMost = true;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form4_FormClosing);
            this.ResumeLayout(false);
        }
    }
}
