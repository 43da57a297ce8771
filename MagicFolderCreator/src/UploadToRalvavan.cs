using System;
using System.Linq;
using System.Data;
using System.Data.SqlClient;
using System.Threading;
using System.Xml;
using System.Runtime.Serialization.Formatters.Binary;
using System.Xml.XPath;
using System.IO;
using System.Windows.Forms;
namespace MagicFolderCreator
{
    public class UploadToRalvavan
    {
        #region Variables
        /// <summary>
        /// Selects which XML children become URIs: true uses every path element with its optional
        /// name attribute, false joins each file element onto the folder path.
        /// </summary>
        static public bool uploadFoldersOnly = true;

        /// <summary>
        /// Occurred when uploading is complete
        /// </summary>
        public delegate void MagicFolderUploadingCompleteEventDelegate();

        /// <summary>
        /// Error occurred, error can be 
        /// ERROR.Account_NotExist
        /// ERROR.Interrupt_ByUser
        /// </summary>
        public delegate void MagicFolderUploadingErrorEventDelegate(ERROR error);

        /// <summary>
        /// Event occurred when uploading is in progress. folderCounts_ is the number of the folder being uploaded,
        /// fileCounts_ the files counted in it so far.
        /// Get called before a folder begin to upload, or after file uploaded.
        /// </summary>
        /// <param name="folderCounts_">folder counts that has being uploaded</param>
        /// <param name="fileCounts_">file counts that has being uploaded</param>
        /// <param name="folderPath">current uploading folder path</param>
        public delegate void MagicFolderUploadingEventDelegate(int folderCounts_, int fileCounts_, String folderPath);

        /// <summary>
        /// Error occurred. Check ERROR class for details.
        /// 1: Account_NotExist
        /// 2: Interrupt_ByUser
        /// </summary>
        public enum ERROR
        {
            /// <summary>
            /// Account name does not exist in the Ralvavan database
            /// </summary>
            Account_NotExist = 1,
            /// <summary>
            /// Uploading has been interrupted by user
            /// </summary>
            Interrupt_ByUser = 2,
            /// <summary>
            /// No account name was given
            /// </summary>
            NO_USER_ID_ENTER = 3,
            /// <summary>
            /// The account name is not a valid one
            /// </summary>
            INVALID_USER_ID = 4,
        }

        public static event MagicFolderUploadingEventDelegate magicFolderUploadingEvent;
        public static event MagicFolderUploadingErrorEventDelegate magicFolderUploading_ErrorEvent;
        public static event MagicFolderUploadingCompleteEventDelegate magicFolderUploadingCompleteEvent;
        static public ManualResetEvent StopUploading = null;
        static public ManualResetEvent UploadingHasStopped = null;
        #endregion
        public UploadToRalvavan()
        {
            magicFolderUploadingEvent += new MagicFolderUploadingEventDelegate(UploadToRalvavan_magicFolderUploadingEvent);
            magicFolderUploading_ErrorEvent += new MagicFolderUploadingErrorEventDelegate(UploadToRalvavan_magicFolderUploading_ErrorEvent);
            magicFolderUploadingCompleteEvent += new MagicFolderUploadingCompleteEventDelegate(UploadToRalvavan_magicFolderUploadingCompleteEvent);
        }
        /// <summary>
        /// Create a folder uploading object
        /// </summary>
        /// <param name="eventStop">ManualResetEvent object, set to a value to interrupt uploading</param>
        /// <param name="eventStopped">Will be set before upload has been interrupted</param>
        public UploadToRalvavan(ManualResetEvent eventStop, ManualResetEvent eventStopped)
        {
            magicFolderUploadingEvent += new MagicFolderUploadingEventDelegate(UploadToRalvavan_magicFolderUploadingEvent);
            magicFolderUploading_ErrorEvent += new MagicFolderUploadingErrorEventDelegate(UploadToRalvavan_magicFolderUploading_ErrorEvent);
            magicFolderUploadingCompleteEvent += new MagicFolderUploadingCompleteEventDelegate(UploadToRalvavan_magicFolderUploadingCompleteEvent);
            // The stop events are static, so the latest constructor call replaces them for every
            // Send call.
            UploadToRalvavan.StopUploading = eventStop;
            UploadToRalvavan.UploadingHasStopped = eventStopped;
        }

        void UploadToRalvavan_magicFolderUploadingCompleteEvent()
        {
        }

        void UploadToRalvavan_magicFolderUploading_ErrorEvent(ERROR error)
        {
        }

        void UploadToRalvavan_magicFolderUploadingEvent(int folderCounts_, int fileCounts_, string folderPath)
        {
        }

