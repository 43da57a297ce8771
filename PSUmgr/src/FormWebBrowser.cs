using System;
using System.Drawing;
using System.Windows.Forms;

/// <summary>
/// Shows the RALVAVAN server's pages (the login page for EMail) in a browser window. WebAddress is
/// the address of the last page shown, null before any page was shown.
/// </summary>
public class FormWebBrowser : System.Windows.Forms.Form
{
	private System.Windows.Forms.WebBrowser webBrowser1;
	private string sUri;

	public string EMail;
	public string User;
	public string WebAddress;

	public FormWebBrowser(string uri)
	{
		InitializeComponent();
		sUri = uri;
	}

	#region Windows Form Designer generated code
	private void InitializeComponent()
	{
		this.webBrowser1 = new System.Windows.Forms.WebBrowser();
		this.SuspendLayout();
		// 
		// webBrowser1
		// 
		this.webBrowser1.Dock = System.Windows.Forms.DockStyle.Fill;
		this.webBrowser1.Location = new System.Drawing.Point(0, 0);
		this.webBrowser1.Name = "webBrowser1";
		this.webBrowser1.Size = new System.Drawing.Size(792, 566);
		this.webBrowser1.TabIndex = 0;
		this.webBrowser1.Navigated += new System.Windows.Forms.WebBrowserNavigatedEventHandler(this.webBrowser1_Navigated);
		// 
		// FormWebBrowser
		// 
		this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
		this.ClientSize = new System.Drawing.Size(792, 566);
		this.Controls.Add(this.webBrowser1);
		this.Name = "FormWebBrowser";
		this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
		this.Text = "Ralvavan";
		this.Load += new System.EventHandler(this.FormWebBrowser_Load);
		this.ResumeLayout(false);
	}
	#endregion

	private void FormWebBrowser_Load(object sender, System.EventArgs e)
	{
		this.Text = "Ralvavan - " + User;
		webBrowser1.Navigate(sUri);
	}

	private void webBrowser1_Navigated(object sender, WebBrowserNavigatedEventArgs e)
	{
		WebAddress = e.Url.ToString();
	}
}
