using System;
using System.Drawing;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Windows.Forms;

namespace ObroNix
{
    /// <summary>
    /// The RALVAVAN browser window: the pages of the selected RALVAVAN server, with its commands
    /// (select server, select account, portfolio), the tool box, the portfolio and the nag form.
    /// It serves the notebook's remote calls (ObroNixInterface) on BrowserRemotingPort.
    /// </summary>
    public class Form_browser : Form
    {
        public delegate void AccountSelectClickDelegate();
        public delegate void SelectServerEventDelegate();

        /// <summary>Raised by the browser's "Select account" command.</summary>
        public event AccountSelectClickDelegate accountSelectClickEvent;
        /// <summary>Raised by the browser's "Select server" command.</summary>
        public event SelectServerEventDelegate selectServerEvent;

        public Form4 form4 = new Form4();
        public Form toolboxPanel;
        private ThumbNailControl_2_SpawnOff thumbNails = new ThumbNailControl_2_SpawnOff();

        private WebBrowser webBrowser1;
        private ToolStrip toolStrip1;
        private ToolStripButton toolStripButton_server;
        private ToolStripButton toolStripButton_account;
        private ToolStripButton toolStripButton_portfolio;
        private ToolStripLabel toolStripLabel_server;

        // the server's address given to ConnectToServer (its admin pages), and the page last asked for
        private string serverURL = "";
        private string currentURL = "";

        public TcpChannel chan;