        /// <summary>
        /// Upload folders and files to ralvavan
        /// </summary>
        /// <param name="xmlFilePath">Xml file path, which contains folders and files, see MagicFolders.XML</param>
        /// <param name="accountName">Ralvavan account name, refer to the Ralvavan account_id linked to technique account</param>
        static public void Send(String xmlFilePath, String accountName)
        {
            // Only existence is checked; malformed XML still throws from XPathDocument below.
            if (!File.Exists(xmlFilePath))
            {
                System.Windows.Forms.MessageBox.Show("You have specified an invalid file");
                return;
            }

            String connectionStr_ = @"Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=(local);Connect Timeout=30";
            String query = "SELECT UserID FROM UserTable WHERE Email=@pEmail";
            SqlConnection con_ = new SqlConnection(connectionStr_);
            object userId = null;
            try
            {
                con_.Open();
                SqlCommand cmd = new SqlCommand(query, con_);
                SqlParameter param = cmd.Parameters.Add("@pEmail", SqlDbType.NVarChar, 255);
                param.Direction = ParameterDirection.Input;
                param.Value = accountName;
                userId = cmd.ExecuteScalar();
            }
            catch (Exception ex)
            {
                System.Windows.Forms.MessageBox.Show(ex.Message);
            }
            finally
            {
                if (con_ != null && con_.State != ConnectionState.Closed)
                {
                    con_.Close();
                }
            }

            // ExecuteScalar returns null both when no row matches and when the query threw, so a
            // connection failure shows its message and is then also reported as Account_NotExist.
            if (userId == null)
            {
                System.Windows.Forms.MessageBox.Show("Account name does not exist in the RALVAVAN database.");
                // The static events only have subscribers once some instance has been constructed;
                // each constructor adds an empty handler, so invoking them here without a null
                // check relies on at least one UploadToRalvavan having been created first.
                magicFolderUploading_ErrorEvent(ERROR.Account_NotExist);
                return;
            }

            // Each account has its own database named "pcsec" plus its UserID, e.g. UserID 42
            // selects "pcsec42"; this must be set before any MagicFolder is saved.
            DBConnection.DatabaseName = "pcsec" + userId.ToString();

            XPathDocument xpathDoc = new XPathDocument(xmlFilePath);
            XPathNavigator xpathNavigator = xpathDoc.CreateNavigator();

            XPathExpression expr = xpathNavigator.Compile("/magicfolders/folder");
            XPathNodeIterator iter = xpathNavigator.Select(expr);
            XmlDocument doc = new XmlDocument();
            int folderCounts = 0;
            while (iter.MoveNext())
            {
                // Counted before the element and topic checks, so folders that are skipped still
                // advance the folder number passed to progress handlers.
                folderCounts++;
                if (iter.Current.NodeType == XPathNodeType.Element)
                {
                    XmlNode node = doc.CreateElement("folder");
                    // Copying the inner XML into a fresh element lets GetElementsByTagName search
                    // only this folder's children.
                    node.InnerXml = iter.Current.InnerXml;
                    XmlElement folder = (XmlElement)node;
                    // for folder path
                    string path = folder.GetElementsByTagName("path")[0].InnerText;
                    XmlNodeList topics = folder.GetElementsByTagName("topic");
                    int fileCounts = 0;
                    // A folder with no topic elements is skipped entirely, including its paths and
                    // files.
                    if (topics != null && topics.Count > 0)
                    {
                        MagicFolder magic = new MagicFolder();
                        foreach (XmlNode topic in topics)
                        {
                            magic.addTopic(topic.InnerText);
                        }
                        magic.Save();

                        if (uploadFoldersOnly == true)
                        {
                            // In this mode every path element becomes a URI, including the first
                            // one that also serves as the folder path.
                            XmlNodeList paths = folder.GetElementsByTagName("path");
                            foreach (XmlElement _element in paths)
                            {
                                string filePath = _element.InnerText;

                                // An empty or missing name attribute falls back to the path text
                                // as the display name.
                                string name_ = string.IsNullOrEmpty(_element.GetAttribute("name")) ? filePath : _element.GetAttribute("name");

                                magic.AddUri(filePath, name_);
                                if (filePath != null)
                                {
                                    // A rooted path counts as a file only when it has an
                                    // extension, so rooted entries like C:\Docs count as folders;
                                    // any relative path is always counted as a file.
                                    if (Path.IsPathRooted(filePath))
                                    {
                                        if (Path.GetExtension(filePath) != "")
                                        {
                                            fileCounts++;
                                        }
                                    }
                                    else
                                    {
                                        fileCounts++;
                                    }
                                }

                                // Progress is raised once per path, passing the running folder
                                // number and this folder's file count; fileCounts restarts at zero
                                // for each folder.
                                magicFolderUploadingEvent(folderCounts, fileCounts, path);
                            }

                            // Cancellation is checked only once per folder, after all its paths
                            // are queued and progress is reported, but before SaveUriToDatabase; a
                            // stopped folder's URIs are therefore never written, while its topics
                            // were already saved by magic.Save().
                            if (UploadToRalvavan.StopUploading != null)
                            {
                                // Zero timeout polls the event without blocking; the loop
                                // continues unless the caller has set StopUploading.
                                if (UploadToRalvavan.StopUploading.WaitOne(0, true))
                                {
                                    if (UploadToRalvavan.UploadingHasStopped != null)
                                    {
                                        // UploadingHasStopped is set before the error event is
                                        // raised, so a waiter on it may resume before
                                        // Interrupt_ByUser handlers have run.
                                        UploadToRalvavan.UploadingHasStopped.Set();
                                    }
                                    magicFolderUploading_ErrorEvent(ERROR.Interrupt_ByUser);
                                    return;
                                }
                            }

                            magic.SaveUriToDatabase();
                        }
                        else
                        {
                            XmlNodeList files = folder.GetElementsByTagName("file");
                            foreach (XmlNode file in files)
                            {
                                // File elements hold names relative to the folder path, e.g. path
                                // C:\Docs and file a.txt give C:\Docs\a.txt.
                                string fullPath = path + @"\" + file.InnerText;
                                magic.AddUri(fullPath);
                                fileCounts++;
                                magicFolderUploadingEvent(folderCounts, fileCounts, path);
                            }

                            if (UploadToRalvavan.StopUploading != null)
                            {
                                if (UploadToRalvavan.StopUploading.WaitOne(0, true))
                                {
                                    if (UploadToRalvavan.UploadingHasStopped != null)
                                    {
                                        UploadToRalvavan.UploadingHasStopped.Set();
                                    }
                                    magicFolderUploading_ErrorEvent(ERROR.Interrupt_ByUser);
                                    return;
                                }
                            }


                            magic.SaveUriToDatabase();
                        }

                    }
                }
            }

            System.Windows.Forms.MessageBox.Show("Upload completed");
            magicFolderUploadingCompleteEvent();
        }
    }
}
