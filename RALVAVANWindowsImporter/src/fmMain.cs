/*
 * Runs a single-instance Windows Forms window that scans a chosen folder, or the user's Favorites
 * folder, into an XML report on a background thread, then uploads that report on a second
 * background thread. Scanning goes through FileExtractor, and uploading goes through Upload into
 * UploadToRalvavan. Both read the same pair of ManualResetEvents: one asks the worker to stop and
 * the other is signalled once it has stopped, and both are reset before each thread starts. Worker
 * callbacks come back through Invoke, so the worker waits until the UI has updated. When a scan
 * completes, the user confirms the upload and supplies an account if none is known, and the upload
 * thread then replaces the scan thread as the one tracked worker.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Threading;


using System.Windows.Forms;

using System.IO;
using Microsoft.Win32;
using System.Diagnostics;

namespace RALVAVAN.WindowsImporter
{
	public partial class fmMain : Form
	{
		/// <summary>
		/// Account used for uploads, filled from a "login=" command-line argument or from the
		/// AccountName dialog; an empty value means it is not yet known.
		/// </summary>
		public static string RALVAVAN_Account = "";
		/// <summary>
		/// Path of the last XML report returned by the scan; the report link and the reuse checks
		/// treat an empty value as no report.
		/// </summary>
		public string xmlFilename = "";
		/// <summary>
		/// Folder last scanned; a rooted, existing first argument presets it, and the folder dialog
		/// opens there.
		/// </summary>
		public static string userSelectedFolder = "";

		#region Private Members

		private System.ComponentModel.Container components = null;

		private Button button_IE;

		/// <summary>
		/// Output directory for reports, LocalApplicationData\RALVAVAN, set just before each scan.
		/// </summary>
		public static string pathToXML;

		/// <summary>
		/// Set by stopWorkerThread to ask the running scan or upload to stop.
		/// </summary>
		private ManualResetEvent m_EventStopThread;
		/// <summary>
		/// Signalled by the worker once it has stopped; stopWorkerThread waits on it.
		/// </summary>
		private ManualResetEvent m_EventThreadStopped;
		/// <summary>
		/// Folder count from the last completed scan, shown as the total in upload progress.
		/// </summary>
		private uint TotalFolders;
		private uint TotalFiles;
		/// <summary>
		/// The single tracked background thread, either scan or upload, replaced each time a new
		/// one starts.
		/// </summary>
		private Thread m_WorkerThread;

		/// <summary>
		/// Set when the user stops the worker so the completion prompt says the scan was not
		/// complete; cleared at the start of each scan.
		/// </summary>
		bool isInterrupted;

		#endregion Private Members

		#region CTOR and Main

		public fmMain()
		{
			InitializeComponent();

			// Upload handlers attach to static events once, when the form is built.
			MagicFolderCreator.UploadToRalvavan.magicFolderUploadingEvent += new MagicFolderCreator.UploadToRalvavan.MagicFolderUploadingEventDelegate(UploadToRalvavan_magicFolderUploadingEvent);
			MagicFolderCreator.UploadToRalvavan.magicFolderUploading_ErrorEvent += new MagicFolderCreator.UploadToRalvavan.MagicFolderUploadingErrorEventDelegate(UploadToRalvavan_magicFolderUploading_ErrorEvent);
			MagicFolderCreator.UploadToRalvavan.magicFolderUploadingCompleteEvent += new global::MagicFolderCreator.UploadToRalvavan.MagicFolderUploadingCompleteEventDelegate(UploadToRalvavan_magicFolderUploadingCompleteEvent);

			FormClosing += new FormClosingEventHandler(fmMain_FormClosing);

			m_EventStopThread = new ManualResetEvent(false);
			m_EventThreadStopped = new ManualResetEvent(false);
			// The same event objects go to FileExtractor, so one stop request reaches a scan as
			// well as an upload.
			FileExtractor.FileExtractor.StopUploading = m_EventStopThread;
			FileExtractor.FileExtractor.UploadingHasStopped = m_EventThreadStopped;
			checkBox1.CheckedChanged  += new EventHandler(checkBox1_CheckedChanged);
		}
		/// <summary>
		/// Only warns: the check box is read when the next scan starts (WorkerThreadFunction) or
		/// the next upload starts (UploadThreadStart passes it to FolderOnly).
		/// </summary>
		void checkBox1_CheckedChanged(object sender, EventArgs e)
		{
			if (m_WorkerThread != null)
			{
				if (m_WorkerThread.IsAlive == true)
				{
					MessageBox.Show("A previous request is in progress. The changes will not be effective until it has finished..");
				}
			}
		}

		void UploadToRalvavan_magicFolderUploadingCompleteEvent()
		{
		}
		/// <summary>
		/// Stop the worker thread...
		/// this function sends information that will stop the receiving function...
		/// </summary>
		private void stopWorkerThread()
		{
			// Polls the stopped event every 100 ms and calls Application.DoEvents between polls,
			// because the worker reports through Invoke and would otherwise wait forever on this
			// UI thread; the loop also ends if the thread exits without signalling.
			if (m_WorkerThread != null)
			{
				if (m_WorkerThread.IsAlive == true)
				{
					this.isInterrupted = true;
					MessageBox.Show("Termination for the background process has been sent. Please wait for the process to stop...");
					m_EventStopThread.Set();
					while (m_WorkerThread.IsAlive == true)
					{
						ManualResetEvent[] events = new ManualResetEvent[] { m_EventThreadStopped };
						if (WaitHandle.WaitAll(events, 100, true) == true)
						{
							break;
						}
						Application.DoEvents();
					}
				}
			}
		}

		/// <summary>
		/// Closing while a worker runs asks first: No cancels the close, and Yes stops the worker
		/// before the form closes.
		/// </summary>
		void fmMain_FormClosing(object sender, FormClosingEventArgs e)
		{
			if (this.m_WorkerThread != null)
			{
				if (this.m_WorkerThread.IsAlive == true)
				{
					DialogResult res = MessageBox.Show("A background process is in progress. Ok to terminate the process?", "Terminating RALVAVAN Window Import", MessageBoxButtons.YesNo);
					if (res == DialogResult.Yes)
					{
						this.stopWorkerThread();
					}
					else
					{
						e.Cancel = true;
					}
				}
			}
		}

		/// <summary>
		/// From a worker thread this re-enters itself through Invoke with the same arguments.
		/// Example: (3, 12, path) with TotalFolders 10 shows "Folders: 3 of 10" and "Files in the
		/// last folder: 12".
		/// </summary>
		void UploadToRalvavan_magicFolderUploadingEvent(int folderCounts_, int fileCounts_, string folderPath)
		{
			if (this.InvokeRequired == true)
			{
				UISafeCallback3 d = new UISafeCallback3(this.UploadToRalvavan_magicFolderUploadingEvent);
				this.Invoke(d, new object[] { folderCounts_, fileCounts_, folderPath }); // USE INVOKE AND NOT BEGIN INVOKE
				return;
			}
			this.lblProcessedInformation.Text = "Uploading the folder:\n" + folderPath + "\n\n   Folders: " + folderCounts_ + " of " + this.TotalFolders + "\n   Files in the last folder: " + fileCounts_;
			this.Refresh();
		}

		/// <summary>
		/// NO_USER_ID_ENTER asks for an account and starts the upload again with the stored report,
		/// and INVALID_USER_ID is ignored. Any other error clears xmlFilename, so the report link
		/// says none exists and, because File.Exists("") is false, the buttons rescan instead of
		/// offering reuse.
		/// </summary>
		void UploadToRalvavan_magicFolderUploading_ErrorEvent(MagicFolderCreator.UploadToRalvavan.ERROR error)
		{
			if (this.InvokeRequired == true)
			{
				this.Invoke(new MagicFolderCreator.UploadToRalvavan.MagicFolderUploadingErrorEventDelegate(this.UploadToRalvavan_magicFolderUploading_ErrorEvent), new object[] { error });
				return;
			}
			if (error == MagicFolderCreator.UploadToRalvavan.ERROR.NO_USER_ID_ENTER)
			{
				RALVAVAN_Account = "";
				AccountName acctName = new AccountName();
				acctName.ShowDialog(this);
				if (acctName.cancel == false)
				{
					RALVAVAN_Account = acctName.UserEnter;
					acctName.Close();

					this.UploadThreadStart(this.xmlFilename, RALVAVAN_Account);
				}
			}
			else if (error == MagicFolderCreator.UploadToRalvavan.ERROR.INVALID_USER_ID)
			{
				// we don't need to notify user that the invalid use_id.... the user name box will appear when this happened.... 
			}
			else
			{
				this.xmlFilename = "";
				MessageBox.Show("An error has occurred during uploading to RALVAVAN database. Error: " + error);
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private System.Windows.Forms.FolderBrowserDialog folderBrowserDlg;
		private System.Windows.Forms.Button btnChooseFolder;
		private System.Windows.Forms.TextBox txtXml;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label lblXmlFilename;
		private System.Windows.Forms.Button btnClose;
		private System.Windows.Forms.Label lblProcessedInformation;
		private CheckBox checkBox1;

		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(fmMain));
			this.folderBrowserDlg = new System.Windows.Forms.FolderBrowserDialog();
			this.btnChooseFolder = new System.Windows.Forms.Button();
			this.txtXml = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.lblXmlFilename = new System.Windows.Forms.Label();
			this.btnClose = new System.Windows.Forms.Button();
			this.lblProcessedInformation = new System.Windows.Forms.Label();
			this.button_IE = new System.Windows.Forms.Button();
			this.checkBox1 = new System.Windows.Forms.CheckBox();
			this.SuspendLayout();
			// 
			// folderBrowserDlg
			// 
			this.folderBrowserDlg.Description = "Select a Windows folder to be imported to RALVAVAN database:";
			// 
			// btnChooseFolder
			// 
			this.btnChooseFolder.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
			this.btnChooseFolder.BackColor = System.Drawing.Color.Gold;
			this.btnChooseFolder.Location = new System.Drawing.Point(326, 9);
			this.btnChooseFolder.Name = "btnChooseFolder";
			this.btnChooseFolder.Size = new System.Drawing.Size(104, 23);
			this.btnChooseFolder.TabIndex = 0;
			this.btnChooseFolder.Text = "Browse Folder";
			this.btnChooseFolder.UseVisualStyleBackColor = false;
			this.btnChooseFolder.Click += new System.EventHandler(this.btnChooseFolder_Click);
			// 
			// txtXml
			// 
			this.txtXml.Anchor = AnchorStyles.None;
			this.txtXml.CausesValidation = false;
			this.txtXml.Location = new System.Drawing.Point(359, 118);
			this.txtXml.Multiline = true;
			this.txtXml.Name = "txtXml";
			this.txtXml.ReadOnly = true;
			this.txtXml.ScrollBars = System.Windows.Forms.ScrollBars.Both;
			this.txtXml.Size = new System.Drawing.Size(55, 38);
			this.txtXml.TabIndex = 1;
			this.txtXml.Visible = false;
			this.txtXml.WordWrap = false;
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(12, 14);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(222, 23);
			this.label1.TabIndex = 2;
			this.label1.Text = "Choolse a Windows Folder to be imported: ";
			// 
			// lblXmlFilename
			// 
			this.lblXmlFilename.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
						| AnchorStyles.Right)));
			this.lblXmlFilename.BackColor = System.Drawing.Color.Transparent;
			this.lblXmlFilename.Cursor = System.Windows.Forms.Cursors.Hand;
			this.lblXmlFilename.ForeColor = System.Drawing.SystemColors.HotTrack;
			this.lblXmlFilename.Location = new System.Drawing.Point(1, 176);
			this.lblXmlFilename.Name = "lblXmlFilename";
			this.lblXmlFilename.Size = new System.Drawing.Size(137, 15);
			this.lblXmlFilename.TabIndex = 3;
			this.lblXmlFilename.Text = "View XML Report";
			this.lblXmlFilename.Click += new System.EventHandler(this.lblXmlFilename_Click);
			// 
			// btnClose
			// 
			this.btnClose.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
			this.btnClose.BackColor = System.Drawing.Color.Gold;
			this.btnClose.Location = new System.Drawing.Point(326, 162);
			this.btnClose.Name = "btnClose";
			this.btnClose.Size = new System.Drawing.Size(104, 23);
			this.btnClose.TabIndex = 4;
			this.btnClose.Text = "Close";
			this.btnClose.UseVisualStyleBackColor = false;
			this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
			// 
			// lblProcessedInformation
			// 
			this.lblProcessedInformation.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Left)
						| AnchorStyles.Right)));
			this.lblProcessedInformation.BackColor = System.Drawing.Color.PaleGoldenrod;
			this.lblProcessedInformation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.lblProcessedInformation.Location = new System.Drawing.Point(15, 70);
			this.lblProcessedInformation.Name = "lblProcessedInformation";
			this.lblProcessedInformation.Size = new System.Drawing.Size(415, 86);
			this.lblProcessedInformation.TabIndex = 5;
			// 
			// button_IE
			// 
			this.button_IE.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
			this.button_IE.BackColor = System.Drawing.Color.Gold;
			this.button_IE.Location = new System.Drawing.Point(326, 38);
			this.button_IE.Name = "button_IE";
			this.button_IE.Size = new System.Drawing.Size(104, 23);
			this.button_IE.TabIndex = 6;
			this.button_IE.Text = "IE Favorites";
			this.button_IE.UseVisualStyleBackColor = false;
			this.button_IE.Click += new System.EventHandler(this.button_IE_Click);
			// 
			// checkBox1
			// 
			this.checkBox1.AutoSize = true;
			this.checkBox1.Checked = true;
			this.checkBox1.CheckState = System.Windows.Forms.CheckState.Checked;
			this.checkBox1.Location = new System.Drawing.Point(15, 38);
			this.checkBox1.Name = "checkBox1";
			this.checkBox1.Size = new System.Drawing.Size(203, 17);
			this.checkBox1.TabIndex = 7;
			this.checkBox1.Text = "Import Windows Folders only, not files";
			this.checkBox1.UseVisualStyleBackColor = true;
			// 
			// fmMain
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.BackColor = System.Drawing.Color.Khaki;
			this.ClientSize = new System.Drawing.Size(452, 191);
			this.Controls.Add(this.checkBox1);
			this.Controls.Add(this.button_IE);
			this.Controls.Add(this.lblProcessedInformation);
			this.Controls.Add(this.btnClose);
			this.Controls.Add(this.lblXmlFilename);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.txtXml);
			this.Controls.Add(this.btnChooseFolder);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
			this.Name = "fmMain";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "RALVAVAN Windows Import tool";
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		[STAThread]
		private static void Main(string[] args)
		{
			// The form is built before the arguments are read; the handlers read the static fields
			// set below only later.
			fmMain f1 = new fmMain();

			// we need account name to uploading foldr scan data to ralvaVan
			// hence preset here
			bool createdNew;

			// Only the first argument is read, and it serves as both account source and folder.
			// Example: "login=abc" sets the account to "abc" and, not being a rooted path, leaves
			// the folder unset. An existing rooted directory sets the folder and, lacking
			// "login=", clears the account.
			if (args.Length > 0)
			{
				// see if the login= is there...
				int nPos = args[0].ToLower().IndexOf("login=");
				if (nPos > -1)
				{
					if (nPos < args[0].Length)
					{
						// Takes everything after the six characters of "login=", which is matched
						// case-insensitively while the original casing is kept: "x LOGIN=Abc"
						// gives "Abc".
						RALVAVAN_Account = args[0].Substring(nPos + 6);
					}
					else
					{
						RALVAVAN_Account = "";
					}
				}
				else
				{
					RALVAVAN_Account = "";
				}

				// Any exception from checking the argument as a path is ignored, leaving the
				// folder unset.
				try
				{
					if (Path.IsPathRooted(args[0]) == true)
					{
						if (Directory.Exists(args[0]) == true)
						{
							userSelectedFolder = args[0];
						}
					}
				}
				catch
				{
				}
			}

			// The named mutex keeps one instance running: the first process creates and owns it. A
			// later process opens the same mutex, its one-second WaitOne times out while the first
			// still holds it, and it shows the already-running message instead of the window.
			string mutexUID = @"4B7B6363-0E57-4d5d-9B84-1328D74A7AB6";
			Mutex m_Mutex = new Mutex(true, mutexUID, out createdNew);
			try
			{
				if (m_Mutex.WaitOne(1000, false) == true)
				{
					Application.Run(f1);
				}
				else
				{
					MessageBox.Show(Path.GetFileName(Application.ExecutablePath) + " (Windows files import) is already running." + "\nEnd this processes in \"Windows Task Manager\" if you do not find the application icon in the Windows task bar.");
				}
			}
			catch
			{
			}
		}
		#endregion CTOR and Main

		#region Event Handlers

		/// <summary>
		/// While a worker is alive, the click only offers to stop it and then returns, so a second
		/// click is needed to start.
		/// </summary>
		private void btnChooseFolder_Click(object sender, System.EventArgs e)
		{
			//// if the worker thread has been initialized already, then check if the worker thread is still running
			if (m_WorkerThread != null)
			{
				if (m_WorkerThread.IsAlive == true)
				{
					DialogResult res = MessageBox.Show("Need to wait for the previous request to complete. Do you want to stop processing the previous request now?", "New Request?", MessageBoxButtons.YesNo);
					if (res == DialogResult.Yes)
					{
						this.stopWorkerThread();
					}
					return;
				}
			}

			// wait...
			// if previous folder scan file exists... we can skip the scanning...
			if (File.Exists(xmlFilename) == true)
			{
				if (userSelectedFolder != "")
				{
					DialogResult res = MessageBox.Show("Do you want to reuse your last scan data for folder \"" + userSelectedFolder + "\".", "Rescan or not", MessageBoxButtons.YesNo);
					if (res == DialogResult.Yes)
					{
						if (RALVAVAN_Account == null || RALVAVAN_Account == "")
						{
							// user id is not obtained for whatever reason... let user enter it... 
							AccountName acctName = new AccountName();
							acctName.ShowDialog(this);
							if (acctName.cancel == false)
							{
								RALVAVAN_Account = acctName.UserEnter;
								acctName.Close();

								this.UploadThreadStart(this.xmlFilename, RALVAVAN_Account);
							}
						}
						else
						{
							this.UploadThreadStart(this.xmlFilename, RALVAVAN_Account);
						}
						return;
					}
				}
			}

			if (userSelectedFolder != null)
			{
				if (userSelectedFolder != "")
				{
					folderBrowserDlg.SelectedPath = userSelectedFolder;
				}
			}
			if (folderBrowserDlg.ShowDialog() == DialogResult.OK)
			{
				this.lblProcessedInformation.Text = "";
				this.txtXml.Clear();
				userSelectedFolder = folderBrowserDlg.SelectedPath;

				// Reports are written under LocalApplicationData\RALVAVAN.
				pathToXML = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RALVAVAN");

				// Counts are cleared so progress totals come only from this scan's completion
				// event.
				TotalFolders = 0;
				TotalFiles = 0;

				// Both events are reset before the thread starts, so a stop request or stopped
				// signal left from the previous worker is not seen by the new one.
				this.m_EventStopThread.Reset();
				this.m_EventThreadStopped.Reset();

				this.m_WorkerThread = new Thread(new ThreadStart(WorkerThreadFunction));
				this.m_WorkerThread.Name = "Window Folder Scan";

				this.m_WorkerThread.Start();
			}
		}

		private void btnClose_Click(object sender, System.EventArgs e)
		{
			System.Windows.Forms.Application.Exit();
		}

		/// <summary>
		/// Opens the report in Notepad under %SystemRoot%\system32; if starting it throws, the file
		/// is handed to explorer.exe instead.
		/// </summary>
		private void lblXmlFilename_Click(object sender, System.EventArgs e)
		{
			if (xmlFilename == "")
			{
				MessageBox.Show("No Report is available at this point.");
				return;
			}

			// load up the xml file in notepad
			try
			{
				string notepadPath = "";
				string path = System.Environment.GetEnvironmentVariable("SystemRoot");
				notepadPath = path + @"\system32\notepad.exe";

				System.Diagnostics.Process.Start(notepadPath, xmlFilename);
			}
			catch
			{
				System.Diagnostics.Process.Start("explorer.exe", xmlFilename);
			}
		}
		#endregion Event Handlers

		#region Support code for thread execution

		/// <summary>
		/// start uploading the folder scan data on a worker thread
		/// </summary>
		private void UploadThreadStart(string xmlfile, string account)
		{
			// A still-empty account prompts the user, and the upload starts with whatever account
			// results. Any exception during setup is swallowed, and then no thread starts.
			try
			{
				if (account == "" || account == null)
				{
					// user id is not obtained for whatever reason... let user enter it... 
					AccountName acctName = new AccountName();
					acctName.ShowDialog(this);
					if (acctName.cancel == false)
					{
						account = acctName.UserEnter;
						acctName.Close();
					}
				}

				// Building Upload installs the shared events into UploadToRalvavan before they are
				// reset below; the folders-only flag comes from the check box at this moment.
				Upload toRALVAVAN = new Upload(xmlfile, account, this.m_EventStopThread, this.m_EventThreadStopped);
				toRALVAVAN.FolderOnly(this.checkBox1.Checked);
				this.m_EventStopThread.Reset();
				this.m_EventThreadStopped.Reset();
				// This replaces m_WorkerThread. When called from the completion handler, the scan
				// thread is still waiting in Invoke until that handler returns.
				this.m_WorkerThread = new Thread(new ThreadStart(toRALVAVAN.Run));
				this.m_WorkerThread.Name = "Uploading RALVAVAN Database";
				this.m_WorkerThread.Start();
			}
			catch
			{
			}
		}

		/// <summary>
		/// worker function to scan folder
		/// </summary>
		private void WorkerThreadFunction()
		{
			// Runs on the worker thread; xmlFilename gets Extract's return value, and an exception
			// leaves it unchanged.
			this.isInterrupted = false;

			try
			{
				FileExtractor.FileExtractor fileExt = new FileExtractor.FileExtractor();
				FileExtractor.FileExtractor.ExtractFoldersOnly = this.checkBox1.Checked;
				fileExt.ExtractCompleted += new FileExtractor.FileExtractor.ExtractCompletedEventHandler(extractor2_ExtractCompleted);
				fileExt.Extracting += new FileExtractor.FileExtractor.ExtractProcessingEventHandler(extractor2_Extracting);
				xmlFilename = fileExt.Extract(userSelectedFolder, pathToXML);
			}
			catch (System.Exception)
			{
			}
		}

		/// <summary>
		/// Example: 40 files and 5 folders under C:\Docs shows "40 files and 5 folders are found in
		/// the folder: C:\Docs".
		/// </summary>
		void extractor2_Extracting(object sender, FileExtractor.FileExtractorProcessingEventArgs args)
		{
			if (this.InvokeRequired)
			{
				UISafeCallback2 d = new UISafeCallback2(this.extractor2_Extracting);
				this.Invoke(d, new object[] { this, args });// USE INVOKE AND NOT BEGIN INVOKE
			}
			else
			{
				this.lblProcessedInformation.Text = String.Format("{0} files and {1} folders are found in the \"folder:\n\n  \"{2}\".", args.FilesProcessed, args.FoldersProcessed, userSelectedFolder);
				this.Refresh();
			}
		}

		/// <summary>
		/// Records the totals used by upload progress and prefixes the prompt with "Complete" or
		/// "Interrupted!!! Not complete". Example: account "abc" gives "…Continue to upload to
		/// RALVAVAN database, account: abc?". Yes uploads a non-empty args.XMLFilename, asking for
		/// an account first when it is empty; cancelling that dialog skips the upload.
		/// </summary>
		void extractor2_ExtractCompleted(object sender, FileExtractor.FileExtractorEventArgs args)
		{
			if (this.InvokeRequired)
			{
				UISafeCallback2c d = new UISafeCallback2c(this.extractor2_ExtractCompleted);
				this.Invoke(d, new object[] { sender, args });// USE INVOKE AND NOT BEGIN INVOKE
			}
			else
			{
				this.TotalFolders = (uint)args.FoldersProcessed;
				this.TotalFiles = (uint)args.FilesProcessed;

				string account = "";
				if (RALVAVAN_Account != null)
				{
					account = RALVAVAN_Account;
				}

				string message = "the folders scan inside \"" + userSelectedFolder + "\". Continue to upload to RALVAVAN database" + (account != "" ? ", account: " + account : "") + "?";
				if (isInterrupted == true)
				{
					message = "Interrupted!!! Not complete " + message;
				}
				else
				{
					message = "Complete " + message;
				}
				DialogResult res = MessageBox.Show(message, "Upload RALVAVAN Database", MessageBoxButtons.YesNo);
				if (res == DialogResult.Yes)
				{
					if (args.XMLFilename != null)
					{
						if (args.XMLFilename != "")
						{
							if (RALVAVAN_Account == "")
							{
								AccountName acctName = new AccountName();
								acctName.ShowDialog(this);
								if (acctName.cancel == false)
								{
									RALVAVAN_Account = acctName.UserEnter;
								}
								else
								{
									return;
								}
							}

							this.UploadThreadStart(args.XMLFilename, RALVAVAN_Account);
						}
					}
				}
			}
		}
		#endregion Support code for thread execution




		/// <summary>
		/// Signatures match the handlers so each can re-enter itself through Invoke on the UI
		/// thread.
		/// </summary>
		private delegate void UISafeCallback2(object sender, FileExtractor.FileExtractorProcessingEventArgs args);
		private delegate void UISafeCallback2b(object sender, EventArgs e);
		private delegate void UISafeCallback2c(object sender, FileExtractor.FileExtractorEventArgs args);
		//
		private delegate void UISafeCallback3(int foldercounts, int filecoutns, string folderPath);

		/// <summary>
		/// Works like Browse Folder but scans the Favorites folder with files included.
		/// </summary>
		private void button_IE_Click(object sender, EventArgs e)
		{
			//// if the worker thread has been initialized already, then check if the worker thread is still running
			if (m_WorkerThread != null)
			{
				if (m_WorkerThread.IsAlive == true)
				{
					DialogResult res = MessageBox.Show("Need to wait for the previous request to complete. Do you want to stop processing the previous request now?", "New Request?", MessageBoxButtons.YesNo);
					if (res == DialogResult.Yes)
					{
						this.stopWorkerThread();
					}
					return;
				}
			}

			// wait...
			// if previous folder scan file exists... we can skip the scanning...
			this.checkBox1.Checked = false;

			if (File.Exists(xmlFilename) == true)
			{
				if (userSelectedFolder != "")
				{
					// Reuse is offered only when the last folder's path contains "favorites", in
					// any letter case.
					if (userSelectedFolder.ToLower().IndexOf("favorites") > -1)
					{
						DialogResult res = MessageBox.Show("Do you want to reuse your last scan data for folder \"" + userSelectedFolder + "\".", "Rescan or not", MessageBoxButtons.YesNo);
						if (res == DialogResult.Yes)
						{
							if (RALVAVAN_Account == null || RALVAVAN_Account == "")
							{
								// user id is not obtained for whatever reason... let user enter it... 
								AccountName acctName = new AccountName();
								acctName.ShowDialog(this);
								if (acctName.cancel == false)
								{
									RALVAVAN_Account = acctName.UserEnter;
									acctName.Close();

									this.UploadThreadStart(this.xmlFilename, RALVAVAN_Account);
								}
							}
							else
							{
								this.UploadThreadStart(this.xmlFilename, RALVAVAN_Account);
							}
							return;
						}
					}
				}
			}

			string path = Environment.GetFolderPath(Environment.SpecialFolder.Favorites);
			// An empty or missing Favorites path stops here with a message.
			if (Directory.Exists(path) == false)
			{
				MessageBox.Show("Unable to access your favorite folder at \"" + path + "\".");
				return;
			}

			lblProcessedInformation.Text = "";
			txtXml.Clear();
			userSelectedFolder = path;

			pathToXML = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "RALVAVAN");

			// Reset for the same reason as in btnChooseFolder_Click, so stale signals don't reach
			// the new scan.
			this.m_EventStopThread.Reset();
			this.m_EventThreadStopped.Reset();

			this.m_WorkerThread = new Thread(new ThreadStart(WorkerThreadFunction));
			this.m_WorkerThread.Name = "Window Folder Scan";
			this.m_WorkerThread.Start();
		}
	}
}
