/*
 * Prepares a machine for a fresh install. It ends processes whose names are in a fixed list, then
 * offers to delete a leftover application folder under Program Files and its Start Menu folders.
 * Next it searches SQL Server "data" folders for files whose names start with "pcsec" and offers
 * to move any that don't match an account ID into a timestamped subfolder. Finally it opens a web
 * page and creates four folders under My Documents. The static folderList, filled by getFolders,
 * is shared by the delete and rename steps, and each step clears it before use.
 */
using System;
using System.Windows.Forms;
using System.Collections;
using System.IO;
using System.Diagnostics;

using Ralvavan.SQL;

namespace TerminateProcesses
{
    class Program
    {
        /// <summary>
        /// Filled by getFolders and cleared by each caller before a new scan. It holds full folder
        /// paths in the order getFolders visits them.
        /// </summary>
        public static ArrayList folderList = new ArrayList();
      
        [STAThread]
        static void Main()
        {
            Program pro = new Program();
            // Processes are ended first so that files they hold open are released before the
            // delete and rename steps touch them.
            pro.kill_RalvavanProcesses();

            pro.delete_OldRALVAVANFiles();
            pro.rename_AbandonPcsecDatabaseFiles();
            System.Diagnostics.Process.Start("Explorer.exe", "http://www.ralvavan.example/site/follow me.shtml"); 
            // Directory.CreateDirectory also creates missing parents, so the first call below
            // creates this root folder as well.
            string pathName = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\Ralvavan Saved Files";
            
            // A failure on any folder is swallowed, and the folders after it are then not created.
            try
            {
                string folderName= pathName + @"\Personal Settings\";
                if (!Directory.Exists(folderName))
                    Directory.CreateDirectory(folderName);

                folderName = pathName + @"\SQL backup\";
                if (!Directory.Exists(folderName))
                    Directory.CreateDirectory(folderName);

                folderName = pathName + @"\Notes\";
                if (!Directory.Exists(folderName))
                    Directory.CreateDirectory(folderName);

                folderName = pathName + @"\Emails\";
                if (!Directory.Exists(folderName))
                    Directory.CreateDirectory(folderName);
            }
            catch
            { }

        }

        /// <summary>
        /// The match ignores case because both sides are lowercased; for example, "psbackup"
        /// matches "PSBackup".
        /// </summary>
        private bool isRalvavanProcess(string name)
        {
            string[] processes = { "Ralvavan File Sync", "ralvavan_browser2",
            "BelreTra", "thumbnails_spinOff", "PSUmgr", "PSImport", "Ralvavan Folder Scanner_Local", "PSBGui", "PSBackup", "RALVAVAN.FlashMessage", "LocalRalvavanAccounts"};

            foreach (string p in processes)
                if (name.ToLower() == p.ToLower())
                    return true;

            return false;
        }

        static bool stop = false;
        void kill_RalvavanProcesses()
        {
            if (stop)
                return;

            Process[] localByName = Process.GetProcesses();

            // Kill can throw for processes that have already exited or can't be accessed; the
            // empty catch skips those and moves on to the next process.
            foreach (Process p in localByName)
            {
                try
                {
                    if (isRalvavanProcess(p.ProcessName))
                        p.Kill();
                }
                catch
                {
                }
            }
        }

        void delete_OldRALVAVANFiles()
        {
            string oldAppFolder = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\\RALVAVAN";
            if (!Directory.Exists(oldAppFolder))
                return;

            // Clears anything left over from a previous scan before the tree is collected again.
            folderList.RemoveRange(0, folderList.Count);
            // getFolders adds only descendants, so the root is added by hand; after the reverse it
            // is the last folder deleted.
            folderList.Add(oldAppFolder);
            getFolders(oldAppFolder);

            DialogResult d = MessageBox.Show("Found an old RALVAVAN application folder \n(" + oldAppFolder + ")\n that was not cleanup by Windows Installer. Do you want to remove it?",
                "RALVAVAN Installer Preparation", MessageBoxButtons.YesNo);
            // On No, nothing has been deleted yet, and the Start Menu checks below are skipped
            // too.
            if (d == DialogResult.No)
            {
                MessageBox.Show("Warning****\nThe presense of old RALVAVAN application files may result in improper installation!!!");
                return;
            }

            // getFolders adds each parent before its children; reversed, each folder is emptied
            // and deleted after its subfolders.
            folderList.Reverse();
            foreach (string s in folderList)
            {
                if (Directory.Exists(s))
                {
                    // remove files
                    string[] fileArray = Directory.GetFiles(s);
                    foreach (string f in fileArray)
                    {
                        try
                        {
                            File.Delete(f);
                        }
                        catch
                        { }
                    }

                    // delete folder
                    try
                    {
                        // Directory.Delete without recursion throws if the folder still holds a
                        // file that could not be deleted; the parent folders then fail the same
                        // way, and every one of those failures is ignored.
                        Directory.Delete(s);
                    }
                    catch
                    { }
                }

            }

            // Remove start-up folder
            string Start_folder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
            try
            {
                    // all user
                string f1 = Start_folder + "\\Microsoft\\Windows\\Start Menu\\Programs\\RALVAVAN";


                // Only files directly in this folder are removed. If it has subfolders,
                // Directory.Delete throws, the outer catch takes over, and the per-user check
                // below is skipped.
                if (Directory.Exists(f1))
                {
                    d = MessageBox.Show("Found an old RALVAVAN startup folder \n(" + f1 + ")\n that was not cleanup by Windows Installer. Do you want to remove it?",
                        "RALVAVAN Installer Preparation", MessageBoxButtons.YesNo);
                    if (d == DialogResult.Yes)
                    {
                        string[] ff = Directory.GetFiles(f1);
                        foreach (string f in ff)
                            File.Delete(f);
                        Directory.Delete(f1);
                    }
                }

                    // local user
                string f2 = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu) + "\\programs\\RALVAVAN";
                // The per-user Start Menu path from GetFolderPath is checked the same way as the
                // all-users one.
                if (Directory.Exists(f2))
                {
                    d = MessageBox.Show("Found an old RALVAVAN startup folder \n(" + f2 + ")\n that was not cleanup by Windows Installer. Do you want to remove it?",
                        "RALVAVAN Installer Preparation", MessageBoxButtons.YesNo);
                    if (d == DialogResult.Yes)
                    {
                        string[] ff = Directory.GetFiles(f2);
                        foreach (string f in ff)
                            File.Delete(f);
                        Directory.Delete(f2);
                    }
                }

              }
              catch
              { }
            

        }

