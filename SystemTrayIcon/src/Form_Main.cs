/*
 * Runs as a tray application that keeps a per-user list of RALVAVAN servers and points the ObroNix
 * browser form at the chosen one. Main lets only one instance run, guarded by a named mutex, and
 * then builds Form_Main, whose constructor kills any running File Sync, checks the licence and
 * creates the browser form. Form_Main_Load reads the XML server list into the servers hashtable
 * (URL to nickname), fills the list view from it and, on the first load only, reconnects to the
 * saved current server. Each add, rename, remove or connect updates the hashtable or
 * label_currentServer and then rewrites the whole file. Closing the window by hand only hides it.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Xml;
using System.Diagnostics;
using System.Threading;
using System.Security.Permissions;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using Microsoft.Win32;


namespace SystemTrayIcon
{
	/// <summary>
	/// Under .NET code access security the Demand requires callers into this class to hold full
	/// trust, and ComVisible exposes the class to COM.
	/// </summary>
	[PermissionSet(SecurityAction.Demand, Name="FullTrust"), System.Runtime.InteropServices.ComVisible(true)]

    public class Form_Main : System.Windows.Forms.Form
	{		
		#region instantiate ObroNix Form and other references
        private static string mutexName = "B6F0A0B4-098A-435c-9455-C8BBE7FA6FAA";

        /// <summary>
        /// Created once in the constructor and reused for every show, connect, refresh and logout
        /// rather than being recreated. Its accountSelectClickEvent and selectServerEvent are
        /// handled below.
        /// </summary>
        private ObroNix.Form_browser form_browser;

        /// <summary>
        /// Filled only by loadSettingFromFile, from the file's CurrentServerName attribute.
        /// </summary>
        public string currentServerName;
        public string currentServerURL;

        private System.Windows.Forms.NotifyIcon notifyIcon1;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.Button button3;
        private System.Windows.Forms.Button button_addNewServer;
        private System.Windows.Forms.Button button_RemoveServer;
        private System.Windows.Forms.Panel panel_newServer;
        private System.Windows.Forms.TextBox textBox_serverName;
        private System.Windows.Forms.TextBox textBox_serverURL;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.ListView listView1;
        private System.Windows.Forms.Button button_done;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.TextBox textBox_selectedURL;
        private System.Windows.Forms.Button button_connect;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label label_currentServer;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem1_notebook;
        private System.Windows.Forms.ToolStripMenuItem toolStripMenuItem1_browser;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
        private System.Windows.Forms.ToolStripMenuItem loginToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem quitToolStripMenuItem;
        private System.Windows.Forms.RichTextBox richTextBox1;
        private System.Windows.Forms.ToolStripMenuItem toolBoxToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem activateLicenseToolStripMenuItem;
        private System.ComponentModel.IContainer components;
             
        /// <summary>
        /// Built as a field initialiser, so the licence form exists before the constructor body
        /// runs its licence check.
        /// </summary>
        private CherryTomato_Server.MainForm licenseform = new CherryTomato_Server.MainForm();

        ArrayList serverList_ = new System.Collections.ArrayList();

        /// <summary>
        /// Maps a server URL (the list rows' Tag) to its nickname. Keys read from the file are
        /// lower-cased. A hashtable keeps no order, so the ListView's ascending Sorting on the
        /// nickname sets the row order.
        /// </summary>
        private Hashtable servers = new System.Collections.Hashtable();

        /// <summary>
        /// Static, so it is shared by every Form_Main. Main builds a single one.
        /// </summary>
        static bool isFirstLoad = true;

        /// <summary>
        /// The server list is kept per user, under the Documents folder.
        /// </summary>
        public static string ServerListFileName = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
           + "\\Ralvavan Saved Files\\Personal Settings\\RALVAVAN Servers.xml";
        #endregion

        #region Main
        /// <summary>
        /// Any running File Sync is killed before the designer controls are built.
        /// </summary>
        public Form_Main()
		{
            // kill old File Sync

            KillOldRalvavanFileSync();

			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			System.Windows.Forms.Application.EnableVisualStyles();
            
            string FileSyncFile = Ralvavan.Config.Registry.clientLocation + "Ralvavan File Sync.exe";

            #region instantiate browser;
            if (form_browser == null)
            {
                form_browser = new ObroNix.Form_browser();
            }
            #endregion

            // These three list view handlers are wired here rather than in InitializeComponent.
            listView1.AfterLabelEdit += new LabelEditEventHandler(listView1_AfterLabelEdit);
            listView1.SelectedIndexChanged += new EventHandler(listView1_SelectedIndexChanged);
            listView1.DoubleClick += new EventHandler(listView1_DoubleClick);

            #region license check out
            // With an invalid licence, an expired evaluation (fewer than 0 days left) shows and
            // focuses the licence form. A running evaluation shows it with its timer off.
            if (!licenseform.isValidLicense())
            {
                if (licenseform.evaluationDaysLeft() < 0)
                {
                    licenseform.Visible = true;
                    licenseform.Activate();
                }


                else

                {
                    licenseform.Visible = true;
                    licenseform.timer.Enabled = false;
                }
            }
            else
            {
                // it's a valid license;
                licenseform.Visible = false;
                licenseform.timer.Enabled = false;
                // The caption joins the text with the licensee and no space, e.g. "License to:" +
                // grantedTo(). It replaces the designer text "License to: [Evaluation]".
                this.activateLicenseToolStripMenuItem.Text = "License to:" + licenseform.grantedTo();
            }
            #endregion

            // Handlers are attached after the initial check, so the check itself does not raise
            // the valid-licence handler here.
            licenseform.validLicenseEvent += new CherryTomato_Server.MainForm.ValidLicenseEventHandler(licenseform_validLicenseEvent);

            // accountSelectClickEvent launches the local accounts tool, and selectServerEvent
            // brings this server list forward.
            form_browser.accountSelectClickEvent += new ObroNix.Form_browser.AccountSelectClickDelegate(form_browser_accountSelectClickEvent);
            form_browser.selectServerEvent += new ObroNix.Form_browser.SelectServerEventDelegate(form_browser_selectServerEvent);
        }

        /// <summary>
        /// Only processes named exactly "Ralvavan File Sync" are targeted here. The wider name list
        /// of kill_RalvavanProcesses is not used.
        /// </summary>
        private void KillOldRalvavanFileSync()
        {
                // kill old File Sync

                Process[] fileSyncProcess = System.Diagnostics.Process.GetProcessesByName("Ralvavan File Sync");

                // A process may exit or refuse termination between listing and Kill. That failure
                // is skipped so the rest are still tried.
                foreach (Process fileSyncP in fileSyncProcess)
                {
                    try
                    {
                        fileSyncP.Kill();
                    }
                    catch
                    {
                        continue;
                    }
                }
        }

        /// <summary>
        /// When the browser raises selectServerEvent, the server list window is shown and brought
        /// forward.
        /// </summary>
        private void form_browser_selectServerEvent()
        {
            this.Show();
            this.Activate();
        }

        /// <summary>
        /// LocalRalvavanAccounts.exe is looked for only beside this executable. If it is missing,
        /// the click does nothing and no message is shown.
        /// </summary>
        private void form_browser_accountSelectClickEvent()
        {
                
                string w_appDir = Application.StartupPath + Path.DirectorySeparatorChar;
                string w_accountMgr = w_appDir + "LocalRalvavanAccounts.exe";

                if (File.Exists(w_accountMgr))
                {
                    Process.Start(w_accountMgr);
                }
        }

        /// <summary>
        /// Decides which processes kill_RalvavanProcesses ends, by whole-name match. The list has
        /// no "ObroNix" entry, so processes of that name, which Main's quit path kills, are left
        /// running by it.
        /// </summary>
        private bool isRalvavanProcess(string name)
        {
            // Names are process names without ".exe". The comparison below ignores case.
            string[] p_inotatmatoProcess ={"Ralvavan File Sync",
                                          "ralvavan_browser2",
                                          "BelreTra",
                                          "thumbnails_spinOff",
                                          "PSUmgr",
                                          "PSImport",
                                          "Ralvavan Folder Scanner_Local",
                                          "PSBGui",
                                          "PSBackup",
                                          "RALVAVAN.FlashMessage",
                                          "LocalRalvavanAccounts"};
                
                                         

                foreach (string N in p_inotatmatoProcess)
                { 
                    // For example, "belretra" and "BELRETRA" both match "BelreTra", but
                    // "BelreTra2" does not.
                    if (name.ToLower() == N.ToLower())
                    {
                        return true;
                    }
                }

                return false;
        }

        /// <summary>
        /// Called from the Quit menu, and from FormClosing on an exit call or a Windows shutdown.
        /// </summary>
        private void kill_RalvavanProcesses()
        {
            
                // This lists every process on the machine. Reading ProcessName can throw for one
                // that has just exited, which the catch skips.
                Process[] p_allProcess =  System.Diagnostics.Process.GetProcesses();

                foreach (Process p in  p_allProcess)
                {
                    try
                    {
                        if (isRalvavanProcess(p.ProcessName))
                        {
                            p.Kill();
                        }
                    }
                    catch
                    {
                        continue;
                    }
                }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Besides the layout, this wires Load, FormClosing, the tray icon's double-click, the
        /// context menu's Opening and every menu and button Click handler. The list view's handlers
        /// are attached in the constructor instead.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form_Main));
            this.notifyIcon1 = new System.Windows.Forms.NotifyIcon(this.components);
            this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.quitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.activateLicenseToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator();
            this.toolBoxToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1_notebook = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripMenuItem1_browser = new System.Windows.Forms.ToolStripMenuItem();
            this.loginToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.button_addNewServer = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.button_RemoveServer = new System.Windows.Forms.Button();
            this.panel_newServer = new System.Windows.Forms.Panel();
            this.richTextBox1 = new System.Windows.Forms.RichTextBox();
            this.textBox_serverName = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.button3 = new System.Windows.Forms.Button();
            this.button2 = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.textBox_serverURL = new System.Windows.Forms.TextBox();
            this.listView1 = new System.Windows.Forms.ListView();
            this.textBox_selectedURL = new System.Windows.Forms.TextBox();
            this.button_done = new System.Windows.Forms.Button();
            this.panel1 = new System.Windows.Forms.Panel();
            this.groupBox1 = new System.Windows.Forms.GroupBox();
            this.label_currentServer = new System.Windows.Forms.Label();
            this.button_connect = new System.Windows.Forms.Button();
            this.panel2 = new System.Windows.Forms.Panel();
            this.label5 = new System.Windows.Forms.Label();
            this.contextMenuStrip1.SuspendLayout();
            this.panel_newServer.SuspendLayout();
            this.panel1.SuspendLayout();
            this.groupBox1.SuspendLayout();
            this.SuspendLayout();
            // 
            // notifyIcon1
            // 
            this.notifyIcon1.BalloonTipText = "Right click...";
            this.notifyIcon1.ContextMenuStrip = this.contextMenuStrip1;
            this.notifyIcon1.Icon = ((System.Drawing.Icon)(resources.GetObject("notifyIcon1.Icon")));
            this.notifyIcon1.Text = "Welcome to Ralvavan, loading...";
            this.notifyIcon1.Visible = true;
            this.notifyIcon1.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.notifyIcon1_MouseDoubleClick);
            // 
            // contextMenuStrip1
            // 
            this.contextMenuStrip1.BackColor = System.Drawing.Color.WhiteSmoke;
            this.contextMenuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.quitToolStripMenuItem,
            this.activateLicenseToolStripMenuItem,
            this.toolStripMenuItem1,
            this.toolBoxToolStripMenuItem,
            this.toolStripMenuItem1_notebook,
            this.toolStripMenuItem1_browser,
            this.loginToolStripMenuItem});
            this.contextMenuStrip1.Name = "contextMenuStrip1";
            this.contextMenuStrip1.Size = new System.Drawing.Size(197, 164);
            this.contextMenuStrip1.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenuStrip1_Opening);
            // 
            // quitToolStripMenuItem
            // 
            this.quitToolStripMenuItem.BackColor = System.Drawing.Color.WhiteSmoke;
            this.quitToolStripMenuItem.ForeColor = System.Drawing.Color.Black;
            this.quitToolStripMenuItem.Name = "quitToolStripMenuItem";
            this.quitToolStripMenuItem.Size = new System.Drawing.Size(196, 22);
            this.quitToolStripMenuItem.Text = "Quit";
            this.quitToolStripMenuItem.Click += new System.EventHandler(this.quitToolStripMenuItem_Click);
            // 
            // activateLicenseToolStripMenuItem
            // 
            this.activateLicenseToolStripMenuItem.Name = "activateLicenseToolStripMenuItem";
            this.activateLicenseToolStripMenuItem.Size = new System.Drawing.Size(196, 22);
            this.activateLicenseToolStripMenuItem.Text = "License to: [Evaluation]";
            this.activateLicenseToolStripMenuItem.Click += new System.EventHandler(this.activateLicenseToolStripMenuItem_Click);
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.BackColor = System.Drawing.Color.WhiteSmoke;
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            this.toolStripMenuItem1.Size = new System.Drawing.Size(193, 6);
            // 
            // toolBoxToolStripMenuItem
            // 
            this.toolBoxToolStripMenuItem.BackColor = System.Drawing.Color.LightSalmon;
            this.toolBoxToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("toolBoxToolStripMenuItem.Image")));
            this.toolBoxToolStripMenuItem.Name = "toolBoxToolStripMenuItem";
            this.toolBoxToolStripMenuItem.Size = new System.Drawing.Size(196, 22);
            this.toolBoxToolStripMenuItem.Text = "Tool Box";
            this.toolBoxToolStripMenuItem.Click += new System.EventHandler(this.toolBoxToolStripMenuItem_Click);
            // 
            // toolStripMenuItem1_notebook
            // 
            this.toolStripMenuItem1_notebook.BackColor = System.Drawing.Color.LightGreen;
            this.toolStripMenuItem1_notebook.Image = global::SystemTrayIcon.Properties.Resources.BelreTra_M;
            this.toolStripMenuItem1_notebook.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.toolStripMenuItem1_notebook.Name = "toolStripMenuItem1_notebook";
            this.toolStripMenuItem1_notebook.Size = new System.Drawing.Size(196, 22);
            this.toolStripMenuItem1_notebook.Text = "RALVAVAN NoteBook";
            this.toolStripMenuItem1_notebook.Click += new System.EventHandler(this.toolStripMenuItem1_notebook_Click);
            // 
            // toolStripMenuItem1_browser
            // 
            this.toolStripMenuItem1_browser.BackColor = System.Drawing.Color.LightPink;
            this.toolStripMenuItem1_browser.Image = global::SystemTrayIcon.Properties.Resources.Ralvavan;
            this.toolStripMenuItem1_browser.Name = "toolStripMenuItem1_browser";
            this.toolStripMenuItem1_browser.Size = new System.Drawing.Size(196, 22);
            this.toolStripMenuItem1_browser.Text = "ObroNix";
            this.toolStripMenuItem1_browser.Click += new System.EventHandler(this.toolStripMenuItem1_browser_Click);
            // 
            // loginToolStripMenuItem
            // 
            this.loginToolStripMenuItem.BackColor = System.Drawing.Color.LightYellow;
            this.loginToolStripMenuItem.Image = ((System.Drawing.Image)(resources.GetObject("loginToolStripMenuItem.Image")));
            this.loginToolStripMenuItem.Name = "loginToolStripMenuItem";
            this.loginToolStripMenuItem.Size = new System.Drawing.Size(196, 22);
            this.loginToolStripMenuItem.Text = "Select a Server";
            this.loginToolStripMenuItem.Click += new System.EventHandler(this.loginToolStripMenuItem_Click);
            // 
            // button_addNewServer
            // 
            this.button_addNewServer.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_addNewServer.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.button_addNewServer.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_addNewServer.Location = new System.Drawing.Point(160, 280);
            this.button_addNewServer.Name = "button_addNewServer";
            this.button_addNewServer.Size = new System.Drawing.Size(152, 24);
            this.button_addNewServer.TabIndex = 6;
            this.button_addNewServer.Text = "Add a New Server Location";
            this.button_addNewServer.Click += new System.EventHandler(this.button_addNewServer_Click);
            // 
            // label1
            // 
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(16, 64);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(280, 26);
            this.label1.TabIndex = 5;
            this.label1.Text = "2. Your Server List ( click to connect):";
            // 
            // button_RemoveServer
            // 
            this.button_RemoveServer.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button_RemoveServer.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.button_RemoveServer.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_RemoveServer.Location = new System.Drawing.Point(160, 312);
            this.button_RemoveServer.Name = "button_RemoveServer";
            this.button_RemoveServer.Size = new System.Drawing.Size(152, 23);
            this.button_RemoveServer.TabIndex = 9;
            this.button_RemoveServer.Text = "Remove a Server Location";
            this.button_RemoveServer.Click += new System.EventHandler(this.button_RemoveServer_Click);
            // 
            // panel_newServer
            // 
            this.panel_newServer.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.panel_newServer.Controls.Add(this.richTextBox1);
            this.panel_newServer.Controls.Add(this.textBox_serverName);
            this.panel_newServer.Controls.Add(this.label4);
            this.panel_newServer.Controls.Add(this.button3);
            this.panel_newServer.Controls.Add(this.button2);
            this.panel_newServer.Controls.Add(this.label3);
            this.panel_newServer.Controls.Add(this.label2);
            this.panel_newServer.Controls.Add(this.textBox_serverURL);
            this.panel_newServer.Location = new System.Drawing.Point(0, 140);
            this.panel_newServer.Name = "panel_newServer";
            this.panel_newServer.Size = new System.Drawing.Size(320, 263);
            this.panel_newServer.TabIndex = 10;
            this.panel_newServer.Visible = false;
            // 
            // richTextBox1
            // 
            this.richTextBox1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.richTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.richTextBox1.ForeColor = System.Drawing.Color.Gray;
            this.richTextBox1.Location = new System.Drawing.Point(16, 216);
            this.richTextBox1.Name = "richTextBox1";
            this.richTextBox1.Size = new System.Drawing.Size(293, 40);
            this.richTextBox1.TabIndex = 11;
            this.richTextBox1.Text = "Note: to setup this computer for remote login,  you need to add the server port to  Window firewall exception. ";
            // 
            // textBox_serverName
            // 
            this.textBox_serverName.Location = new System.Drawing.Point(24, 32);
            this.textBox_serverName.Name = "textBox_serverName";
            this.textBox_serverName.Size = new System.Drawing.Size(262, 20);
            this.textBox_serverName.TabIndex = 0;
            this.textBox_serverName.Text = "[server nickname]";
            // 
            // label4
            // 
            this.label4.Location = new System.Drawing.Point(48, 80);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(222, 40);
            this.label4.TabIndex = 10;
            this.label4.Text = "Examples:  http://localhost:1234/,  http://albums.example/,  http://[computer name]:[port number]/.";
            // 
            // button3
            // 
            this.button3.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button3.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.button3.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button3.Location = new System.Drawing.Point(186, 160);
            this.button3.Name = "button3";
            this.button3.Size = new System.Drawing.Size(72, 24);
            this.button3.TabIndex = 9;
            this.button3.Text = "Cancel";
            this.button3.Click += new System.EventHandler(this.button3_Click);
            // 
            // button2
            // 
            this.button2.BackColor = System.Drawing.SystemColors.Control;
            this.button2.Cursor = System.Windows.Forms.Cursors.Hand;
            this.button2.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.button2.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button2.Location = new System.Drawing.Point(48, 160);
            this.button2.Name = "button2";
            this.button2.Size = new System.Drawing.Size(72, 24);
            this.button2.TabIndex = 8;
            this.button2.Text = "Ok";
            this.button2.UseVisualStyleBackColor = false;
            this.button2.Click += new System.EventHandler(this.button2_Click);
            // 
            // label3
            // 
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.Location = new System.Drawing.Point(8, 64);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(200, 56);
            this.label3.TabIndex = 3;
            this.label3.Text = "Server address:";
            // 
            // label2
            // 
            this.label2.BackColor = System.Drawing.Color.Transparent;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.Location = new System.Drawing.Point(8, 8);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(160, 23);
            this.label2.TabIndex = 2;
            this.label2.Text = "Name this server:";
            // 
            // textBox_serverURL
            // 
            this.textBox_serverURL.Location = new System.Drawing.Point(24, 128);
            this.textBox_serverURL.Name = "textBox_serverURL";
            this.textBox_serverURL.Size = new System.Drawing.Size(262, 20);
            this.textBox_serverURL.TabIndex = 1;
            this.textBox_serverURL.Text = "[server URL]";
            // 
            // listView1
            // 
            this.listView1.FullRowSelect = true;
            this.listView1.LabelEdit = true;
            this.listView1.Location = new System.Drawing.Point(16, 96);
            this.listView1.Name = "listView1";
            this.listView1.Size = new System.Drawing.Size(296, 128);
            this.listView1.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.listView1.TabIndex = 11;
            this.listView1.UseCompatibleStateImageBehavior = false;
            this.listView1.View = System.Windows.Forms.View.Details;
            // 
            // textBox_selectedURL
            // 
            this.textBox_selectedURL.Location = new System.Drawing.Point(16, 240);
            this.textBox_selectedURL.Name = "textBox_selectedURL";
            this.textBox_selectedURL.Size = new System.Drawing.Size(296, 20);
            this.textBox_selectedURL.TabIndex = 12;
            this.textBox_selectedURL.Text = "[selected server URL]";
            // 
            // button_done
            // 
            this.button_done.BackColor = System.Drawing.SystemColors.Control;
            this.button_done.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_done.Location = new System.Drawing.Point(40, 295);
            this.button_done.Name = "button_done";
            this.button_done.Size = new System.Drawing.Size(56, 23);
            this.button_done.TabIndex = 13;
            this.button_done.Text = "Done";
            this.button_done.UseVisualStyleBackColor = false;
            this.button_done.Click += new System.EventHandler(this.button_done_Click);
            // 
            // panel1
            // 
            this.panel1.AutoScroll = true;
            this.panel1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(204)))), ((int)(((byte)(255)))), ((int)(((byte)(153)))));
            this.panel1.Controls.Add(this.groupBox1);
            this.panel1.Controls.Add(this.button_connect);
            this.panel1.Controls.Add(this.label1);
            this.panel1.Controls.Add(this.listView1);
            this.panel1.Controls.Add(this.textBox_selectedURL);
            this.panel1.Controls.Add(this.button_done);
            this.panel1.Controls.Add(this.button_addNewServer);
            this.panel1.Controls.Add(this.button_RemoveServer);
            this.panel1.Location = new System.Drawing.Point(8, 44);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(328, 344);
            this.panel1.TabIndex = 14;
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.label_currentServer);
            this.groupBox1.Location = new System.Drawing.Point(8, 8);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(304, 44);
            this.groupBox1.TabIndex = 16;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = "1. You are currently connected to server:";
            // 
            // label_currentServer
            // 
            this.label_currentServer.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_currentServer.Location = new System.Drawing.Point(24, 16);
            this.label_currentServer.Name = "label_currentServer";
            this.label_currentServer.Size = new System.Drawing.Size(272, 23);
            this.label_currentServer.TabIndex = 0;
            this.label_currentServer.Text = "[not selected]";
            // 
            // button_connect
            // 
            this.button_connect.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(128)))));
            this.button_connect.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.button_connect.Location = new System.Drawing.Point(16, 266);
            this.button_connect.Name = "button_connect";
            this.button_connect.Size = new System.Drawing.Size(112, 23);
            this.button_connect.TabIndex = 14;
            this.button_connect.Text = "Connect To Server";
            this.button_connect.UseVisualStyleBackColor = false;
            this.button_connect.Click += new System.EventHandler(this.button_connect_Click);
            // 
            // panel2
            // 
            this.panel2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(217)))), ((int)(((byte)(132)))));
            this.panel2.Location = new System.Drawing.Point(0, 0);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(344, 16);
            this.panel2.TabIndex = 15;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label5.Location = new System.Drawing.Point(60, 19);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(210, 20);
            this.label5.TabIndex = 16;
            this.label5.Text = "Select an RALVAVAN server";
            // 
            // Form_Main
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(173)))), ((int)(((byte)(217)))), ((int)(((byte)(132)))));
            this.ClientSize = new System.Drawing.Size(344, 403);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.panel_newServer);
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.panel1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "Form_Main";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "RALVAVAN Server List";
            this.Load += new System.EventHandler(this.Form_Main_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form_Main_FormClosing);
            this.contextMenuStrip1.ResumeLayout(false);
            this.panel_newServer.ResumeLayout(false);
            this.panel_newServer.PerformLayout();
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.groupBox1.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Windows Forms needs a single-threaded apartment on the UI thread for its COM-based
        /// controls, clipboard and drag-and-drop.
        /// </summary>
        [STAThread]
		private static void Main(string[] args)
		{
            // The quit argument is handled before any form is constructed, so no tray icon,
            // licence check or File Sync kill happens on that path.
            if (args.Length > 0)
            {
                // Only the first argument is read, and it is lower-cased first, so "QUIT" works
                // too. Any other argument starts the application normally.
                if (args[0].ToLower() == "quit")
                {
                    // every other ObroNix process: the running instance and its browsers
                    foreach (Process p in Process.GetProcessesByName("ObroNix"))
                    {
                        if (p.Id != Process.GetCurrentProcess().Id) p.Kill();
                    }
                    // The quit path never creates or waits on the mutex, so it works while the
                    // tray instance holds it.
                    return;
                }
            }

            #region make sure this instance is only instance running

            // Every instance must use this same name to detect the others. Changing it in one
            // build lets two instances run at once.
            string RalvavanSwitchMutexName = "64884AA1-99E3-44b8-8F04-2B0C58E88D80";

            bool createdNew;

            // If another running instance owns this named mutex, the WaitOne below times out after
            // one second. This instance then only shows the hint and returns.
            Mutex mutex = new Mutex(true, RalvavanSwitchMutexName , out createdNew);

            try
            {
                // wait for the current instance to release the mutex if necessary
                if (!mutex.WaitOne(1000, false))
                {
                    System.Windows.Forms.MessageBox.Show("\"RALVAVAN Control Center\" has been launched in the System Tray. Look for the \"Red Tomato\" icon in the ower rigth corner of your screen. Right click it to see menu.");
                    return;
                }

                // The form is constructed after the mutex check: its constructor kills old File
                // Sync and checks the licence, which a second instance must not do.
                Form_Main Form_Main_ = new Form_Main();
                Application.EnableVisualStyles();
                // Run keeps the message loop, and with it the mutex, alive until the form closes,
                // e.g. after the Quit menu's Application.Exit.
                Application.Run(Form_Main_);

            }
            catch (Exception e)
            {
                // A failure in the constructor or in the message loop is shown as a message
                // instead of ending the process with an unhandled exception.
                System.Windows.Forms.MessageBox.Show(e.Message);
            }
            finally
            {
                // The handle is closed whichever way Run or the check ends.
                mutex.Close();
            }

            #endregion
		}

        /// <summary>
        /// Runs on the form's Load event, and again from button2_Click after a server is added.
        /// Each run reloads the file and rebuilds the list from the hashtable.
        /// </summary>
        private void Form_Main_Load(object sender, EventArgs e)
        {
            // This only changes the tray tooltip. The tray menu itself comes from
            // InitializeComponent.
            this.createIconMenuStructure();

            // load servers list

            this.loadSettingFromFile();

            // populate ListView

            System.Collections.IDictionaryEnumerator it = this.servers.GetEnumerator();

            this.listView1.Clear();

            // Clear also removes the columns, so the single column is added again on every load.
            this.listView1.Columns.Add("Server Nicknames", 296, HorizontalAlignment.Left);


            while (it.MoveNext())
            {
                ListViewItem lvt = new ListViewItem();
                // Each row shows the nickname, and its Tag holds the URL key. The handlers read
                // the Tag to find the hashtable entry.
                lvt.Text = (String)it.Value;
                lvt.Tag = it.Key;
                this.listView1.Items.Add(lvt);
            }

            #region  if the current server is valid;

            // The flag is static, so the auto-connect and the "not selected" prompt run only on
            // the first load. Later calls, such as the reload after adding a server, only rebuild
            // the list.
            if (Form_Main.isFirstLoad)
            {
                Form_Main.isFirstLoad = false;

                // On the first load the window starts hidden, so only the tray icon shows unless a
                // branch below makes the window visible.
                this.Visible = false;

                #region if the existing server is in the list, connect to it;

                // The saved server is reconnected only if it is still a key in the loaded list. A
                // missing or placeholder value falls through and shows the list instead.
                if (this.currentServerURL != null && currentServerURL != "" && currentServerURL.ToLower() != "[not selected]")
                {
                    // When the saved URL is set but is no longer a key, neither this branch nor
                    // the else branch runs, and the window stays hidden.
                    if (this.servers.ContainsKey(currentServerURL))
                    {
                        this.SetServer(currentServerURL);

                        // The browser that SetServer has just shown is hidden again, so a start-up
                        // reconnect stays in the tray.
                        form_browser.Visible = false;
                    }
                }
                #endregion

                else if (this.listView1.Items.Count > 0)
                {
                    // With no saved server the list is shown with a prompt. With an empty list
                    // neither happens.
                    this.Visible = true;

                    MessageBox.Show("You have not select an RALVAVAN server. Please select a server from the list (in the small green dialogbox).");
                }
            }
            #endregion
        }

        public void createIconMenuStructure()
        {
            string sShellPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);

            // Replaces the designer's "Welcome to Ralvavan, loading..." tooltip once the form has
            // loaded.
            this.notifyIcon1.Text = "Right-click me!";
            this.notifyIcon1.Visible = true;
        }

        /// <summary>
        /// Connects to the Tag of the single selected row. With zero rows or several rows selected
        /// nothing happens.
        /// </summary>
        private void SetServer(object sender, System.EventArgs e)
        {
            if (listView1.SelectedItems.Count == 1)
            {
                string url = listView1.SelectedItems[0].Tag.ToString();

               this.SetServer(url); 
            }         

        }

        /// <summary>
        /// Turns a list URL into the browser's admin address and connects to it. The local Cassini
        /// URL first makes sure the RALVAVAN application is registered in Cassini, and any other
        /// http URL is used directly. On success both paths store the admin address in
        /// currentServerURL and Registry2.serverLocation and then show the browser.
        /// </summary>
        private void SetServer(string url)
        {
            // The trailing slash is added first, so the "admin/" suffix appended below always
            // joins as a path segment.
            if (!url.EndsWith("/"))
                url += "/";

            if (url == "" || url == null || url.ToLower().StartsWith("http") == false)
                return;

            // Stays empty unless Cassini reports a registered application URL.
            string cassiniURL = "";

            #region if user selects the local cassini server;

            // The local Cassini entry is recognised by its fixed address anywhere in the URL.
            // Every other http URL takes the remote branch.
            if (url.ToLower().IndexOf("http://localhost:7756/") > -1) // local cassini;
            {
                #region catch all errors;
                try
                {

                    #region if Cassini Web server is not installed;

                    // Without Cassini the method returns before the browser is touched.
                    if (!CassiniConfiguration.CassiniRegister.Cassini_exist())
                    {
                        MessageBox.Show("The Cassini Web Server is missing on this machine. RALVAVAN Server is not hosted on Cassini Web Server.");
                        return;
                    }

                    #endregion

                    // Up to three registration attempts run, with i at 0, 1 and 2. When i reaches
                    // 3 the user is asked to retry. Answering Yes sets i to 0, and the loop's
                    // increment makes the next pass i = 1, so the retry shows the "not successful"
                    // message rather than the first-time one.
                    for (int i = 0; i <= 3; i++)
                    {
                        if (3 == i)
                        {

                            // The address is cleared and serverLocation falls back to the bare
                            // Cassini base before the user is asked.
                            cassiniURL = "";

                            Ralvavan.Config.Registry2.serverLocation = "http://localhost:7756/";

                            DialogResult choice = MessageBox.Show("Failed to register RALVAVAN server application in Cassini server after several tries.\nDo you want to try again?"
                                                                 , "Register RALVAVAN to Cassini Server", MessageBoxButtons.YesNo);

                            if (choice == DialogResult.Yes)  // reset 
                            {
                                i = 0;

                            }
                            else
                            {
                                MessageBox.Show("Cassini Server is most likely the issue. Restart your computer will give it a fresh start. Please restart your computer and try register again.");
                                return;
                            }
                        }

                        // A non-empty result means the application is registered; an empty or null
                        // one sends this pass to the registration branch below.
                        string c_url = CassiniConfiguration.CassiniRegister.ultiDevCassini_WebServices.GetApplicationUrl(CassiniConfiguration.CassiniRegister._guid);

                        // check cassini services is running
                        string c_cassiniBase = CassiniConfiguration.CassiniRegister.ultiDevCassini_WebServices.Url.ToString();

                        // An empty service URL means the Cassini web service is not reachable, so
                        // registration stops here.
                        if (c_cassiniBase == null || c_cassiniBase == "")
                        {
                            MessageBox.Show("Cassini Server does not function properly. Please restart your computer and try again. Error RALVAVAN Switch #0805172125.");
                            return;
                        }

                        if (c_url != "" && c_url != null) // if it's already registered,
                        {
                            cassiniURL = c_url + "admin/";
                            currentServerURL = cassiniURL;

                            Ralvavan.Config.Registry2.serverLocation = cassiniURL;
                            break;
                        }
                        else // if it's not registered,
                        {
                            // i is 0 only on the first pass, so later passes show the try count,
                            // e.g. "No. of tries: 2" on the pass with i = 1.
                            if (i != 0)
                            {
                                MessageBox.Show("Register to Cassini was not successful the 1st time. Make sure 'RegisterCasini.exe' is not blocked by your firewall.\n    No. of tries: " + (i + 1) + ".");
                            }
                            else
                            {
                                MessageBox.Show("Try to register RALVAVAN Server Application in Cassini server the 1st time.");
                            }

                            // check if registerCassini.exe exists;

                            string programFolder = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);

                            try
                            {
                                string registerCassini = programFolder + "\\RALVAVAN\\Album Client\\RegisterCasini.exe";
                                // Nothing waits for RegisterCasini.exe to exit. The loop only
                                // sleeps and then asks Cassini again on the next pass.
                                if (File.Exists(registerCassini))
                                {
                                    Process.Start(registerCassini);
                                    // The UI thread waits 3000 ms so RegisterCasini.exe can finish
                                    // before the next pass asks Cassini for the application URL
                                    // again.
                                    System.Threading.Thread.Sleep(3000);
                                }
                                else
                                {
                                    // A missing registrar ends the method with serverLocation at
                                    // the bare Cassini base and the browser untouched.
                                    MessageBox.Show("RegisterCasini.exe is missing. Failed to register RALVAVAN application in Cassini server.");
                                    Ralvavan.Config.Registry2.serverLocation = "http://localhost:7756/";
                                    return;
                                }
                            }
                            catch (Exception e)
                            {
                                // A start failure is reported, but the loop goes on, so the next
                                // pass asks Cassini again.
                                MessageBox.Show("Failed to register RALVAVAN application in Cassini server. Error RALVAVAN Switch#0805190959: " + e.Message);
                                Ralvavan.Config.Registry2.serverLocation = "http://localhost:7756/";
                            }

                        }
                    } // end of registration loop;

                }

                #region catch all errors;

                catch (Exception e)
                {
                    // Unlike the returns above, an exception falls through to the browser calls
                    // below.
                    MessageBox.Show("Cassini Server is not function properly. Please restart your computer and try again. Error RALVAVAN Switch #07061205: " + e.Message);
                }

                #endregion 
                
                #endregion
                // The browser is pointed at the Cassini admin address, which is left empty after a
                // failed registration.
                form_browser.HideThumbnails();

                form_browser.ConnectToServer(cassiniURL);

                form_browser.Show();
                form_browser.Activate();


            }
            
            #endregion
            
            else
            {

                 string remoteURL = url + "admin/";
                 currentServerURL = remoteURL;
                
                // The same admin address goes both to the Registry2 setting and to
                // currentServerURL.
                Ralvavan.Config.Registry2.serverLocation = remoteURL;

                form_browser.HideThumbnails();

                form_browser.ConnectToServer(remoteURL);

                form_browser.Show();
                form_browser.Activate();

            }
        }
        
        #endregion


        private void Form_Main_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (System.Windows.Forms.Control.ModifierKeys == Keys.Control)
            {
                this.notifyIcon1.Visible = false;
                this.notifyIcon1.Dispose();

                for (int i = 0; i < Process.GetProcessesByName("ObroNix").Length - 1; i++)
                {

                    Process p = Process.GetProcessesByName("ObroNix")[i];
                    p.Kill();

                }

                for (int i = 0; i < Process.GetProcessesByName("Ralvavan File Sync").Length - 1; i++)
                {

                    Process p = Process.GetProcessesByName("Ralvavan File Sync")[i];
                    p.Kill();

                }

                for (int i = 0; i < Process.GetProcessesByName("LocalRalvavanAccounts").Length - 1; i++)
                {

                    Process p = Process.GetProcessesByName("LocalRalvavanAccounts")[i];
                    p.Kill();

                }
            }
            else
            {
                // Cancel the Closing event from closing the form.
                e.Cancel = true;

                this.Visible = false;
            }
        }

        


        #region button events and methods;
        /// <summary>
        /// Decides by CloseReason. A user close only hides the window. An exit call or a Windows
        /// shutdown ends the listed RALVAVAN processes. Any other reason with Ctrl held removes the
        /// tray icon and kills processes by name. In every case but a user close, the form then
        /// goes on to close.
        /// </summary>
        private void Form_Main_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Closing the window by hand only hides it, so the tray icon and the chosen server
            // stay alive.
            if (e.CloseReason == CloseReason.UserClosing)
            {
                // Cancel the Closing event from closing the form.
                e.Cancel = true;

                this.Visible = false;
                return;
            }

            // If it's shutdown or windows log out event; shutdown the following programs:
            if (e.CloseReason == CloseReason.ApplicationExitCall ||
                 e.CloseReason == CloseReason.WindowsShutDown)
            {
                // An exception while killing is swallowed, so the form still closes.
                try
                {

                    kill_RalvavanProcesses();

                }

                catch
                {

                }
            }

            
            else if (System.Windows.Forms.Control.ModifierKeys == Keys.Control)
            {
                // Reached only for close reasons other than a user close, an exit call or a
                // shutdown, and only while Ctrl is held at that moment. Otherwise the form closes
                // with no cleanup.
                this.notifyIcon1.Visible = false;
                this.notifyIcon1.Dispose();

                try
                {
                    for (int i = 0; i < Process.GetProcessesByName("ObroNix").Length - 1; i++)
                    {

                        Process p = Process.GetProcessesByName("ObroNix")[i];
                        p.Kill();

                    }

                    for (int i = 0; i < Process.GetProcessesByName("Ralvavan File Sync").Length - 1; i++)
                      {

                          Process p = Process.GetProcessesByName("Ralvavan File Sync")[i];
                          p.Kill();

                      }

                      for (int i = 0; i < Process.GetProcessesByName("LocalRalvavanAccounts").Length - 1; i++)
                      {

                          Process p = Process.GetProcessesByName("LocalRalvavanAccounts")[i];
                          p.Kill();

                      }
                }
                catch
                { 
                
                }
            }
        }

        /// <summary>
        /// The panel's Ok and Cancel buttons (button2 and button3) hide it again.
        /// </summary>
        private void button_addNewServer_Click(object sender, EventArgs e)
        {
            panel_newServer.Visible = true;
        }

        /// <summary>
        /// Saving here keeps the current server and the list for the next start.
        /// </summary>
        private void button_done_Click(object sender, EventArgs e)
        {
            this.Visible = false;
            this.saveSettingToFile();
        }

        /// <summary>
        /// Selecting a row connects straight away through button_connect_Click, which also saves
        /// the settings file.
        /// </summary>
        private void listView1_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (listView1.SelectedItems.Count == 1)
            {

                textBox_selectedURL.Text = listView1.SelectedItems[0].Tag.ToString();

                // Afterwards textBox_selectedURL holds the lower-cased Tag, so updateServerName
                // below receives the lower-cased URL.
                button_connect_Click(sender, e);

                // update server name we are at;
                form_browser.updateServerName(textBox_selectedURL.Text);
            }


            // The browser is shown even when the selection was cleared and no row is selected.
            form_browser.Show();
            form_browser.Activate();


            //if file history and synchem to magic folder is running, prompt to restart Notebook:

            Process[] syncer = Process.GetProcessesByName("BelreTra");


            // Any running BelreTra is closed on a server switch. The user is told first, and
            // only when one is running.
            if (syncer.Length > 0)
            {
                MessageBox.Show("RALVAVAN is switching to a different server. \nRALVAVAN Notebook will be closed. You can relaunch it again from \nRALVAVAN at the System Tray (Lower right of Task bar).");
            }

            foreach (Process mp in syncer)
            {
                try
                {
                    // A failed Kill stops the loop, so any later BelreTra processes are left
                    // running.
                    mp.Kill();
                }
                catch
                { break;

                }
            }
        }


        #endregion button events;


        /// <summary>
        /// The checks run in order, and the first failure shows its message and keeps the panel
        /// open.
        /// </summary>
        private void button2_Click(object sender, System.EventArgs e)
        {
            // make sure serverField not null
            if (textBox_serverURL == null)
            {
                System.Windows.Forms.MessageBox.Show("Please enter server address (URL)");
                return;
            }
            if (textBox_serverURL.Text.StartsWith("http://") == false || textBox_serverURL.Text.Length < 10)
            {
                System.Windows.Forms.MessageBox.Show("The server address is not a valid URL.");
                return;
            }
            // The address must end in "/" because SetServer appends "admin/" to it.
            if (textBox_serverURL.Text.EndsWith("/") == false)
            {
                System.Windows.Forms.MessageBox.Show("Did you forget to end the adress (URL) with a \"/\"?");
                return;
            }

            // make sure serverName is not null
            if (textBox_serverName == null)
            {
                System.Windows.Forms.MessageBox.Show("Please enter server name.");
                return;
            }

            // The nickname must be at least 2 characters long.
            if (textBox_serverName != null && textBox_serverName.Text.Length < 2)
            {

                // For example, "A" is refused and "AB" is accepted.
                System.Windows.Forms.MessageBox.Show("Please enter server name.");
                return;
            }

            // put in hash
            if (servers.ContainsKey(textBox_serverURL.Text) == false)
            {
                servers.Add(textBox_serverURL.Text, textBox_serverName.Text);
            }
            else
            {
                // An existing URL keeps its row and only gets the new nickname.
                servers[textBox_serverURL.Text] = textBox_serverName.Text;
            }

            //save to file;
            this.saveSettingToFile();

            //re-load;
            Form_Main_Load(sender, e);

            panel_newServer.Visible = false;
        }

        /// <summary>
        /// Cancel hides the panel and leaves both text boxes as typed.
        /// </summary>
        private void button3_Click(object sender, System.EventArgs e)
        {
            panel_newServer.Visible = false;
        }

        private void button_RemoveServer_Click(object sender, System.EventArgs e)
        {
            if (listView1.SelectedItems.Count == 1)
            {
                // The URL is lower-cased to match the keys the loader writes.
                textBox_selectedURL.Text = listView1.SelectedItems[0].Tag.ToString().ToLower();

                if (this.servers.ContainsKey(textBox_selectedURL.Text) == true)
                {
                    // Removing the online entry lasts only until the next load, which adds it back
                    // when the file lacks it.
                    servers.Remove(textBox_selectedURL.Text);

                    textBox_selectedURL.Text = "";
                    // The row is removed directly, so the list does not need to be rebuilt.
                    listView1.Items.Remove(listView1.SelectedItems[0]);

                    this.saveSettingToFile();
                }
            }
            else
            {
                MessageBox.Show("Please select one of the above servers to be removed from the list.");
            }

        }

        /// <summary>
        /// Connects to the single selected row, updates the current-server label and saves. The
        /// save runs on every click, even when nothing was connected.
        /// </summary>
        private void button_connect_Click(object sender, EventArgs e)
        {


            // active the browser ( with same url );

            if (listView1.SelectedItems.Count == 1)
            {

                textBox_selectedURL.Text = listView1.SelectedItems[0].Tag.ToString().ToLower();

                if (this.servers.ContainsKey(textBox_selectedURL.Text.ToLower()) == true)
                {

                    // SetServer(sender, e) reads the selected row's Tag again and connects. The
                    // label below is updated even when SetServer has returned early.
                    this.SetServer(sender, e);

                    // The label keeps the nickname as its text and the lower-cased URL as its Tag.
                    // saveSettingToFile writes both as the current server.
                    label_currentServer.Text = listView1.SelectedItems[0].Text;

                    label_currentServer.Tag = textBox_selectedURL.Text.ToLower();
                }
            }
            else
            {

                MessageBox.Show("Please select ONE of the servers to connect.");
            }

            this.saveSettingToFile();
        }

        private void panel1_Paint(object sender, PaintEventArgs e)
        {
        }

        /// <summary>
        /// Label is null when an edit ends without a change. Returning leaves the nickname as it
        /// was.
        /// </summary>
        private void listView1_AfterLabelEdit(object sender, LabelEditEventArgs e)
        {
            if (e.Label == null)
                return;

            if (listView1.SelectedItems.Count == 1)
            {
                // The rename is stored only when the selected row's lower-cased Tag is a key.
                // Otherwise the row shows the new text, but the hashtable and the file keep the
                // old nickname.
                if (servers.ContainsKey(listView1.SelectedItems[0].Tag.ToString().ToLower()) == true)
                {
                    string server_name = e.Label;

                    // An empty nickname is refused and the row keeps its old text.
                    if (server_name == "")
                    {
                        e.CancelEdit = true;
                        return;
                    }

                    // The nickname is stored under the lower-cased URL, and the whole file is
                    // rewritten.
                    servers[listView1.SelectedItems[0].Tag.ToString().ToLower()] = server_name;

                    this.saveSettingToFile();
                }

            }
        }

        #region save/load setting from xml file

        /// <summary>
        /// Rewrites the whole settings file from the servers hashtable and label_currentServer, so
        /// whatever is in memory replaces the file's contents.
        /// </summary>
        public void saveSettingToFile()
        {

            System.Xml.XmlDocument xml_doc = new System.Xml.XmlDocument();

            System.Xml.XmlDeclaration declare = xml_doc.CreateXmlDeclaration("1.0", "utf-8", null);

            xml_doc.InsertBefore(declare, xml_doc.DocumentElement);

            // Element and attribute names must match what loadSettingFromFile selects: ServerList,
            // CurrentServerName, CurrentServerURL, and Server with Name and URL.
            System.Xml.XmlElement root = xml_doc.CreateElement("ServerList");

            // User and Computer are written for reference only; loadSettingFromFile reads neither.
            root.SetAttribute("User", System.Windows.Forms.SystemInformation.UserName);
            root.SetAttribute("Computer", System.Environment.MachineName);

            // write the currently selected server;
            if (label_currentServer != null && label_currentServer.Text != "[not selected]" && label_currentServer.Tag.ToString() != "" && label_currentServer.Tag.ToString() !="")
            {
                root.SetAttribute("CurrentServerName", label_currentServer.Text);
                root.SetAttribute("CurrentServerURL", label_currentServer.Tag.ToString().ToLower());
            }
            else
            {
                // These placeholders are what the first load treats as no saved server, because it
                // skips an empty URL.
                root.SetAttribute("CurrentServerName", "[not selected]");
                root.SetAttribute("CurrentServerURL", "");
            }

            System.Collections.IDictionaryEnumerator it = servers.GetEnumerator();

            // One Server element is written per hashtable entry, with the key as URL and the value
            // as the nickname. Order follows the hashtable, not the list.
            while (it.MoveNext())
            {
                System.Xml.XmlElement Server = xml_doc.CreateElement("Server");
                Server.SetAttribute("Name", it.Value.ToString());
                Server.SetAttribute("URL", it.Key.ToString());

                root.AppendChild(Server);
            }

            xml_doc.AppendChild(root);

            try
            {
                // The settings folder under Documents may not exist on a fresh profile, so it is
                // created before saving. Any save error is shown, not thrown.
                if (!Directory.Exists(Path.GetDirectoryName(ServerListFileName)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(ServerListFileName));
                }
                xml_doc.Save(ServerListFileName);
            }
            catch (Exception e)
            {
                System.Windows.Forms.MessageBox.Show("RALVAVAN Switch Error# 0711210916: " + e.Message);
            }

        }

        /// <summary>
        /// Fills servers from the file and then adds the built-in entries. The file's Server nodes
        /// replace the hashtable contents, and its current server goes into label_currentServer and
        /// the two public fields. With no file the hashtable keeps what it had, and only the
        /// built-ins are added.
        /// </summary>
        public void loadSettingFromFile()
        {
            bool onlineServerFlag = false;
            bool localUltiCassiniFlag = false;
            bool localIISFlag = false;

            System.Xml.XmlDocument xml_doc = new System.Xml.XmlDocument();
            // With no resolver, loading never fetches an external DTD or entity that the file
            // might reference.
            xml_doc.XmlResolver = null;

            if (File.Exists(ServerListFileName))
            {
                xml_doc.Load(ServerListFileName);

                System.Xml.XmlNode nodeRoot = xml_doc.SelectSingleNode("ServerList");

                #region get current server;

                // A file without the CurrentServerName or CurrentServerURL attribute throws here.
                // The message is shown and the server entries below are still read.
                try
                {
                    label_currentServer.Text = nodeRoot.Attributes["CurrentServerName"].Value;
                    label_currentServer.Tag = nodeRoot.Attributes["CurrentServerURL"].Value;
                    currentServerName =  nodeRoot.Attributes["CurrentServerName"].Value;
                    currentServerURL = nodeRoot.Attributes["CurrentServerURL"].Value;
                }
                catch(Exception e)
                {
                    System.Windows.Forms.MessageBox.Show(e.Message);
                }

                #endregion

                System.Xml.XmlNodeList serversNodes = xml_doc.SelectNodes("ServerList/Server");
                
                if (serversNodes != null)
                {
                    // The hashtable is cleared only when the file exists, so a reload from
                    // button2_Click starts from the file's entries alone.
                    servers.Clear();
                    foreach (System.Xml.XmlNode node in serversNodes)
                    {

                        // A Server node that lacks Name or URL throws when its attribute is read.
                        // That one node is skipped and the rest are still loaded.
                        try
                        {
                            if (node.Attributes["Name"].Value != ""
                                && node.Attributes["URL"].Value != ""
                                && node.Attributes["URL"].Value.ToLower().StartsWith("http://") == true)
                            {
                            //flag up vital server nodes to see if they must be added back to list
                            
                                if (node.Attributes["URL"].Value.ToLower().IndexOf("http://localhost/7756/") > 0)
                                    { localUltiCassiniFlag = true;   }

                                else if (node.Attributes["URL"].ToString().ToLower().IndexOf("http://albums.example/") > 0)
                                    { onlineServerFlag = true;   }

                                else if (node.Attributes["URL"].ToString().ToLower().IndexOf("http://localhost/") > 0)
                                    { localIISFlag = true;   }
                                 
                                else if (servers.ContainsKey(node.Attributes["URL"].Value.ToLower()) == false)
                                {
                                    // Keys are stored lower-cased. The remove, connect and rename
                                    // handlers lower-case the selected tag before looking it up,
                                    // so they match this form.
                                    servers.Add(node.Attributes["URL"].Value.ToLower(), node.Attributes["Name"].Value);
                                }
                            }
                    }
                        catch
                        {
                            continue;
                        }
                    
                    }
                }
                
            }

            // just a manual confirmation of the built-in servers installed

            if (isUltiCassiniPresent() && localUltiCassiniFlag == false && servers.ContainsKey("http://localhost:7756/") == false)
            { servers.Add("http://localhost:7756/", "Local: On this computer (port 7756)"); }

            // The two local entries are added only when their software is detected. On a machine
            // without the Cassini files, for example, no port-7756 row appears unless the file
            // lists one.
            if (isIISPresent() && localIISFlag == false && servers.ContainsKey("http://localhost/") == false)
            { servers.Add("http://localhost/", "Local: On this computer (IIS)"); }

            // The online entry is always present after loading: it is added whenever the file does
            // not supply it.
            if (onlineServerFlag == false && servers.ContainsKey("http://albums.example/") == false)
            { servers.Add("http://albums.example/", "Online: RALVAVAN Fun Album"); }
        }


        /// <summary>
        /// Both the album server's admin page and the Cassini executable must exist under Program
        /// Files.
        /// </summary>
        public bool isUltiCassiniPresent()
        {
            bool w_present = false;
            //check if ultiCassini exists
            // C:\Program Files\Ralvavan\one album server\WWWROOT\Admin\adminframe.aspx
            // C:\Program Files\UltiDev\Cassini Web Server for ASP.NET 2.0\UltiDevCassinWebServer2.exe
            

            string  myComputerProgram = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
            string w_path = myComputerProgram + @"\ralvavan\one album server\WWWROOT\Admin\adminframe.aspx";
            string w_path2 = myComputerProgram + @"\UltiDev\Cassini Web Server for ASP.NET 2.0\UltiDevCassinWebServer2.exe";
           
    
            if (File.Exists(w_path) && File.Exists(w_path2)){
                    w_present = true; // OAS WEBsite Registered.
                }
            return w_present;
        }

        /// <summary>
        /// Both registry keys must be present under HKEY_LOCAL_MACHINE for this to return true.
        /// </summary>
        public bool isIISPresent()
        {
            // Specify key name.
            RegistryKey isKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\InetStp");
            // Registry key names are not case-sensitive, so the lower-case "software" path opens
            // the same key as "SOFTWARE".
            RegistryKey pnKey = Registry.LocalMachine.OpenSubKey(@"software\Microsoft\ASP.NET");

            if (isKey != null  && pnKey !=null)
                return true;
            else 
                return false;
        }
        #endregion

        #region if listview changes;
        /// <summary>
        /// Double-clicking runs the same connect and save as the Connect button.
        /// </summary>
        private void listView1_DoubleClick(object sender, EventArgs e)
        {
            if (listView1.SelectedItems.Count == 1)
            {
                this.button_connect_Click(sender, e);
            }
        }

        #endregion

        #region menu events;

        /// <summary>
        /// After a licence is granted, the browser's nagging form is stopped and hidden, the user
        /// is logged out to the login screen, and the browser is brought forward.
        /// </summary>
        void licenseform_validLicenseEvent(bool granted)
        {
            this.activateLicenseToolStripMenuItem.Text = "License to:" + licenseform.grantedTo();
            form_browser.form4.stopNagging();
            
            form_browser.form4.Visible = false;
            //show login screen;
            form_browser.logOut();
            form_browser.Show();
            form_browser.Activate();

            licenseform.Visible = false;

        }

        /// <summary>
        /// This parameterless overload only hides the licence form, stops its timer and refreshes
        /// the caption. Which overload the constructor's handler binds to follows the delegate's
        /// signature.
        /// </summary>
        void licenseform_validLicenseEvent()
        {
            licenseform.Visible = false;
            licenseform.timer.Enabled = false;
            this.activateLicenseToolStripMenuItem.Text = "License to:" + licenseform.grantedTo();
        }

       

        /// <summary>
        /// The browser is refreshed before it is shown, so it reflects the login that has just
        /// succeeded.
        /// </summary>
        void accountForm_loginOk()
        {
            form_browser.RefreshWeb();

            form_browser.Show();
            form_browser.Activate();
        }

     

        /// <summary>
        /// Double-clicking the tray icon brings up the browser, not the server list. The list is
        /// reached through the "Select a Server" menu item.
        /// </summary>
        private void notifyIcon1_MouseDoubleClick(object sender, System.Windows.Forms.MouseEventArgs e)
        {
            form_browser.Show();
            form_browser.Activate();

        }
        #endregion


        #region menu: RightClick sys tray icon

        /// <summary>
        /// The notebook is looked for first beside this executable, then in the client folder from
        /// the registry. If neither exists, a message is shown.
        /// </summary>
        private void toolStripMenuItem1_notebook_Click(object sender, EventArgs e)
        {
            String strAppStartup = Application.StartupPath + Path.DirectorySeparatorChar;
            String notebookFile = strAppStartup + "belretra.exe";

            if (File.Exists(notebookFile) == true)
            {

                // A new process is started on each click; nothing checks whether BelreTra is
                // already running.
                Process p = new Process();

                p.StartInfo.FileName = notebookFile;

                p.Start();

                return;
            }

            // check from Registry;

            strAppStartup = Ralvavan.Config.Registry2.clientLocation;

            // clientLocation must end with a separator, since "belretra.exe" is appended to it
            // directly.
            notebookFile = strAppStartup + "belretra.exe";

            if (File.Exists(notebookFile) == true)
            {

                Process p = new Process();

                p.StartInfo.FileName = notebookFile;

                p.Start();

                return;
            }

            MessageBox.Show("Cannot find RALVAVAN Notes in current executable folder nor in the client folder as indicated in the registry. Did you install RALVAVAN Notebook?");
        }

        private void fileHistoryAndSynchronizationToolStripMenuItem_Click(object sender, EventArgs e)
        {
            //bring File Sync form to front;
            launchRALVAVANFileSync(true);

        }

        /// <summary>
        /// With show false, File Sync is started with the "noshow" argument. Any start failure is
        /// ignored.
        /// </summary>
        private void launchRALVAVANFileSync(bool show)
        {
            String strAppStartup = Application.StartupPath + @"\";
            string fileSyncLocal = strAppStartup + "Ralvavan File Sync.exe";

            if (show)
            {
                try
                {
                    Process.Start(fileSyncLocal);
                }
                catch
                {
                }
            }
            
            else
            {
                try
                {
                    Process.Start(fileSyncLocal, "noshow");
                }
                catch
                {
                }
            }
            
        }
        private void quitRALVAVANFileSync()
        {

            string myComputerProgram = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);

            string fileSyncLocal = "Ralvavan File Sync.exe";

            try
            {
                // The "quit" argument is passed to the File Sync executable. A start failure, for
                // example when it is not installed, is ignored.
                Process.Start(fileSyncLocal, "quit");
            }
            catch
            {
                // file sync is not installed

            }
            
            
        }
        #endregion

        private void selectServerToolStripMenuItem_Click(object sender, EventArgs e)
        {
        }

        private void contextMenuStrip1_Opening(object sender, CancelEventArgs e)
        {
        }

        private void toolStripMenuItem1_browser_Click(object sender, EventArgs e)
        {
            // The Tag is null until a settings file with a current server has been loaded or a
            // server is connected. In that case the server list is shown instead.
            if (label_currentServer.Tag != null)
            {
                if (servers.ContainsKey(label_currentServer.Tag.ToString().ToLower()))
                {
                    currentServerURL = label_currentServer.Tag.ToString();
                    SetServer( currentServerURL);
                }
                else
                {
                    this.Show();
                    this.Activate();
                }

            }
            else 
            {
                this.Show();
                this.Activate();
            }

            // The browser is refreshed and activated in every case, so when the list is shown as
            // well, the browser ends up in front of it.
            form_browser.Refresh();
            form_browser.Show();
            form_browser.Activate();
        }


        private void quitToolStripMenuItem_Click(object sender, EventArgs e)
        {
            // shut down all
            DialogResult choice = DialogResult.Yes;

            choice = MessageBox.Show("If you exit now, your file history as well as synchronization to Magic Folders will stop and no longer be updated. Do you still want to exit RALVAVAN?", "Exit RALVAVAN",
                MessageBoxButtons.YesNo);

            if (choice == DialogResult.No)
            {
                return;
            }

            
            // The icon is disposed before exiting so it does not linger in the tray after the
            // process ends.
            this.notifyIcon1.Dispose();

            // The processes are killed here, and Application.Exit then raises FormClosing with
            // ApplicationExitCall, whose branch kills them a second time.
            kill_RalvavanProcesses();

            Application.Exit();
        }

        /// <summary>
        /// An invalid licence opens the licence form with its timer running and restored from
        /// minimised. A valid one hides it and refreshes the menu caption.
        /// </summary>
        private void activateLicenseToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (!licenseform.isValidLicense())
            {
                licenseform.Visible = true;
                licenseform.timer.Enabled = true;
                licenseform.Activate();
                licenseform.WindowState = System.Windows.Forms.FormWindowState.Normal;
            }
            else
            {
                // it's a valid license;
                licenseform.Visible = false;
                licenseform.timer.Enabled = false;
                this.activateLicenseToolStripMenuItem.Text = "License to:" + licenseform.grantedTo();
            }
        }

        /// <summary>
        /// The "Select a Server" menu item shows this server list window and brings it forward.
        /// </summary>
        private void loginToolStripMenuItem_Click(object sender, EventArgs e)
        {
            this.Visible = true;

            this.Activate();
        }

        private void manageLocalAccountsToolStripMenuItem_Click(object sender, EventArgs e)
        {
            string myComputerProgram = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);

            string wrkFolder = myComputerProgram + @"\Ralvavan\One Album Server\Tools\Manage Users\";

            wrkFolder = wrkFolder + "PSUmgr.exe";

            if (File.Exists(wrkFolder))
            {
                try{
                    Process.Start(wrkFolder);
                }

                catch{
                
                }
            }
        }

        /// <summary>
        /// Only the browser's toolboxPanel is shown and activated; the browser form itself is not
        /// shown.
        /// </summary>
        private void toolBoxToolStripMenuItem_Click(object sender, EventArgs e)
        {
            form_browser.toolboxPanel.Visible = true;
            form_browser.toolboxPanel.Show();
            form_browser.toolboxPanel.Activate();


        }
    }
}
