using System;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Diagnostics;
using System.ComponentModel;

using Microsoft.Win32;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels.Ipc;
using System.Runtime.Remoting.Channels.Tcp;
using System.Text.RegularExpressions;
using Ralvavan.Config;
using Ralvavan.Security.Client;
using CassiniConfiguration;
using System.Runtime.InteropServices;
using System.Security.Permissions;

namespace BelreTra
{
    /// <summary>
    /// The main UI form for Note Display Window
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    [PermissionSetAttribute(SecurityAction.Demand, Name = "FullTrust")]
    public class Form1 : System.Windows.Forms.Form
    {
        [DllImport("user32.dll", EntryPoint = "SetForegroundWindow")]
        public static extern bool SetForegroundWindow(IntPtr hWnd);
        // serverLocation_ tells the application where to find the note server to connect
        private string serverLocation_;
        public static int pageLoadTries = 0;
        public static string DotNET_Version = "2.0";

        public TcpChannel chan;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.WebBrowser webBrowser1;
        private System.Windows.Forms.TextBox textBox1;
        private System.Windows.Forms.ProgressBar progressBar1;
        private System.Windows.Forms.Panel panel_browserStatus_Indicator;
        private System.Windows.Forms.Button button1;

        private RalvavanRemoteInterface.NoteRemotable noteRemotable = new RalvavanRemoteInterface.NoteRemotable();
        // registry key and value names holding the application settings
        private string regKey_ = @"Software\Ralvavan\PCSecretary";
        private string regServerLocation_ = @"ServerLocation";
        private string regClientLocation_ = @"ClientLocation";
        // myURL_ keeps track of the navigation URL for comparison purpose in some functions
        private string myUrl_ = "";
        // noteid_ holds the ID number for the note to be displayed on the form
        private string noteid_ = "";
        // noteLocation_ tells where notes are saved if the user wants to store note locally
        private string noteLocation_ = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal);



        /// <summary>
        /// constructor of the form. Sets the default note location when none is saved, the browser events and the remoting services.
        /// </summary> 
        [PermissionSetAttribute(SecurityAction.Demand, Name = "FullTrust")]
        public Form1()
        {
            // Don't forget this!
            InitializeComponent();
            if (string.IsNullOrEmpty(readNoteLocation())) setNoteLocation();
            webBrowser1.ObjectForScripting = this;
            webBrowser1.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(webBrowser1_DocumentCompleted);
            textBox1.TextChanged += new EventHandler(textBox1_TextChanged);
            RalvavanRemoteInterface.NoteRemotable.loadNote += new RalvavanRemoteInterface.NoteRemotable.LoadNoteDelegate(noteRemotable_loadNote);
            RalvavanRemoteInterface.NoteRemotable.killNote += new RalvavanRemoteInterface.NoteRemotable.NoteExitDelegate(NoteRemotable_killNote);
            try
            {
                chan = new TcpChannel(RalvavanRemoteInterface.RemotingClass.NoteRemotingPort);
                ChannelServices.RegisterChannel(chan, false);
            }
            catch
            {
            }
            LoadNoteRemotingInit();
            NoteExitRemotingInit();
            webBrowser1.ProgressChanged += new WebBrowserProgressChangedEventHandler(webBrowser1_ProgressChanged);
        }

        private delegate void SafeCallBack2();

        /// <summary>
        /// Remote Calling function: exit the note application in a thread-safe manner.
        /// </summary> 
        private void NoteRemotable_killNote()
        {
            // InvokeRequired required compares the thread ID of the
            // calling thread to the thread ID of the creating thread.
            // If these threads are different, it returns true.
            if (this.InvokeRequired)
            {
                SafeCallBack2 d = new SafeCallBack2(NoteRemotable_killNote);
                this.Invoke(d);
            }
            else
            {
                System.Threading.Thread.Sleep(500);
                System.Windows.Forms.Application.Exit();
            }
        }