        public Form_browser()
        {
            InitializeComponent();
            this.FormClosing += new FormClosingEventHandler(hideOnUserClosing);
            toolboxPanel.FormClosing += new FormClosingEventHandler(hideOnUserClosing);
            thumbNails.FormClosing += new FormClosingEventHandler(hideOnUserClosing);
            webBrowser1.Navigated += new WebBrowserNavigatedEventHandler(webBrowser1_Navigated);

            // remote calls arrive on other threads and are handed to this window's thread, which
            // needs a handle even while the browser has never been shown
            this.CreateHandle();
            BrowserRemotable.popUpEvent += new BrowserRemotable.PopUpDelegate(browserRemotable_popUp);
            BrowserRemotable.inquiryEvent += new BrowserRemotable.InquiryDelegate(browserRemotable_inquiry);
            try
            {
                chan = new TcpChannel(RalvavanRemoteInterface.RemotingClass.BrowserRemotingPort);
                ChannelServices.RegisterChannel(chan, false);
            }
            catch
            {
            }
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(BrowserRemotable), "popUp", WellKnownObjectMode.SingleCall);
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(BrowserRemotable), "inquiry", WellKnownObjectMode.SingleCall);
        }

        /// <summary>
        /// Remote call: brings the browser forward.
        /// </summary>
        private void browserRemotable_popUp(bool flag)
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new BrowserRemotable.PopUpDelegate(browserRemotable_popUp), new object[] { flag });
                return;
            }
            this.Show();
            this.WindowState = FormWindowState.Normal;
            this.Activate();
        }

        /// <summary>
        /// Remote call: brings the browser forward on the server's page for the item
        /// ("type=254,localid=N,globalid=G" for a note).
        /// </summary>
        private void browserRemotable_inquiry(string item)
        {
            if (this.InvokeRequired)
            {
                this.Invoke(new BrowserRemotable.InquiryDelegate(browserRemotable_inquiry), new object[] { item });
                return;
            }
            browserRemotable_popUp(false);
            navigate(serverURL + "default.aspx?" + item);
        }

        protected override void Dispose(bool disposing)
        {
            BrowserRemotable.popUpEvent -= new BrowserRemotable.PopUpDelegate(browserRemotable_popUp);
            BrowserRemotable.inquiryEvent -= new BrowserRemotable.InquiryDelegate(browserRemotable_inquiry);
            base.Dispose(disposing);
        }

        /// <summary>
        /// Shows the given server's pages (the address of its admin pages).
        /// </summary>
        public void ConnectToServer(string url)
        {
            serverURL = url;
            navigate(url);
        }

        /// <summary>
        /// Shows which server the browser is on.
        /// </summary>
        public void updateServerName(string name)
        {
            toolStripLabel_server.Text = name;
            this.Text = "RALVAVAN - " + name;
        }

        public void HideThumbnails()
        {
            thumbNails.Hide();
        }

        /// <summary>
        /// Logs out of the server: its logout page.
        /// </summary>
        public void logOut()
        {
            navigate(serverURL + "logout.aspx");
        }

        /// <summary>
        /// Loads the current page again.
        /// </summary>
        public void RefreshWeb()
        {
            navigate(currentURL);
        }

        private void navigate(string url)
        {
            currentURL = url;
            webBrowser1.Navigate(url);
        }

        private void webBrowser1_Navigated(object sender, WebBrowserNavigatedEventArgs e)
        {
            currentURL = e.Url.ToString();
        }

        // The browser, its tool box and portfolio stay alive in the tray program: a user's close hides them.
        private void hideOnUserClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                ((Form)sender).Hide();
            }
        }

        private void toolStripButton_server_Click(object sender, EventArgs e)
        {
            if (selectServerEvent != null)
            {
                selectServerEvent();
            }
        }

        private void toolStripButton_account_Click(object sender, EventArgs e)
        {
            if (accountSelectClickEvent != null)
            {
                accountSelectClickEvent();
            }
        }

        private void toolStripButton_portfolio_Click(object sender, EventArgs e)
        {
            thumbNails.Show();
            thumbNails.Activate();
        }

        private void InitializeComponent()
        {
            this.webBrowser1 = new System.Windows.Forms.WebBrowser();
            this.toolStrip1 = new System.Windows.Forms.ToolStrip();
            this.toolStripButton_server = new System.Windows.Forms.ToolStripButton();
            this.toolStripButton_account = new System.Windows.Forms.ToolStripButton();
            this.toolStripButton_portfolio = new System.Windows.Forms.ToolStripButton();
            this.toolStripLabel_server = new System.Windows.Forms.ToolStripLabel();
            this.toolboxPanel = new System.Windows.Forms.Form();
            this.toolStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // toolStrip1
            // 
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripButton_server,
            this.toolStripButton_account,
            this.toolStripButton_portfolio,
            this.toolStripLabel_server});
            this.toolStrip1.Name = "toolStrip1";
            // 
            // toolStripButton_server
            // 
            this.toolStripButton_server.Name = "toolStripButton_server";
            this.toolStripButton_server.Text = "Select server";
            this.toolStripButton_server.Click += new System.EventHandler(this.toolStripButton_server_Click);
            // 
            // toolStripButton_account
            // 
            this.toolStripButton_account.Name = "toolStripButton_account";
            this.toolStripButton_account.Text = "Select account";
            this.toolStripButton_account.Click += new System.EventHandler(this.toolStripButton_account_Click);
            // 
            // toolStripButton_portfolio
            // 
            this.toolStripButton_portfolio.Name = "toolStripButton_portfolio";
            this.toolStripButton_portfolio.Text = "Portfolio";
            this.toolStripButton_portfolio.Click += new System.EventHandler(this.toolStripButton_portfolio_Click);
            // 
            // toolStripLabel_server
            // 
            this.toolStripLabel_server.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.toolStripLabel_server.Name = "toolStripLabel_server";
            // 
            // webBrowser1
            // 
            this.webBrowser1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.webBrowser1.Name = "webBrowser1";
            // 
            // toolboxPanel: the tool box, the same commands in a small window
            // 
            ToolStrip toolbox = new ToolStrip();
            toolbox.Dock = System.Windows.Forms.DockStyle.Fill;
            toolbox.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow;
            toolbox.Items.Add("Select server", null, new System.EventHandler(this.toolStripButton_server_Click));
            toolbox.Items.Add("Select account", null, new System.EventHandler(this.toolStripButton_account_Click));
            toolbox.Items.Add("Portfolio", null, new System.EventHandler(this.toolStripButton_portfolio_Click));
            this.toolboxPanel.ClientSize = new System.Drawing.Size(140, 90);
            this.toolboxPanel.Controls.Add(toolbox);
            this.toolboxPanel.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.toolboxPanel.ShowInTaskbar = false;
            this.toolboxPanel.Text = "RALVAVAN Tool Box";
            this.toolboxPanel.TopMost = true;
            // 
            // Form_browser
            // 
            this.ClientSize = new System.Drawing.Size(900, 650);
            this.Controls.Add(this.webBrowser1);
            this.Controls.Add(this.toolStrip1);
            this.Name = "Form_browser";
            this.Text = "RALVAVAN";
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