        void rename_AbandonPcsecDatabaseFiles()
        {
            // Each folder at any depth below this path whose last segment is "data" (in any case)
            // becomes a candidate folder.
            string sqlPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + @"\Microsoft SQL Server";
            // Clears the list left by delete_OldRALVAVANFiles so the data-folder search sees only
            // SQL Server folders.
            folderList.RemoveRange(0, folderList.Count);


            ArrayList dataFolders = new ArrayList();

            if (Directory.Exists(sqlPath))
            {
                getFolders(sqlPath);
                foreach (string s in folderList)
                    if(Path.GetFileName(s).ToLower()=="data")
                        dataFolders.Add(s);
            }

            foreach (string dataFolder in dataFolders)
            {
                if (!Directory.Exists(dataFolder))
                    continue;

                string[] fileArray = Directory.GetFiles(dataFolder);
                ArrayList pcsecFiles = new ArrayList();
                ArrayList validpcsec = new ArrayList();

                if (fileArray != null)
                {
                    bool foundPcsec = false;
                    foreach (string f in fileArray)
                    {
                        if (Path.GetFileName(f).ToLower().StartsWith("pcsec") )
                        {
                            foundPcsec = true;
                            pcsecFiles.Add(f);
                        }
                    }

                    // Account IDs are fetched only for a data folder that actually holds at least
                    // one pcsec file.
                    if (foundPcsec)
                    {
                        ArrayList userIDs = new ArrayList();
                        // A folder path containing "mssql.1" queries accounts with sqlTypes.DB;
                        // any other path uses sqlTypes.Express.
                        if (dataFolder.ToLower().IndexOf(@"mssql.1") < 0)
                        {
                            // accountsIn_RALVAVAN_Database is called twice here, and each call
                            // builds a new Form2.
                            if (accountsIn_RALVAVAN_Database(sqlTypes.Express) != null)
                                foreach (string us in accountsIn_RALVAVAN_Database(sqlTypes.Express))
                                    userIDs.Add(us);
                        }
                        else
                        {
                            if (accountsIn_RALVAVAN_Database(sqlTypes.DB) != null)
                                foreach (string us in accountsIn_RALVAVAN_Database(sqlTypes.DB))
                                    userIDs.Add(us);
                        }

                        foreach (string fname in pcsecFiles)
                        {
                            string fnameOnly = Path.GetFileNameWithoutExtension(fname).ToLower();

                            // A name containing "pcsecretary" counts as registered whenever at
                            // least one account ID was returned, whatever the ID.
                            if (fnameOnly.IndexOf("pcsecretary") > -1)
                            {
                                // generic pcsec file
                                if (userIDs.Count > 0)
                                    validpcsec.Add(fname);
                            }
                            else
                            {
                                foreach (string id in userIDs)
                                {
                                    // Drops the 5-letter "pcsec" prefix. For example,
                                    // "pcsecabc_log" becomes "abc_log", which matches ID "abc"
                                    // through the "_log" branch. A name of five letters or fewer
                                    // gives "", which matches no ID unless the ID is empty.
                                    string actual = fnameOnly.Length > 5 ? fnameOnly.Substring(5) : "";

                                    if (actual == id.ToLower() || actual == id.ToLower() + "_log")
                                        validpcsec.Add(fname);
                                }
                            }
                        }

                        // Computed once per data folder, so all files moved from it share one
                        // subfolder, created only when the first file is moved.
                        string unregdatafolder = dataFolder  + @"\" + GenerateName();

                        foreach (string f in pcsecFiles)
                        {
                            bool registered = false;
                            foreach (string v in validpcsec)
                            {
                                // Compares full paths without regard to case. A file is registered
                                // if it appears in validpcsec, whether it was added once or more
                                // than once.
                                if (f.ToLower() == v.ToLower())
                                {
                                    registered = true;
                                    break;
                                }
                            }

                            if (!registered)
                            {
                                DialogResult d = MessageBox.Show("An old RALVAVAN database \"" + f + "\" is found but it is not registered in the database.\nIt will cause a problem in the future.\nOk to rename it as \"" + Path.GetFileNameWithoutExtension(f) + "_old" + Path.GetExtension(f) + "\"?",
                                    "Unregistered RALVAVAN database file found", MessageBoxButtons.YesNo);
                                // With a YesNo box, any answer other than No moves the file.
                                if (d != DialogResult.No)
                                {
                                    try
                                    {
                                        try
                                        {
                                            if (!Directory.Exists(unregdatafolder))
                                                Directory.CreateDirectory(unregdatafolder);
                                        }
                                        catch
                                        {
                                            // If the subfolder can't be created, the file is
                                            // renamed in place. The variable keeps this fallback
                                            // for later files from the same folder.
                                            unregdatafolder = Path.GetDirectoryName(f);
                                        }

                                        string newName = unregdatafolder + @"\" + Path.GetFileNameWithoutExtension(f) + "_old" + Path.GetExtension(f);

                                        // File.Move throws if the target already exists; the catch
                                        // below then warns and opens the file's folder in
                                        // Explorer.
                                        File.Move(f, newName);
                                    }
                                    catch
                                    {
                                        MessageBox.Show("Warning:\nWe are having an issue dealing with an old RALVAVAN database file\n" + f.ToLower() + ".\nThis could be an issue. Please manually remove it if you can.");
                                        if (Directory.Exists(Path.GetDirectoryName(f)))
                                            System.Diagnostics.Process.Start(@"explorer.exe", Path.GetDirectoryName(f));
                                    }
                                }
                            }
                        }

                        // check if all userIDs has corresponding pcse
                        foreach (string id in userIDs)
                        {
                            // Each ID needs both files among the registered ones. For ID "abc"
                            // these are "pcsecabc.mdf" and "pcsecabc_log.ldf", compared as
                            // lowercase file names.
                            bool hasMdf = false;
                            bool hasLdf = false;

                            foreach (string v in validpcsec)
                            {
                                string vb = Path.GetFileName(v).ToLower();
                                if (("pcsec" + id + ".mdf").ToLower() == vb)
                                    hasMdf = true;
                                else if (("pcsec" + id + "_log.ldf").ToLower() == vb)
                                    hasLdf = true;
                            }

                            // Missing either file only triggers a warning; nothing is changed on
                            // disk.
                            if ( !hasMdf || !hasLdf)
                            {
                                MessageBox.Show("Warning:\nAn old RALVAVAN account ID=" + id + 
                                    " does not have an RALVAVAN database file. This could be an issue for this installation.\n" +
                                    "If you run into an issue, you will need to RE-install again, after you have removed the \"Microsoft SQL Database\"" +
                                    " using the Control Panel's remove applications tool (Add/Remove for XP, Programs/Feature for Vista).");
                            }
                        }
                    }
 



                }
        
            }
        }

