/*
 * Runs a user administration window over a SQL Server database. Main does the startup work in
 * order: it sets up the log and checks for a second instance. It seeds the settings file, picks
 * the server through a detection dialog, and ensures the Parameters table exists. It then reads
 * the administrator hash and hint, and runs a first-run password dialog or a login dialog before
 * Application.Run. The window lists UserTable rows; the side bar items, the context menu, the
 * Enter key and double-click all reach the same brow*Click methods. Those methods open dialogs and
 * then call FillUsersList to reload the list. The static settings object is shared across all of
 * this and is saved when the window closes.
 */
using System;
using System.Drawing;
using System.Collections;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using System.Management;
using System.Data.SqlClient;
using System.Data.OleDb;
using System.Text;
using System.IO;
using System.Diagnostics;

using System.Xml.Serialization;
using Microsoft.Win32;
using SQL_Detection;


	/// <summary>
	/// Main window; its static members are used by Main before any instance is created.
	/// </summary>
	public class FormMain : Form
	{
		private System.Windows.Forms.Panel panel1;
		private System.Windows.Forms.Panel pagePanel;
		private System.Windows.Forms.ListView listView1;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.ImageList imageList1;
		private Pabo.MozBar.MozPane mozPane1;
		private Pabo.MozBar.MozItem mozItem1;
		private Pabo.MozBar.MozItem mozItem2;
		private Pabo.MozBar.MozItem mozItem3;
		private Pabo.MozBar.MozItem mozItem4;
		private Pabo.MozBar.MozItem mozItem5;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.ComponentModel.IContainer components;

		private System.Windows.Forms.StatusBar _statusBar;
		private System.Windows.Forms.ContextMenu contextMenu1;
		private System.Windows.Forms.MenuItem menuItem1;
		private vbWindowsUI.VSNetMenuProvider vsNetMenuProvider1;
		private System.Windows.Forms.MenuItem menuItem2;
		private System.Windows.Forms.MenuItem menuItem3;
		private System.Windows.Forms.MenuItem menuItem4;
		private System.Windows.Forms.ImageList imageList2;
		/// <summary>
		/// Item last reported by ItemSelected, set to the first item in FormMain_Load;
		/// mozPane1_KeyUp dispatches on its Text.
		/// </summary>
		private Pabo.MozBar.MozItem mozItem;
		/// <summary>
		/// DBUser objects in the same order as the rows of listView1, so a position in one is the
		/// same position in the other; rebuilt by each FillUsersList call.
		/// </summary>
		private System.Collections.ArrayList Users;
		private System.Windows.Forms.ImageList imageList3;
		private System.Windows.Forms.MenuItem menuItem5;
		private System.Windows.Forms.MenuItem menuItem6;

		/// <summary>
		/// Every error is written to the log as well as shown in a modal box.
		/// </summary>
		public static void ErrorMessage(string sSource, string sMsg)
		{
			Logger.Instance.Write(LogEventType.SingleError, sSource + ": " + sMsg);
			System.Windows.Forms.MessageBox.Show(sSource + ": " + sMsg, "Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Stop);
		}

    /// <summary>
    /// Read by Main and by the list and delete methods to build connection strings from sSQLPath;
    /// written to disk in FormMain_Closing.
    /// </summary>
    public static SettingsProgram settings  = new SettingsProgram();

		/// <summary>
		/// Prefix of the per-user database names that browDeleteClick looks for.
		/// </summary>
		public static string sPicture		= "pcsec";
		/// <summary>
		/// Static initializers run in textual order, so sPicture must stay above this line; moved
		/// below, it would still be null here and the type initializer would throw.
		/// </summary>
		public static int nPicture			= sPicture.Length;

    /// <summary>
    /// Main joins these elements with newlines and runs a batch at each element that trims to "go".
    /// The second element carries a trailing CRLF, which Trim removes, so it still acts as a
    /// separator after the USE.
    /// </summary>
    public static string[] sCreationParameters = {
                    "USE [PCSecretary]", "GO\r\n",
                   "CREATE TABLE Parameters",
                   "(",
                   "idParam int IDENTITY(1,1) NOT NULL,",
                   "[Name] varchar(50) NOT NULL,",
                   "[Value] varchar(50),",
                   "CONSTRAINT PK_Parameters PRIMARY KEY CLUSTERED ",
                   "(",
                   "\t idParam ASC",
                   " )",
                   ")",
                   "GO",
                   "CREATE UNIQUE NONCLUSTERED INDEX IX_Parameters1 ON Parameters",
                   "(",
                   "[Name] ASC",
                   ")",
                   "GO"
                  };

    /// <summary>
    /// Position of the selected row in Users and listView1, set by FillUsersList; -1 until a
    /// non-empty load.
    /// </summary>
    private int iUser			= -1;
    /// <summary>
    /// Page opened by browHelpClick.
    /// </summary>
    private string sHelpURL = "http://www.ralvavan.net/SQL_user_help.shtml";

    /// <summary>
    /// Users is created here because FormMain_Load calls FillUsersList, which clears it, as soon as
    /// the form is shown.
    /// </summary>
    public FormMain()
		{
			//
			// Required for Windows Form Designer support
			//
                InitializeComponent();

			Users = new ArrayList();
        }

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Only managed components are released when disposing is true; base.Dispose runs in
			// both cases.
			if( disposing ) {
				if(components != null) {
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Besides layout, this wires every event handler of the form. The Text values given to the
		/// side bar items are the keys of the switch statements in the click and key handlers. The
		/// "Login as" item is hidden, but the same action stays reachable through menuItem6.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormMain));
            this.panel1 = new System.Windows.Forms.Panel();
            this.mozPane1 = new Pabo.MozBar.MozPane();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.mozItem1 = new Pabo.MozBar.MozItem();
            this.mozItem2 = new Pabo.MozBar.MozItem();
            this.mozItem3 = new Pabo.MozBar.MozItem();
            this.mozItem4 = new Pabo.MozBar.MozItem();
            this.mozItem5 = new Pabo.MozBar.MozItem();
            this.pagePanel = new System.Windows.Forms.Panel();
            this.listView1 = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.contextMenu1 = new System.Windows.Forms.ContextMenu();
            this.menuItem1 = new System.Windows.Forms.MenuItem();
            this.menuItem2 = new System.Windows.Forms.MenuItem();
            this.menuItem3 = new System.Windows.Forms.MenuItem();
            this.menuItem4 = new System.Windows.Forms.MenuItem();
            this.menuItem5 = new System.Windows.Forms.MenuItem();
            this.menuItem6 = new System.Windows.Forms.MenuItem();
            this.imageList3 = new System.Windows.Forms.ImageList(this.components);
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.imageList2 = new System.Windows.Forms.ImageList(this.components);
            this.vsNetMenuProvider1 = new vbWindowsUI.VSNetMenuProvider(this.components);
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.mozPane1)).BeginInit();
            this.mozPane1.SuspendLayout();
            this.pagePanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.Color.Khaki;
            this.panel1.Controls.Add(this.mozPane1);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Left;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(90, 330);
            this.panel1.TabIndex = 0;
            // 
            // mozPane1
            // 
            this.mozPane1.BackColor = System.Drawing.Color.Khaki;
            this.mozPane1.BorderColor = System.Drawing.Color.Transparent;
            this.mozPane1.BorderStyle = System.Windows.Forms.ButtonBorderStyle.None;
            this.mozPane1.ImageList = this.imageList1;
            this.mozPane1.ItemColors.Divider = System.Drawing.SystemColors.ActiveBorder;
            this.mozPane1.ItemColors.FocusBackground = System.Drawing.Color.FromArgb(((int)(((byte)(18)))), ((int)(((byte)(67)))), ((int)(((byte)(197)))));
            this.mozPane1.ItemColors.FocusBorder = System.Drawing.SystemColors.ActiveCaption;
            this.mozPane1.ItemColors.SelectedBackground = System.Drawing.SystemColors.ActiveCaption;
            this.mozPane1.ItemColors.SelectedBorder = System.Drawing.Color.FromArgb(((int)(((byte)(13)))), ((int)(((byte)(49)))), ((int)(((byte)(142)))));
            this.mozPane1.Items.AddRange(new Pabo.MozBar.MozItem[] {
            this.mozItem1,
            this.mozItem2,
            this.mozItem3,
            this.mozItem4,
            this.mozItem5});
            this.mozPane1.Location = new System.Drawing.Point(12, 8);
            this.mozPane1.Name = "mozPane1";
            this.mozPane1.Size = new System.Drawing.Size(70, 217);
            this.mozPane1.TabIndex = 0;
            this.mozPane1.Theme = true;
            this.mozPane1.ItemSelected += new Pabo.MozBar.MozItemEventHandler(this.mozPane1_ItemSelected);
            this.mozPane1.KeyUp += new System.Windows.Forms.KeyEventHandler(this.mozPane1_KeyUp);
            this.mozPane1.ItemClick += new Pabo.MozBar.MozItemClickEventHandler(this.mozPane1_ItemClick);
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "");
            this.imageList1.Images.SetKeyName(1, "");
            this.imageList1.Images.SetKeyName(2, "");
            this.imageList1.Images.SetKeyName(3, "");
            this.imageList1.Images.SetKeyName(4, "");
            this.imageList1.Images.SetKeyName(5, "");
            // 
            // mozItem1
            // 
            this.mozItem1.Images.Focus = -1;
            this.mozItem1.Images.FocusImage = null;
            this.mozItem1.Images.Normal = 0;
            this.mozItem1.Images.NormalImage = ((System.Drawing.Image)(resources.GetObject("resource.NormalImage")));
            this.mozItem1.Images.Selected = -1;
            this.mozItem1.Images.SelectedImage = null;
            this.mozItem1.Location = new System.Drawing.Point(2, 2);
            this.mozItem1.Name = "mozItem1";
            this.mozItem1.Size = new System.Drawing.Size(66, 41);
            this.mozItem1.TabIndex = 0;
            this.mozItem1.Text = "Edit";
            // 
            // mozItem2
            // 
            this.mozItem2.Images.Focus = -1;
            this.mozItem2.Images.FocusImage = null;
            this.mozItem2.Images.Normal = 1;
            this.mozItem2.Images.NormalImage = ((System.Drawing.Image)(resources.GetObject("resource.NormalImage1")));
            this.mozItem2.Images.Selected = -1;
            this.mozItem2.Images.SelectedImage = null;
            this.mozItem2.Location = new System.Drawing.Point(2, 45);
            this.mozItem2.Name = "mozItem2";
            this.mozItem2.Size = new System.Drawing.Size(66, 41);
            this.mozItem2.TabIndex = 1;
            this.mozItem2.Text = "Add";
            // 
            // mozItem3
            // 
            this.mozItem3.Images.Focus = -1;
            this.mozItem3.Images.FocusImage = null;
            this.mozItem3.Images.Normal = 2;
            this.mozItem3.Images.NormalImage = ((System.Drawing.Image)(resources.GetObject("resource.NormalImage2")));
            this.mozItem3.Images.Selected = -1;
            this.mozItem3.Images.SelectedImage = null;
            this.mozItem3.Location = new System.Drawing.Point(2, 88);
            this.mozItem3.Name = "mozItem3";
            this.mozItem3.Size = new System.Drawing.Size(66, 41);
            this.mozItem3.TabIndex = 2;
            this.mozItem3.Text = "Delete";
            // 
            // mozItem4
            // 
            this.mozItem4.Images.Focus = -1;
            this.mozItem4.Images.FocusImage = null;
            this.mozItem4.Images.Normal = 4;
            this.mozItem4.Images.NormalImage = ((System.Drawing.Image)(resources.GetObject("resource.NormalImage3")));
            this.mozItem4.Images.Selected = -1;
            this.mozItem4.Images.SelectedImage = null;
            this.mozItem4.Location = new System.Drawing.Point(2, 131);
            this.mozItem4.Name = "mozItem4";
            this.mozItem4.Size = new System.Drawing.Size(66, 41);
            this.mozItem4.TabIndex = 3;
            this.mozItem4.Text = "Login as";
            this.mozItem4.Visible = false;
            // 
            // mozItem5
            // 
            this.mozItem5.Images.Focus = -1;
            this.mozItem5.Images.FocusImage = null;
            this.mozItem5.Images.Normal = 5;
            this.mozItem5.Images.NormalImage = ((System.Drawing.Image)(resources.GetObject("resource.NormalImage4")));
            this.mozItem5.Images.Selected = -1;
            this.mozItem5.Images.SelectedImage = null;
            this.mozItem5.Location = new System.Drawing.Point(2, 174);
            this.mozItem5.Name = "mozItem5";
            this.mozItem5.Size = new System.Drawing.Size(66, 41);
            this.mozItem5.TabIndex = 4;
            this.mozItem5.Text = "Help";
            // 
            // pagePanel
            // 
            this.pagePanel.BackColor = System.Drawing.Color.Khaki;
            this.pagePanel.Controls.Add(this.listView1);
            this.pagePanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.pagePanel.Location = new System.Drawing.Point(90, 0);
            this.pagePanel.Name = "pagePanel";
            this.pagePanel.Size = new System.Drawing.Size(439, 330);
            this.pagePanel.TabIndex = 1;
            // 
            // listView1
            // 
            this.listView1.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader2,
            this.columnHeader3,
            this.columnHeader4});
            this.listView1.ContextMenu = this.contextMenu1;
            this.listView1.FullRowSelect = true;
            this.listView1.GridLines = true;
            this.listView1.HideSelection = false;
            this.listView1.Location = new System.Drawing.Point(15, 8);
            this.listView1.MultiSelect = false;
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size(412, 298);
            this.listView1.SmallImageList = this.imageList3;
            this.listView1.TabIndex = 0;
            this.listView1.UseCompatibleStateImageBehavior = false;
            this.listView1.View = System.Windows.Forms.View.Details;
            this.listView1.DoubleClick += new System.EventHandler(this.listView1_DoubleClick);
            // 
            // columnHeader1
            // 
            this.columnHeader1.Text = "User Id";
            // 
            // columnHeader2
            // 
            this.columnHeader2.Text = "e-mail or nickname";
            this.columnHeader2.Width = 110;
            // 
            // columnHeader3
            // 
            this.columnHeader3.Text = "First name";
            this.columnHeader3.Width = 110;
            // 
            // columnHeader4
            // 
            this.columnHeader4.Text = "Last name";
            this.columnHeader4.Width = 128;
            // 
            // contextMenu1
            // 
            this.contextMenu1.MenuItems.AddRange(new System.Windows.Forms.MenuItem[] {
            this.menuItem1,
            this.menuItem2,
            this.menuItem3,
            this.menuItem4,
            this.menuItem5,
            this.menuItem6});
            // 
            // menuItem1
            // 
            this.menuItem1.DefaultItem = true;
            this.vsNetMenuProvider1.SetImageIndex(this.menuItem1, 0);
            this.menuItem1.Index = 0;
            this.menuItem1.OwnerDraw = true;
            this.menuItem1.Shortcut = System.Windows.Forms.Shortcut.CtrlE;
            this.menuItem1.Text = "&Edit...";
            this.menuItem1.Click += new System.EventHandler(this.menuItem1_Click);
            // 
            // menuItem2
            // 
            this.vsNetMenuProvider1.SetImageIndex(this.menuItem2, -1);
            this.menuItem2.Index = 1;
            this.menuItem2.OwnerDraw = true;
            this.menuItem2.Text = "-";
            // 
            // menuItem3
            // 
            this.vsNetMenuProvider1.SetImageIndex(this.menuItem3, 1);
            this.menuItem3.Index = 2;
            this.menuItem3.OwnerDraw = true;
            this.menuItem3.Shortcut = System.Windows.Forms.Shortcut.Ins;
            this.menuItem3.Text = "&Add...";
            this.menuItem3.Click += new System.EventHandler(this.menuItem3_Click);
            // 
            // menuItem4
            // 
            this.vsNetMenuProvider1.SetImageIndex(this.menuItem4, 2);
            this.menuItem4.Index = 3;
            this.menuItem4.OwnerDraw = true;
            this.menuItem4.Shortcut = System.Windows.Forms.Shortcut.Del;
            this.menuItem4.Text = "&Delete...";
            this.menuItem4.Click += new System.EventHandler(this.menuItem4_Click);
            // 
            // menuItem5
            // 
            this.vsNetMenuProvider1.SetImageIndex(this.menuItem5, -1);
            this.menuItem5.Index = 4;
            this.menuItem5.OwnerDraw = true;
            this.menuItem5.Text = "-";
            // 
            // menuItem6
            // 
            this.vsNetMenuProvider1.SetImageIndex(this.menuItem6, 3);
            this.menuItem6.Index = 5;
            this.menuItem6.OwnerDraw = true;
            this.menuItem6.Text = "Login as..";
            this.menuItem6.Click += new System.EventHandler(this.menuItem6_Click);
            // 
            // imageList3
            // 
            this.imageList3.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList3.ImageStream")));
            this.imageList3.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList3.Images.SetKeyName(0, "");
            this.imageList3.Images.SetKeyName(1, "");
            // 
            // imageList2
            // 
            this.imageList2.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList2.ImageStream")));
            this.imageList2.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList2.Images.SetKeyName(0, "");
            this.imageList2.Images.SetKeyName(1, "");
            this.imageList2.Images.SetKeyName(2, "");
            this.imageList2.Images.SetKeyName(3, "");
            // 
            // vsNetMenuProvider1
            // 
            this.vsNetMenuProvider1.ImageList = this.imageList2;
            // 
            // FormMain
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.ClientSize = new System.Drawing.Size(529, 330);
            this.Controls.Add(this.pagePanel);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "FormMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Ralvavan Account Management";
            this.Load += new System.EventHandler(this.FormMain_Load);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.FormMain_Closing);
            this.panel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.mozPane1)).EndInit();
            this.mozPane1.ResumeLayout(false);
            this.pagePanel.ResumeLayout(false);
            this.ResumeLayout(false);

            }
		#endregion

    /// <summary>
    /// Returns the first other process that shares this process's name and whose main module path
    /// equals this assembly's location, or null. Comparing the full path means a copy started from
    /// another folder is not counted.
    /// </summary>
    public static Process RunningInstance()
    {
      Process current = Process.GetCurrentProcess();
      Process[] processes = Process.GetProcessesByName(current.ProcessName);

      foreach (Process process in processes)
      {
        // Location can contain forward slashes, while MainModule.FileName uses backslashes, so
        // they are normalised before the string comparison.
        if ((process.Id != current.Id) &&
            (System.Reflection.Assembly.GetExecutingAssembly().
            Location.Replace("/", "\\") ==
            process.MainModule.FileName))
          {
            return process;
          }
        }
        return null;
    }

    /// <summary>
    /// Single-threaded apartment is required for the WinForms dialogs shown from Main.
    /// </summary>
    [STAThread]
    static void Main()
    {
      Application.EnableVisualStyles();
      Application.DoEvents();

			// The log file is named after the executable in lower case, for example PSUmgr.exe
			// gives psumgr.log under CommonApplicationData\RALVAVAN.
			string sLogPath = Path.ChangeExtension(Application.ExecutablePath.ToLower(), ".log");
			// LogPath is assigned before the first Logger.Instance access in this method,
			// including the one inside ErrorMessage.
			Logger.LogPath	= Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + "\\RALVAVAN\\" +
				Path.GetFileName(sLogPath).ToLower();
			Logger logger	= Logger.Instance;

			logger.Write(LogEventType.Information, "Program " + System.Windows.Forms.Application.ProductName  +
				" " + System.Windows.Forms.Application.ProductVersion  + " started\r\n");

            
      // check to avoid running two instances of the same program
      if (RunningInstance() != null)
      {
        // The second copy reports the clash and leaves before any dialog or database work.
        ErrorMessage("Initialization", "Ralvavan user management already running");
        return;
			}

      // create XML document if not exist
			if (!File.Exists(FormMain.settings.sPath))
			{
				// Seed a minimal appSettings file so that ReadSettings has something to load. A
				// write failure is only logged, and startup continues.
				try
				{
					using (StreamWriter sw = new StreamWriter(FormMain.settings.sPath))
					{
						sw.WriteLine("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
						sw.WriteLine("<configuration>");
						sw.WriteLine("\t<appSettings>");
						sw.WriteLine("\t\t<add key=\"dummy\" value=\"\" />");
						sw.WriteLine("\t</appSettings>");
						sw.WriteLine("</configuration>");
						sw.Close();
					}
				}
				catch (System.Exception ex)
				{
					Logger.Instance.Write(LogEventType.SingleError, "FormMain_Load: " + ex.Message);
				}
			}

			// The dialog is created before the settings are read so that a saved server path can
			// preselect an entry in it.
			SQL_Detection_Form detect = new SQL_Detection_Form();
			// Loads sSQLPath and the other stored values from the settings file seeded above.
			FormMain.settings.ReadSettings(true);
			// Preselect the detection choice that matches a previously saved server path.
			if (FormMain.settings.sSQLPath.TrimEnd() != String.Empty)
			{
				// "(local)" is compared case-insensitively, but the second path is matched
				// exactly, so "(LOCAL)" preselects the first entry while "(local)\sqlexpress"
				// preselects nothing.
				if (FormMain.settings.sSQLPath.ToLower() == "(local)")
				{
					detect.setSelection("sql2000");
				}
				else if (FormMain.settings.sSQLPath == @"(local)\SQLExpress")
				{
					detect.setSelection("sql2005express");
				}
			}

			// This path-based string is what survives when the dialog returns no recognised server
			// type.
			string sMDB			= "packet size=4096;integrated security=SSPI;persist security info=True;data source=\"" +
				FormMain.settings.sSQLPath + "\";";

			// The detection dialog is always shown at least once, even when a saved path is
			// present. The loop repeats until a path is set, so cancelling with no saved path
			// reopens it.
			do
			{
				detect.ShowDialog();
				// An empty or null sqltype means no known type was chosen, and neither the path
				// nor the connection string changes.
				if ((detect.sqltype != "") && (detect.sqltype != null))
				{
					if (detect.sqltype == "sql2000")
					{
						FormMain.settings.sSQLPath = "(local)";
						// The connection string is replaced only when a known server type is
						// chosen. Otherwise the string built from the saved path above is used.
						sMDB = "Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=" +
							FormMain.settings.sSQLPath + ";Connect Timeout=30";
					}
					else if (detect.sqltype == "sql2005express")
					{
						FormMain.settings.sSQLPath = @"(local)\SQLExpress";
						sMDB = "Data Source=" + settings.sSQLPath + ";Initial Catalog=PCSecretary;Integrated Security=True;";
					}
				}

			} while (FormMain.settings.sSQLPath == String.Empty);


			// The using block disposes the connection when the checks finish or fail.
			using (SqlConnection mdbConnection1 = new SqlConnection())
			{
				string sUseDb		= "	USE PCSECRETARY	";
				string sHash		= "	SELECT COUNT(*) FROM Parameters with (nolock) WHERE [Name]='Hash'";
				string sParamsHash	= "	SELECT [Name], [Value] FROM Parameters with (nolock) WHERE [Name]='Hash'";
				string sParamsHint	= "	SELECT [Name], [Value] FROM Parameters with (nolock) WHERE [Name]='Hint'";

			    mdbConnection1.ConnectionString = sMDB;

				// -1 marks "Parameters table not found" and is the only value that leads to table
				// creation.
				int nCount			= -1;
				try
				{
					mdbConnection1.Open();

					SqlCommand mdbCommand0 = new SqlCommand(sUseDb, mdbConnection1);
					// The default connection string names no database, so this USE is what makes
					// the unqualified table names below resolve.
					mdbCommand0.ExecuteNonQuery();

					try
				{
						SqlCommand mdbCommand1 = new SqlCommand(sHash, mdbConnection1);
						// COUNT(*) comes back as int, so the cast holds. If the Parameters table
						// is missing, the query throws and nCount stays -1, which triggers table
						// creation below.
						nCount = (int)mdbCommand1.ExecuteScalar();
				}
				catch (System.Exception)
				{
						nCount = -1;
					}
					// A count of 0 means the table exists but holds no Hash row. That path reads
					// nothing, sPwdHash stays empty, and the first-run password dialog follows.
					if (nCount < 0)
				{
						// create Parameters table
						string sParams = "";
						// GO is a batch separator understood by client tools, not by SQL Server,
						// so the script is cut at each GO and every piece runs as its own command.
						// The first batch is only the USE; a trailing piece with no GO after it
						// would never run.
						foreach (string p in sCreationParameters)
						{
						if (p.ToLower().Trim() != "go")
						{
								sParams += p + "\n";
							}
						else
						{
							SqlCommand mdbCommand2 = new SqlCommand(sParams, mdbConnection1);
							mdbCommand2.ExecuteNonQuery();
							sParams = "";
						}
					}
				} 
				else
				{
						// The unique index on Name from sCreationParameters allows at most one
						// matching row; if more existed, the last one read would win.
						SqlCommand mdbCommand3 = new SqlCommand(sParamsHash, mdbConnection1);
						SqlDataReader reader1  = mdbCommand3.ExecuteReader();
						while (reader1.Read())
				{
							FormMain.settings.sPwdHash = reader1.GetString(1);
						}
						reader1.Close();

						SqlCommand mdbCommand4	 = new SqlCommand(sParamsHint, mdbConnection1);
						SqlDataReader reader2  = mdbCommand4.ExecuteReader();
						while (reader2.Read())
				{
							FormMain.settings.sPwdHint = reader2.GetString(1);
						}
						reader2.Close();
					}
				}
				catch (System.Exception ex)
				{
					// Any failure to open the database, switch to it or build the table ends the
					// program before a window is shown.
					ErrorMessage("RALVAVAN Account Management Application quits because RALVAVAN database is not detected. Error PSUmgr#0804080434. Details", ex.Message);

					// Returning here ends Main, so Application.Run is never reached.
					return;
				}
			}

				// get Admin's password

			if (FormMain.settings.sPwdHash.TrimEnd() == String.Empty)
			{
				// Cancelling the first-run password dialog ends the program.
				FormSetPassword fPassword = new FormSetPassword();
				if (fPassword.ShowDialog() != DialogResult.OK)
				return;

				// Each stage opens its own connection with the connection string chosen above.
				using (SqlConnection mdbConnection1 = new SqlConnection())
				{
					mdbConnection1.ConnectionString = sMDB;
					// store admin password
					try 
					{
						string sUseDb  = "	USE PCSECRETARY	";
						// Both the Hash and the Hint row are inserted here. The UPDATE statements
						// in the login branch affect nothing if either row is missing.
						string sParams = "	INSERT INTO Parameters ([Name], [Value]) VALUES('Hash', @Value)";
						mdbConnection1.Open();

						SqlCommand mdbCommand0 = new SqlCommand(sUseDb, mdbConnection1);
						mdbCommand0.ExecuteNonQuery();

						SqlCommand mdbCommand1 = new SqlCommand(sParams, mdbConnection1);
						// A null hash is stored as an empty string rather than passing null to the
						// parameter.
						mdbCommand1.Parameters.AddWithValue("@Value", FormMain.settings.sPwdHash ?? "");
						mdbCommand1.ExecuteNonQuery();

						string sParams1 = "	INSERT INTO Parameters ([Name], [Value]) VALUES('Hint', @Value)";

						SqlCommand mdbCommand2 = new SqlCommand(sParams1, mdbConnection1);
						mdbCommand2.Parameters.AddWithValue("@Value", FormMain.settings.sPwdHint ?? "");
						mdbCommand2.ExecuteNonQuery();
					}
					catch(System.Exception ex)
					{
						ErrorMessage("Initialization (store admin password)", ex.Message);
						return;
				}
			}
			} else
			{
				// A saved hash exists, so the login dialog must succeed before the window opens.
				FormLogin fLogin = new FormLogin();
				if (fLogin.ShowDialog() != DialogResult.OK)
				return;
		
				// Only when the login form sets bChangePwd is the password dialog shown.
				// Cancelling that dialog still opens the main window with the stored values
				// unchanged.
				if (fLogin.bChangePwd)
				{
					FormSetPassword fPassword = new FormSetPassword();
					if (fPassword.ShowDialog() == DialogResult.OK)
					{
						using (SqlConnection mdbConnection1 = new SqlConnection())
						{
							mdbConnection1.ConnectionString = sMDB;

							// update admin password
							try 
							{
								string sUseDb  = "	USE PCSECRETARY	";
								// The value is passed as a parameter, so the hash text is never
								// spliced into the SQL.
								string sParams = "	UPDATE Parameters SET [Value] = @Value WHERE [Name] = 'Hash'";
								mdbConnection1.Open();

								SqlCommand mdbCommand0 = new SqlCommand(sUseDb, mdbConnection1);
								mdbCommand0.ExecuteNonQuery();

								SqlCommand mdbCommand1 = new SqlCommand(sParams, mdbConnection1);
								mdbCommand1.Parameters.AddWithValue("@Value", FormMain.settings.sPwdHash ?? "");
								mdbCommand1.ExecuteNonQuery();

								string sParams1 = "	UPDATE Parameters SET [Value] = @Value WHERE [Name] = 'Hint'";

								SqlCommand mdbCommand2 = new SqlCommand(sParams1, mdbConnection1);
								mdbCommand2.Parameters.AddWithValue("@Value", FormMain.settings.sPwdHint ?? "");
								mdbCommand2.ExecuteNonQuery();
							}
							catch(System.Exception ex)
							{
								ErrorMessage("Initialization (store admin password)", ex.Message);
								return;
							}
						}
					}
				}
			}

            // Reached only after the server check and the password step have both succeeded.
            Application.Run(new FormMain());
        }

		/// <summary>
		/// Runs on every close of the main window, after which Main returns from Application.Run.
		/// </summary>
		private void FormMain_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
      // Settings, including any new server path, are written only when the main form closes.
      FormMain.settings.SaveSettings();
			Logger.Instance.Write(LogEventType.Information, "Program stopped");
		}

		/// <summary>
		/// The status bar is created here rather than in InitializeComponent, and the list is
		/// loaded with the first row selected.
		/// </summary>
		private void FormMain_Load(object sender, System.EventArgs e)
		{
			// create a new statusbar
			_statusBar = new StatusBar();
			this.Controls.Add(_statusBar);
			this.CenterToParent();
			this._statusBar.Text = "Edit user account";
			// Default the current item to "Edit" so that Enter works before any item has been
			// selected.
			this.mozItem = this.mozPane1.Items[0];

			FillUsersList(-1);
		}

		/// <summary>
		/// Reloads Users and the list from UserTable, ordered by UserID. It selects the row whose
		/// UserID equals iSelect, or the first row when iSelect is -1 or not found, and it returns
		/// the number of users loaded (0 on error).
		/// </summary>
		public int FillUsersList(long iSelect)
		{
			// Always uses the path-based connection string and a USE command, whichever connection
			// string Main built.
			SqlConnection mdbConnection = new SqlConnection();
			int nUsersCount = 0;

			string sUseDb  = "use pcsecretary";
			string sQuery  = "SELECT UserID, Email, FirstName, LastName FROM UserTable with (nolock) order by UserID";

			string sMDB = "packet size=4096;integrated security=SSPI;persist security info=True;data source=\"" +
				FormMain.settings.sSQLPath + "\";";

			mdbConnection.ConnectionString = sMDB;

			// Both collections are cleared before the try, so a failed query leaves an empty list.
			Users.Clear();
			listView1.Items.Clear();
			try
			{
              	this.Cursor = Cursors.WaitCursor;

				mdbConnection.Open();
				SqlCommand mdbCommand0	= new SqlCommand(sUseDb, mdbConnection);
				mdbCommand0.ExecuteNonQuery();

				SqlCommand mdbCommand	= new SqlCommand(sQuery, mdbConnection);
				SqlDataReader reader	= mdbCommand.ExecuteReader();
				while (reader.Read())
				{
					DBUser user  = new DBUser();
					// GetInt64 requires UserID to be read as a 64-bit integer column.
					user.UserId = reader.GetInt64(0);
					// Columns that are NULL leave the DBUser field null, and the list shows an
					// empty cell.
					if (!reader.IsDBNull(1))
						user.Email = reader.GetString(1);
					if (!reader.IsDBNull(2))
						user.FirstName = reader.GetString(2);
					if (!reader.IsDBNull(3))
						user.LastName = reader.GetString(3);

					Users.Add(user);

					// add listView item
					nUsersCount++;
					// The row text is the id as a string; the edit, delete and login methods parse
					// it back with Convert.ToInt64.
					ListViewItem item = new ListViewItem(user.UserId.ToString());
					// Row icons alternate between the two images, so the first row gets index 1,
					// the second 0, and so on.
					item.ImageIndex = (nUsersCount % 2);
					item.SubItems.Add(user.Email);
					item.SubItems.Add(user.FirstName);
					item.SubItems.Add(user.LastName);

					listView1.Items.Add(item);
				}
				reader.Close();

				// With no rows, nothing is selected and iUser keeps its previous value.
				if (Users.Count > 0)
				{
					// For iSelect = 42 and loaded ids 5, 17, 42, the loop breaks with nUsersCount
					// = 2, so the third row is selected and iUser becomes 2.
					if (iSelect != -1)
					{
						int iUserIndex = -1;
						nUsersCount = 0;
						foreach (DBUser user in Users)
						{
							if (user.UserId == iSelect)
							{
								iUserIndex = nUsersCount;

								break;
							}
							nUsersCount++;
						}
						if (iUserIndex != -1)
						{
							// After the break, nUsersCount equals iUserIndex, so this is the
							// matching row.
							listView1.Items[nUsersCount].Selected = true;
							this.iUser = nUsersCount;
						}
						else
						{
							listView1.Items[0].Selected = true;
							this.iUser = 0;
						}
					}
					else
					{
						listView1.Items[0].Selected = true;
						this.iUser = 0;
					}
				}
			}
			catch (System.Exception ex)
			{
				ErrorMessage("FillUsersList", ex.Message);
			}
			finally
			{
				// The finally block closes the connection and restores the cursor after both
				// success and a reported error.
				mdbConnection.Close();
				this.Cursor = Cursors.Default;
			}

			return Users.Count;
		}

		
		private void mozPane1_ItemClick(object sender, Pabo.MozBar.MozItemClickEventArgs e)
		{
			// Dispatch is by item text, so these cases must match the Text values set in
			// InitializeComponent. The item is selected again after the action because the dialog
			// may change which item is selected.
			switch (e.MozItem.Text)
			{
				case "Edit":
					mozPane1.SelectItem(0);
					this._statusBar.Text = "Edit user account";
					browEditClick();
					this.Select();
					mozPane1.SelectItem(0);
					break;
				case "Add":
					mozPane1.SelectItem(1);
					this._statusBar.Text = "Add user account";
					browAddClick();
					this.Select();
					mozPane1.SelectItem(1);
					break;
				case "Delete":
					mozPane1.SelectItem(2);
					this._statusBar.Text = "Delete user account";
					browDeleteClick();
					this.Select();
					mozPane1.SelectItem(2);
					break;
				case "Login as":
					mozPane1.SelectItem(3);
					this._statusBar.Text = "Login as Ralvavan user";
					browLoginClick();
					this.Select();
					mozPane1.SelectItem(3);
					break;
				case "Help":
					mozPane1.SelectItem(4);
					this._statusBar.Text = "Program help";
					browHelpClick();
					this.Select();
					mozPane1.SelectItem(4);
					break;
			}
		}

		private void mozPane1_ItemSelected(object sender, Pabo.MozBar.MozItemEventArgs e)
		{
			// Only records the item; mozPane1_KeyUp acts on it.
			mozItem = e.MozItem;
		}

		/// <summary>
		/// Only Return acts here, on the item last reported by ItemSelected.
		/// </summary>
		private void mozPane1_KeyUp(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			// The cases repeat mozPane1_ItemClick and must be changed together with it.
			if (e.KeyCode == Keys.Return)
			{
				switch (mozItem.Text)
				{
					case "Edit":
						mozPane1.SelectItem(0);
						this._statusBar.Text = "Edit user account";
						browEditClick();
						this.Select();
						mozPane1.SelectItem(0);
						break;
					case "Add":
						mozPane1.SelectItem(1);
						this._statusBar.Text = "Add user account";
						browAddClick();
						this.Select();
						mozPane1.SelectItem(1);
						break;
					case "Delete":
						mozPane1.SelectItem(2);
						this._statusBar.Text = "Delete user account";
						browDeleteClick();
						this.Select();
						mozPane1.SelectItem(2);
						break;
					case "Login as":
						mozPane1.SelectItem(3);
						this._statusBar.Text = "Login as Ralvavan user";
						browLoginClick();
						this.Select();
						mozPane1.SelectItem(3);
						break;
					case "Help":
						mozPane1.SelectItem(4);
						this._statusBar.Text = "Program help";
						browHelpClick();
						this.Select();
						mozPane1.SelectItem(4);
						break;
				}
			}
		}

		/// <summary>
		/// menuItem1, menuItem3 and menuItem4 map to edit, add and delete; menuItem2 and menuItem5
		/// are separators with no handler.
		/// </summary>
		private void menuItem1_Click(object sender, System.EventArgs e)
		{
			browEditClick();
		}

		private void menuItem3_Click(object sender, System.EventArgs e)
		{
			browAddClick();
		}

		private void menuItem4_Click(object sender, System.EventArgs e)
		{
			browDeleteClick();
		}

		private void listView1_DoubleClick(object sender, System.EventArgs e)
		{
			browEditClick();
		}

		/// <summary>
		/// Cancelling the add form leaves the list untouched.
		/// </summary>
		public void browAddClick()
		{
			// add new user
			FormAdd form = new FormAdd();

			DialogResult res = form.ShowDialog();
			if (res != DialogResult.OK)
				return;

			// The list is reloaded and the new user selected only when the add form reports a
			// positive id.
			if (form.iUID > 0)
			{
				long iUID	= form.iUID;
				FillUsersList(iUID);
				Logger.Instance.Write(LogEventType.Information, "User with UID = " + iUID + " was created");
			}
		}

		/// <summary>
		/// The form is created before the selection check, and its fields are filled from the
		/// selected row, not from Users.
		/// </summary>
		public void browEditClick()
		{
			// edit existing user
			FormEdit form = new FormEdit();

			int nSelectedIndex = 0;
			// MultiSelect is off, so at most one row is copied. With no selection, the method
			// returns without showing the form.
			foreach (ListViewItem item in listView1.SelectedItems)
			{
				// Convert.ToInt64 throws if the first column is not numeric; the list only ever
				// holds ids written by FillUsersList.
				form.iUID		= Convert.ToInt64(item.Text);
				form.sEmail		= item.SubItems[1].Text;
				form.sFirstName	= item.SubItems[2].Text;
				form.sLastName	= item.SubItems[3].Text;
				form.sPassword  = "my baby's garden secret";
				nSelectedIndex++;
			}
			if (nSelectedIndex == 0)
				return;

			DialogResult res = form.ShowDialog();
			if (res != DialogResult.OK)
				return;

			// A reload happens only when the edit form reports a change.
			if (form.iUID > 0 && form.bNeedUpdate)
			{
				long iUID	= form.iUID;
				FillUsersList(iUID);
				Logger.Instance.Write(LogEventType.Information, "User with UID = " + iUID + " was updated");
			}
		}

		/// <summary>
		/// nSelectedIndex first counts selected rows and is later reused as a position counter in
		/// the database search.
		/// </summary>
		public void browDeleteClick()
		{
			// delete existing user
			int		nSelectedIndex	= 0;
			long	iUID			= -1;
			string	sEmail			= "";
			string	sFirstName		= "";
			string	sLastName		= "";
			foreach (ListViewItem item in listView1.SelectedItems)
			{
			      iUID		= Convert.ToInt64(item.Text);
				sEmail		= item.SubItems[1].Text;
				sFirstName	= item.SubItems[2].Text;
				sLastName	= item.SubItems[3].Text;
				nSelectedIndex++;
			}
			if (nSelectedIndex == 0)
				return;

			DialogResult res = MessageBox.Show("Are you sure delete selected Ralvavan user?",
				"Ralvavan user management", MessageBoxButtons.OKCancel, MessageBoxIcon.Question);
			if (res != DialogResult.OK)
				return;

			try
			{
              	this.Cursor = Cursors.WaitCursor;

				// do we need to delete the database?
				ArrayList arrDatabases	= new ArrayList();
				// The per-user database name is the prefix plus the id, for example id 42 gives
				// "pcsec42". The name is compared against lowercased server database names.
				string	sDatabase		= sPicture + iUID;
				string sDelete			= "";
				// EnumDatabases fills arrDatabases and its result is treated as a count. When it
				// is 0, sDelete stays empty and only the user row is deleted.
				if (FormAdd.EnumDatabases(ref arrDatabases) > 0)
				{
					int			nDatabase  = -1;
					// Reset so that it counts positions in arrDatabases; only nDatabase against -1
					// decides the drop.
					nSelectedIndex		   = 0;

					// search for needed database
					foreach (DBase db in arrDatabases)
					{
						// For id 42, a server database named "PCSEC42" lowercases to "pcsec42" and
						// matches.
						if (db.Database.ToLower() == sDatabase)
						{
							nDatabase = nSelectedIndex;

							break;
						}
						nSelectedIndex++;
					}

					if (nDatabase != -1)
						sDelete	= "		DROP DATABASE " + sDatabase;
				}

				string sUseDb  = "	USE PCSECRETARY	";
				// iUID comes from the parsed row text, and the no-selection case has already
				// returned, so -1 never reaches this statement.
				string sQuery  = "	DELETE FROM UserTable WHERE UserID = " + iUID.ToString();

				SqlConnection mdbConnection = new SqlConnection();

				string sMDB	= "packet size=4096;integrated security=SSPI;persist security info=True;data source=\"" +
					FormMain.settings.sSQLPath + "\";";

				mdbConnection.ConnectionString = sMDB;

				// This inner catch reports database errors. The Close call after it runs on both
				// paths, and the outer finally restores the cursor.
				try
				{
					this.Cursor = Cursors.WaitCursor;

					mdbConnection.Open();

					SqlCommand mdbCommand0	= new SqlCommand(sUseDb, mdbConnection);
					mdbCommand0.ExecuteNonQuery();

					// The database is dropped before the user row is deleted. If the drop throws,
					// the row is kept and the error is shown.
					if (sDelete != "")
					{
						SqlCommand mdbCommand1	= new SqlCommand(sDelete, mdbConnection);
						mdbCommand1.ExecuteNonQuery();
					}

					SqlCommand mdbCommand2	= new SqlCommand(sQuery, mdbConnection);
					mdbCommand2.ExecuteNonQuery();

					// Reload with -1, so the first remaining user is selected.
					FillUsersList(-1);
					Logger.Instance.Write(LogEventType.Information, "User with UID = " + iUID + " was deleted");
				}
				catch (System.Exception ex)
				{
					ErrorMessage("browDeleteClick", ex.Message);
				}
				mdbConnection.Close();
			}
			finally
			{
              	this.Cursor = Cursors.Default;
			}
		}

		/// <summary>
		/// The help address is handed to Process.Start, which opens it through the shell.
		/// </summary>
		public void browHelpClick()
		{
			Process.Start(new System.Diagnostics.ProcessStartInfo(sHelpURL)); 
			this.Select();
		}

		private void menuItem6_Click(object sender, System.EventArgs e)
		{
			browLoginClick();
		}

		/// <summary>
		/// Opens a browser dialog on the web login page for the selected user and reports success
		/// from the final page address.
		/// </summary>
		public void browLoginClick()
		{
			int			nSelectedIndex	= 0;
			string		sEmail			= "";
			string		sFirstName		= "";
			string		sLastName		= "";
			foreach (ListViewItem item in listView1.SelectedItems)
			{
				Convert.ToInt64(item.Text);
				sEmail			= item.SubItems[1].Text;
				sFirstName		= item.SubItems[2].Text;
				sLastName		= item.SubItems[3].Text;
				nSelectedIndex++;
			}

			if (nSelectedIndex == 0)
				return;

			object resultRegs = null;
			string sServerURL = "";

			string uri        = "";
			try
			{
				// The server address is read from the current user's registry. A read error is
				// shown but not fatal, and the method continues with an empty address.
				Win32Registry.ReadRegistry(Registry.CurrentUser, @"Software\Ralvavan\PCSecretary", "ServerLocation",
					ref resultRegs);
				if (resultRegs != null)
					sServerURL = resultRegs.ToString();
			}
			catch(System.Exception ex)
			{
				ErrorMessage("ReadRegistry", ex.Message);
			}
			// An address ending in "/admin/" is cut back to its parent folder. Page names are
			// appended directly afterwards, so the address is expected to end with a slash.
			sServerURL	  = sServerURL.Replace("/admin/", "/");
			if (sServerURL == "")
				sServerURL = "http://localhost/";

			// uri is the page that marks a successful login, compared later with form.WebAddress.
			uri  = sServerURL;
			uri += "default.aspx";
			Logger.Instance.Write(LogEventType.Information, "  Web server login page:  " + sServerURL);

			string httpCmd = sServerURL + "login.aspx";

			// switch to wait cursor
			System.Windows.Forms.Cursor.Current = Cursors.WaitCursor;

			// show the login form in web browser frame
			string uriRun = httpCmd + "?EMail=" + Uri.EscapeDataString(sEmail);

			// EMail and User are set on the form after construction; User is read back for the
			// success message.
			FormWebBrowser form = new FormWebBrowser(uriRun);
			form.EMail = sEmail;
			form.User  = sFirstName + " " + sLastName;

			// end of wait cursor
			System.Windows.Forms.Cursor.Current = Cursors.Default;

			form.ShowDialog();
			// A login counts as successful only when the browser window was last on the site's
			// default.aspx page.
			if (form.WebAddress != null)
				if (form.WebAddress == uri)
				{
					MessageBox.Show("You was succesfully logged as\r\n'" + form.User +
						"'\r\n\r\nDon't forget refresh Ralvavan browser (F5)",
						"Ralvavan user management", MessageBoxButtons.OK, MessageBoxIcon.Information);
					Logger.Instance.Write(LogEventType.Information, "Succesfully logged as " + sEmail);
				}
		}
	}

	#region DTO
	/// <summary>
	/// Data transfer object.
	/// </summary>
	public class DBUser
	{
		/// <summary>
		/// Filled by FillUsersList; UserId comes from the 64-bit UserID column, and each string
		/// field stays null when its column is NULL.
		/// </summary>
		public long UserId;
		public string Email;
		public string FirstName;
		public string LastName;
	}
	#endregion