        /// <summary>
        /// launch the remote service for loading note
        /// </summary> 
        private void LoadNoteRemotingInit()
        {
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(RalvavanRemoteInterface.NoteRemotable),
                                                                   "loadNote",
                                                                   WellKnownObjectMode.SingleCall);
        }

        /// <summary>
        /// launch the remote service for exiting the note application
        /// </summary> 
        private void NoteExitRemotingInit()
        {
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(RalvavanRemoteInterface.NoteRemotable),
                                                                   "killNote",
                                                                   WellKnownObjectMode.SingleCall);
        }

        /// <summary>
        /// Event handler: progress change event responder
        /// </summary> 
        /// 
        ///<remarks>
        /// This method will be called each time the progress of the document download is detected
        ///</remarks>
        private void webBrowser1_ProgressChanged(object sender, WebBrowserProgressChangedEventArgs e)
        {
            progressBar1.Value = e.MaximumProgress > 0 ? (int)Math.Min(100, Math.Max(0, e.CurrentProgress * 100 / e.MaximumProgress)) : 0;
            if (progressBar1.Value > 5 && progressBar1.Value < 90)
            {
                panel_browserStatus_Indicator.BackColor = System.Drawing.Color.Red;
                button1.BackColor = System.Drawing.Color.Yellow;
            }
            else
                if (progressBar1.Value >= 90 && progressBar1.Value < 100)
                {
                    panel_browserStatus_Indicator.BackColor = System.Drawing.Color.Yellow;
                    button1.BackColor = System.Drawing.Color.Yellow;
                }
                else
                    if (progressBar1.Value == 100)
                    {
                        panel_browserStatus_Indicator.BackColor = System.Drawing.Color.LightGreen;
                        button1.BackColor = System.Drawing.Color.LightGreen;
                    }
        }


        /// <summary>
        /// Send a remote calling back to ralvavan browser to popup the window.
        /// </summary>
        public void popupObroNix()
        {
            try
            {
                // create remote call to update ralvavan browser gui
                RalvavanRemoteInterface.ObroNixInterface obroNixRemote =
                                                (RalvavanRemoteInterface.ObroNixInterface)Activator.GetObject(
                                                        typeof(RalvavanRemoteInterface.ObroNixInterface),
                                                        "tcp://localhost:" + RalvavanRemoteInterface.RemotingClass.BrowserRemotingPort + "/popUp");
                if (obroNixRemote == null)
                {
                    MessageBox.Show("Failed to send note to Ralvavan Notebook Application. Error#:BelreTra 0801231213");
                }
                else
                {
                    obroNixRemote.popUp(false);
                }
            }
            catch
            {
            }

        }
        /// <summary>
        /// delegate that implements invoke the noteRemotable method in a thread-safe manner.
        /// </summary> 
        private delegate void SafeCallBack(string s);

        /// <summary>
        /// Remote Calling function: Create a remotable event responder for loading notes
        /// </summary> 
        /// 
        ///<remarks>
        /// This method allows remote call to load new page to the note browser
        ///</remarks> 
        private void noteRemotable_loadNote(string url)
        {
            // InvokeRequired required compares the thread ID of the
            // calling thread to the thread ID of the creating thread.
            // If these threads are different, it returns true.
            if (this.InvokeRequired)
            {
                SafeCallBack d = new SafeCallBack(noteRemotable_loadNote);
                this.Invoke(d, new object[] { url });
            }
            else
            {
                // only new note page should use this function
                if (url.ToLower().IndexOf("noteid=") > -1)
                {
                    loadPage(url);
                }
                else
                {
                    if (webBrowser1.Document != null)
                    {
                        webBrowser1.Navigate(webBrowser1.Document.Url);
                    }
                    else
                        webBrowser1.Refresh();
                }
                // bring the focus to the top of the form
                Process[] processes = Process.GetProcessesByName("BelreTra");
                for (int i = 0; i < processes.Length; i++)
                {
                    try
                    {
                        IntPtr windowHandle = processes[i].MainWindowHandle;
                        SetForegroundWindow(windowHandle);
                    }
                    catch
                    {
                        continue;
                    }
                    break;
                }
            }
        }
     
        /// <summary>
        /// Save the note location in the registry
        /// </summary> 
        /// 
        /// <remarks>
        /// save the given local path as note location; empty values and http addresses are rejected
        /// </remarks>
        public bool setNoteLocation(string location)
        {
            try
            {
                if (location == null || location == "" || location.ToLower().StartsWith("http://"))
                {
                    return false;
                }
                else
                {
                    noteLocation_ = location;
                    Registry2.SetValue(regKey_, "NoteLocation", noteLocation_);
                }
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Set the note directory. 
        /// </summary> 
        public bool setNoteLocation()
        {
            try
            {
                string notePath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\Ralvavan Saved Files\\Notes\\";
                Registry2.SetValue(regKey_, "NoteLocation", notePath);
            }
            catch
            {
                return false;
            }
            return true;
        }

        public string readNoteLocation()
        {
            
            return Ralvavan.Config.Registry2.GetValue(regKey_, "NoteLocation");
        } 

        /// <summary>
        /// release current login token in remote DB so that the account can be recycled 
        /// </summary>
        /// 
        ///<remarks>
        /// The logout path is server_URL/logout.aspx
        ///</remarks> 
        private void SignOut()
        {
            // serverLocation_ holds the URL for accessing the note server
            string jsCmds = "var tempIFrame=document.createElement('iframe');"
                                + "tempIFrame.setAttribute('name','logoutFrame');"
                                + "tempIFrame.setAttribute('id','logoutFrame');"
                                + "tempIFrame.setAttribute('src','" + serverLocation_ + "logout.aspx');" +
                                "tempIFrame.style.display='none';IFrameObj = document.body.appendChild(tempIFrame);";

            if (webBrowser1.Document != null) webBrowser1.Document.InvokeScript("eval", new object[] { jsCmds });
        }
        /// <summary>
        /// Invoke Javascript code to promt the user to save note
        /// </summary>
        /// 
        /// <remarks>
        /// this function might cause excpection if note ID and URL does not match, try...catch is there to warp over. 
        /// </remarks>
        void textBox1_TextChanged(object sender, EventArgs e)
        {
            try
            {
                HtmlWindowCollection frames = webBrowser1.Document.Window.Frames;
                HtmlWindow noteListFrame = null;
                if (frames != null)
                {
                    noteListFrame = frames["NoteListFrame"];
                }
                // call the javascript function in notelist.aspx
                noteListFrame.Document.InvokeScript("promptSave", new object[] { myUrl_ });

            }
            catch
            {

            }
        }

        /// <summary>
        /// retry loading the page when the note list reports an error
        /// </summary>
        /// 
        /// <remarks>
        /// this function is a event handler 
        /// </remarks>
        private void webBrowser1_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            string titleStr;
            try
            {
                HtmlWindowCollection frames = webBrowser1.Document.Window.Frames;
                HtmlWindow NoteListFrame = frames["NoteListFrame"];
                HtmlElement head = NoteListFrame.Document.GetElementsByTagName("head")[0];
                HtmlElement title = head.GetElementsByTagName("title")[0];
                titleStr = title.InnerText;
            }
            catch
            {
                // a page or frame without the note list (e.g. a network error page)
                return;
            }
            // in case of an error page, refresh it and count how many times we have refreshed the page
            if (titleStr.ToLower().IndexOf("error") > -1 && pageLoadTries < 3)
            {
                panel_browserStatus_Indicator.BackColor = System.Drawing.Color.Red;
                button1.BackColor = System.Drawing.Color.Red;
                System.Threading.Thread.Sleep(500);
                webBrowser1.Refresh();
                pageLoadTries++;

            }
            else
            {
                pageLoadTries = 0;
                panel_browserStatus_Indicator.BackColor = System.Drawing.Color.LightGreen;
                button1.BackColor = System.Drawing.Color.LightGreen;
            }
        }


        /// <summary>
        /// Load webpage using URI schema
        /// </summary>
        /// 
        /// <remarks>
        /// this function loads certain web pages and do nothing if the given parameter is empty
        /// </remarks>
        public void loadPage(string site)
        {
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor;
            textBox1.Text = myUrl_ = site;

            try
            {

                if (site != "" && site != null)
                {
                    webBrowser1.Navigate(new Uri(site));
                }
            }
            catch (System.Exception e)
            {
                System.Windows.Forms.MessageBox.Show(e.Message);
            }
            finally
            {
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default;
            }

        }

        /// <summary>
        /// Convert URL string into local WebServer address
        /// </summary>
        /// 
        /// <remarks>
        /// for a server hosted on the Cassini Web Server the local server path is returned, other URLs are returned as they are.
        /// null is returned if the Cassini server cannot be used.
        /// </remarks>
        private string checkServerURL(string url)
        {
            string sLocation = null;
            if (url != "" && url != null)
            {
                if (!url.ToLower().StartsWith("http"))
                {
                    MessageBox.Show("The URL for the server you just clicked is missing. Please make sure the address is properly entered.");
                }
                try
                {
                    if (url.ToLower().IndexOf(":7756/") > -1)
                    {
                        try
                        {
                            if (CassiniRegister.Cassini_exist())
                            {
                                if (CassiniRegister.findApplication() != null)
                                {
                                    sLocation = CassiniRegister.ralvavanServerPath();
                                }
                                else if (CassiniRegister.register() == null)
                                {
                                    sLocation = "";
                                }
                                else
                                {
                                    sLocation = CassiniRegister.ralvavanServerPath();
                                }

                                if (CassiniRegister.App_isRunning() && sLocation != "")
                                {
                                    if (CassiniConfiguration.CassiniRegister.DotNet_Framework_version != DotNET_Version &
                                        CassiniConfiguration.CassiniRegister.DotNet_Framework_version != "" &
                                        CassiniConfiguration.CassiniRegister.DotNet_Framework_version != null)
                                    {
                                        MessageBox.Show(CassiniConfiguration.CassiniRegister.wrongDotNetVersion);
                                        return null;
                                    }
                                }
                                else if (!CassiniRegister.App_isRunning() && CassiniRegister.findApplication() != null)
                                {
                                    if (CassiniRegister.register() == null)
                                    {
                                        sLocation = "";
                                    }
                                    else
                                    {
                                        sLocation = CassiniRegister.ralvavanServerPath();
                                    }

                                    // cassini server has to exist because it is in the register otherwise cassini server is not 
                                    // available or didn't stard up correctly yet
                                    if (CassiniRegister.App_isRunning() && sLocation != "")
                                    {
                                        if (CassiniConfiguration.CassiniRegister.DotNet_Framework_version != DotNET_Version &
                                            CassiniConfiguration.CassiniRegister.DotNet_Framework_version != "" &
                                            CassiniConfiguration.CassiniRegister.DotNet_Framework_version != null)
                                        {
                                            MessageBox.Show(CassiniConfiguration.CassiniRegister.wrongDotNetVersion);
                                            return null;
                                        }
                                    }
                                    else
                                    {
                                        MessageBox.Show(CassiniConfiguration.CassiniRegister.serverFailedToRegister);
                                        return null;
                                    }
                                }
                                else
                                {
                                    MessageBox.Show(CassiniConfiguration.CassiniRegister.serverFailedToRegister);
                                    return null;
                                }
                            }
                            else
                            {
                                MessageBox.Show("The Cassini Web Server is missing on this machine. RALVAVAN Server is not hosted on Cassini Web Server.");
                                return null;
                            }
                        }
                        catch (System.Exception e)
                        {
                            MessageBox.Show("Unable to connect to RALVAVAN server hosted on Cassini Web Server. Error RALVAVAN Switch #07061205B: " + e.Message);
                            return null;
                        }
                    }
                    else
                    {
                        return url;
                    }

                }
                catch (System.Exception e)
                {
                    MessageBox.Show("Unable to connect to RALVAVAN server hosted on Cassini Web Server. Error RALVAVAN Switch #07061207: " + e.Message);
                    return null;
                }
                return sLocation;

            }
            else
                return url;

        }

        /// <summary>
        /// Set ID value on the Form
        /// </summary>
        public void setNoteID(string noteID)
        {
            noteid_ = noteID;
        }

        /// <summary>
        /// Show a dialog box for the given note ID
        /// </summary>
        /// <remarks>
        /// this method builds an XML message for the note and passes it to the dialog box
        /// </remarks>
        private void showDialog(string noteID)
        {
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            // load the root tags
            doc.LoadXml("<RalvavanMessage></RalvavanMessage>");
            // get the reference of the root document
            System.Xml.XmlNode root = doc.DocumentElement;
            // load the root's child tag
            System.Xml.XmlElement item = doc.CreateElement("Item");
            root.AppendChild(item);
            // add the item name and value
            System.Xml.XmlElement field = doc.CreateElement("Type");
            field.InnerText = "254";
            item.AppendChild(field);
            // add the item name and value
            field = doc.CreateElement("LocalID");
            field.InnerText = noteID;
            item.AppendChild(field);
            // add the item name and value
            field = doc.CreateElement("Description");
            field.InnerText = "";
            item.AppendChild(field);


            // load the XML string to the dialog box for inquiry    
            DialogBox box = new DialogBox(doc.OuterXml);
            box.ShowDialog();
        }

        /// <summary>
        /// launch remote call to throw noteID to ralvavan browser and perform contents inquiry.
        /// </summary>
        /// 
        /// <remarks>
        /// this method pass the given note parameter to the Ralvavan Browser for inquiry
        /// </remarks>
        public void BelreTra(string noteID, string globalID)
        {

            if (noteID != null & noteID != "" & globalID != null & globalID != "")
            {
                string belreTra = "type=254,localid=" + noteID + ",globalid=" + globalID;
                // calling remote function to tell ralvavan how to add this note into the database
                RalvavanRemoteInterface.ObroNixInterface obroNixRemote =
                        (RalvavanRemoteInterface.ObroNixInterface)Activator.GetObject(
                                typeof(RalvavanRemoteInterface.ObroNixInterface),
                                "tcp://localhost:" + RalvavanRemoteInterface.RemotingClass.BrowserRemotingPort + "/inquiry");
                if (obroNixRemote == null)
                {
                    MessageBox.Show("Failed to send remote message to Ralvavan Browser Application. Error#:BelreTra 08004171648");
                }
                else
                {
                    obroNixRemote.inquiry(belreTra);
                }
            }
            else
            {
                MessageBox.Show("This note has not yet been saved in any Magic Folders.");
            }

        }

        /// <summary>
        /// refresh note list on current url
        /// </summary>
        /// 
        /// <remarks>
        /// this function reloads the note list frame of the current page
        /// </remarks>
        private void RefreshNoteList()
        {
            HtmlWindowCollection frames = webBrowser1.Document.Window.Frames;
            HtmlWindow noteListFrame = null;
            if (frames != null)
            {
                noteListFrame = frames["NoteListFrame"];
            }

            noteListFrame.Navigate(noteListFrame.Url.ToString());
        }

        /// <summary>
        /// Open object for others 
        /// </summary>
        /// 
        /// <remarks>
        /// this method decrypts the given message and launches another program based on it. 
        /// </remarks>
        /// <param name="encryptedPath">Base64 encoded encrypted string</param>
        /// <param name="extID">ID that has to match the one in the decrypted string</param>
        /// <remarks>
        /// '|' is used to separate the items in the decrypted string. the first item is the application path, the
        /// second item is the argument with which the program launches, the third is the ID
        /// </remarks> 
        public void OpenObject(string encryptedPath, UInt64 extID)
        {
            byte[] encryptedStrB = Convert.FromBase64String(encryptedPath);

            string decryptedStr = Ralvavan.Security.Client.Encryption.Decrypt(encryptedStrB);

            // replace the environmental variable with real path
            decryptedStr = decryptedStr.Replace("%ProgramFiles%", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles));
            decryptedStr = decryptedStr.Replace("%ClientLocation%", Ralvavan.Config.Registry2.GetValue(regKey_, regClientLocation_));
            decryptedStr = decryptedStr.Replace("%ServerLocation%", Ralvavan.Config.Registry2.GetValue(regKey_, regServerLocation_));

            string[] pathsNargs = decryptedStr.Split('|');

            string path = pathsNargs[0];
            string argument = pathsNargs[1];

            UInt64 myID = Convert.ToUInt64(pathsNargs[2]); // use in time stamping check 

            if (extID == myID)
            {
                Process p = new Process();

                string newPath = path.Replace("%ProgramFiles%", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles));
                p.StartInfo.FileName = newPath;
                p.StartInfo.Arguments = argument;
                p.Start();

            }

        }

   
        /// <summary>
        /// Screen capture this Note area so that user can save it in other locations
        /// </summary>
        /// 
        /// <remarks>
        /// this method captures a screenshot of the form and saves it automatically
        /// </remarks>
        public void ScreenCapture()
        {
            ScreenCap.Capture cap = new ScreenCap.Capture();
            cap.AppForm = this;
            cap.DoCapture();
            if (cap.CapImage != null)
            {
                cap.AutoSave();
            }
        }   
        /// <summary>
        /// Save current Note as a file in the given location
        /// Overwrite current note file
        /// </summary>
        /// 
        /// <remarks>
        /// Save the html string requested from the client and save it in the note location under the         
        /// given file name where the note server will load it. 
        /// </remarks>
        public void SaveNote(string fileName, string html)
        {
            string savedLocation = readNoteLocation(); 
            
            try
            {
                if (!System.IO.Path.IsPathRooted(savedLocation))
                {
                    MessageBox.Show("Error: Failed to save this note because the note location at " + savedLocation + " is not a valid folder.");
                    return;
                }
                string notePath = resolveNotePath(savedLocation, fileName);
                if (notePath == null)
                {
                    MessageBox.Show("Error: Failed to save this note because the file name \"" + fileName + "\" is not inside the note location at " + savedLocation + ".");
                    return;
                }
                if (!System.IO.Directory.Exists(savedLocation))
                { // try to auto create folder
                    System.IO.Directory.CreateDirectory(savedLocation);
                }
                using (StreamWriter Writer = new StreamWriter(notePath, false, Encoding.UTF8))
                {
                    Writer.Write(html);
                    Writer.Close();
                }
            }
            catch
            {
                if (!System.IO.Directory.Exists(savedLocation))
                {
                    //create folder failure
                    MessageBox.Show("Error: Do not have the permission to create note storage at location at \"" + savedLocation + "\". Please manually create this folder and try again.");
                }
                else {
                    MessageBox.Show("Error: Do not have the permission to save note in the folder \"" + savedLocation + "\". Please grant permission for RALVAVAN Notebook to access this folder.");
                }
            }

        }

        /// <summary>
        /// Read a saved Note file from the note location
        /// </summary>
        /// 
        /// <returns>
        /// the content of the note, or an empty string if the file is not found
        /// </returns>  
        public string ReadNote(string fileName)
        {
            string myNote = "";
            string savedLocation = readNoteLocation();
            string notePath = resolveNotePath(savedLocation, fileName);
            if (notePath == null)
            {
                return myNote;
            }
            FileInfo aNote = new FileInfo(notePath);
            if (aNote.Exists)
            {
                //note is found, read its content
                StreamReader Reader = new StreamReader(aNote.FullName, Encoding.UTF8);
                myNote = Reader.ReadToEnd();
                Reader.Close();
            }
            return myNote;
        }

        /// <summary>
        /// Build the full path of a note file and make sure it stays inside the note location
        /// </summary>
        /// <returns>the full path, or null if the file name leads outside the note location</returns>
        private static string resolveNotePath(string folder, string fileName)
        {
            string basePath = (string.IsNullOrEmpty(folder) ? Directory.GetCurrentDirectory() : Path.GetFullPath(folder))
                .TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(Path.Combine(basePath, fileName ?? ""));
            if (!fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) || fullPath.Length <= basePath.Length)
            {
                return null;
            }
            return fullPath;
        }
        /// <summary>
        /// force the browser to refresh the page
        /// </summary>
        /// 
        /// <remarks>
        /// this function refresh the WEB browser control in the Form 
        /// </remarks>
        private void button1_Click(object sender, EventArgs e)
        {
            webBrowser1.Refresh();
        }



        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                chan.StopListening(null);
                components.Dispose();


            }
            base.Dispose(disposing);

        }

        ///
        /// Required design method.
       
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.webBrowser1 = new System.Windows.Forms.WebBrowser();
            this.textBox1 = new System.Windows.Forms.TextBox();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.panel_browserStatus_Indicator = new System.Windows.Forms.Panel();
            this.button1 = new System.Windows.Forms.Button();
            this.SuspendLayout();
            //
            // webBrowser1
            //
            this.webBrowser1.AllowWebBrowserDrop = false;
            this.webBrowser1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.webBrowser1.Location = new System.Drawing.Point(0, 0);
            this.webBrowser1.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser1.Name = "webBrowser1";
            this.webBrowser1.Size = new System.Drawing.Size(960, 580);
            this.webBrowser1.TabIndex = 0;
            //
            // textBox1
            // 
            this.textBox1.Location = new System.Drawing.Point(12, 26);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new System.Drawing.Size(100, 20);
            this.textBox1.TabIndex = 1;
            this.textBox1.Visible = false;
            // 
            // progressBar1
            // 
            this.progressBar1.ForeColor = System.Drawing.Color.LightGreen;
            this.progressBar1.Location = new System.Drawing.Point(69, 6);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(100, 5);
            this.progressBar1.TabIndex = 2;
            // 
            // panel_browserStatus_Indicator
            // 
            this.panel_browserStatus_Indicator.BackColor = System.Drawing.Color.LightGreen;
            this.panel_browserStatus_Indicator.Location = new System.Drawing.Point(175, 6);
            this.panel_browserStatus_Indicator.Name = "panel_browserStatus_Indicator";
            this.panel_browserStatus_Indicator.Size = new System.Drawing.Size(10, 5);
            this.panel_browserStatus_Indicator.TabIndex = 3;
            // 
            // button1
            // 
            this.button1.BackColor = System.Drawing.Color.LightGreen;
            this.button1.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(192, 192, 255);
            this.button1.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(192, 255, 192);
            this.button1.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.button1.ForeColor = System.Drawing.Color.DarkOliveGreen;
            this.button1.Location = new System.Drawing.Point(7, 2);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(56, 20);
            this.button1.TabIndex = 4;
            this.button1.Text = "Refresh";
            this.button1.UseVisualStyleBackColor = false;
            this.button1.Click += new System.EventHandler(this.button1_Click);
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(960, 580);
            this.Controls.Add(this.button1);
            this.Controls.Add(this.panel_browserStatus_Indicator);
            this.Controls.Add(this.progressBar1);
            this.Controls.Add(this.textBox1);
            this.Controls.Add(this.webBrowser1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "Form1";
            this.Text = "Ralvavan Notebook";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form1_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();
        }


        //-----------------------Event Handling---------------------------//
        /// <summary>
        /// Event handler on form 1's exit
        /// </summary>
        ///
        /// <remarks>
        /// Sign out from the note server
        /// </remarks>
        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            SignOut();
        }



        /// <summary>
        /// form load: resolve the server location and load the note page
        /// </summary>
        private void Form1_Load(object sender, EventArgs e)
        {
       
            serverLocation_ = Registry2.GetValue(regKey_, regServerLocation_);
            string sLocation = checkServerURL(serverLocation_);
            if (sLocation != null && sLocation != "")
            {
                myUrl_ = sLocation + "notes.aspx?" + noteid_;
            }
            else
            {
                myUrl_ = serverLocation_ + "notes.aspx?" + noteid_;
            }
            loadPage(myUrl_);


        }
    }
}