        /// <summary>
        /// Walks the tree depth-first and adds each subfolder before its own subfolders, which is
        /// the order the reverse in delete_OldRALVAVANFiles depends on. The starting folder itself
        /// is never added.
        /// </summary>
        void getFolders(string parentFolder)
        {
            if (!Directory.Exists(parentFolder))
                return;

            string[] folderArray = Directory.GetDirectories(parentFolder);
            foreach (string s in folderArray)
            {
                folderList.Add(s);
                getFolders(s);
            }
        }

        /// <summary>
        /// Builds a name from the current local time: four-digit year, then month, day, hour and
        /// minute each padded to two digits, as YYYYMMDD-hhmm. Two calls in the same minute give
        /// the same name.
        /// </summary>
        string GenerateName()
        {
            DateTime dt_now = DateTime.Now;

            string YY;
            string MM;
            string DD;
            string hh;
            string mm;

            YY = dt_now.Year.ToString();
            MM = dt_now.Month.ToString("00");
            DD = dt_now.Day.ToString("00");
            hh = dt_now.Hour.ToString("00");
            mm = dt_now.Minute.ToString("00");

            return "RALVAVAN Saved-" + YY + MM + DD+ "-"+hh+mm;
        }

        /// <summary>
        /// Builds a new Form2 on each call and returns its getUserIDs result as is; callers check
        /// it for null before looping.
        /// </summary>
        ArrayList accountsIn_RALVAVAN_Database(sqlTypes sqltype)
        {
            LocalRalvavanAccounts.Form2 LocalAccounts = new LocalRalvavanAccounts.Form2();

            return LocalAccounts.getUserIDs(sqltype);


        }

    }
}
