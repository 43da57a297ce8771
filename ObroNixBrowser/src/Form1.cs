/*
 * Shows a saved e-mail: a read-only header box docked at the top, with the read-only body filling
 * the rest. Callers fill it through headerText and bodyText, and showUp shows it topmost.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ObroNix
{
    /// <summary>
    /// The e-mail preview shown beside the portfolio list: the saved mail's header above its body.
    /// </summary>
    public class Form1 : Form
    {
        private TextBox textBox_header;
        private RichTextBox richTextBox_body;

        public Form1()
        {
            InitializeComponent();
        }

        public void headerText(string text)
        {
            textBox_header.Text = text;
        }

        public void bodyText(string text)
        {
            richTextBox_body.Text = text;
        }

        /// <summary>
        /// Back to the preview's normal size.
        /// </summary>
        public void smallSize()
        {
            // Size includes the border, so this window ends up a little smaller than its starting
            // 300x400 client area.
            this.Size = new Size(300, 400);
        }

        /// <summary>
        /// Shows the preview on top of the other windows.
        /// </summary>
        public void showUp()
        {
            this.TopMost = true;
            this.Show();
        }

        private void InitializeComponent()
        {
            this.textBox_header = new System.Windows.Forms.TextBox();
            this.richTextBox_body = new System.Windows.Forms.RichTextBox();
            this.SuspendLayout();
            // 
            // textBox_header
            // 
            this.textBox_header.BackColor = System.Drawing.Color.LightYellow;
            this.textBox_header.Dock = System.Windows.Forms.DockStyle.Top;
            this.textBox_header.Multiline = true;
            this.textBox_header.Name = "textBox_header";
            this.textBox_header.ReadOnly = true;
            this.textBox_header.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.textBox_header.Size = new System.Drawing.Size(300, 80);
            // 
            // richTextBox_body
            // 
            this.richTextBox_body.BackColor = System.Drawing.Color.White;
            this.richTextBox_body.Dock = System.Windows.Forms.DockStyle.Fill;
            this.richTextBox_body.Name = "richTextBox_body";
            this.richTextBox_body.ReadOnly = true;
            // 
            // Form1
            // 
            this.ClientSize = new System.Drawing.Size(300, 400);
            this.Controls.Add(this.richTextBox_body);
            this.Controls.Add(this.textBox_header);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow;
            this.Name = "Form1";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.Text = "E-mail";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
