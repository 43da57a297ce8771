/*
 * Tests MagicFolderCreator against a SQL Server reached with integrated security. CreateAccount
 * adds a UserTable row and builds its pcsec<UserID> database from the create script inside
 * PSUmgr's FormAdd source; DropAccount removes both. The first test points
 * DBConnection.DatabaseName at that database and takes magic folders through saving, URI storage,
 * searches, renames and wipes. The second test runs UploadToRalvavan.Send on an XML report while
 * listening to its static events and dialogs. Because those handlers and stop events are static,
 * the second test detaches and clears them in finally.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using MagicFolderCreator;
using Xunit;

namespace Ralvavan.Tests
{
    // MagicFolderCreator.dll against the SQL Server stand-in: magic folders with topics,
    // and the importer's upload of a magic-folder report into pcsec<UserID>.
    public class MagicFolderCreatorTests
    {
        /// <summary>
        /// No database is named here; Scalar appends database= when it is given one, after the
        /// trailing semicolon.
        /// </summary>
        const string Server = "Integrated Security=SSPI;server=(local);Connect Timeout=30;";

        static object Scalar(string db, string sql, params object[] args)
        {
            using (var c = new SqlConnection(Server + (db == null ? "" : "database=" + db)))
            {
                c.Open();
                var cmd = new SqlCommand(sql, c);
                // Arguments bind to @p0, @p1 and so on, in order.
                for (int i = 0; i < args.Length; i++) cmd.Parameters.AddWithValue("@p" + i, args[i]);
                // ExecuteScalar returns the first column of the first row, or null when there are
                // no rows.
                return cmd.ExecuteScalar();
            }
        }

        // An account in PCSecretary.UserTable and its database pcsec<UserID>, made by PSUmgr's own
        // FormAdd script (PSUmgr/src/FormAdd.cs, run batch by batch on GO as FormAdd does).
        static long CreateAccount(string email)
        {
            // The email must match a single row for the UserID lookup below; the tests make it
            // unique with a GUID.
            Scalar("PCSecretary", "INSERT INTO UserTable(FirstName, LastName, Email, Password, Status, TOKEN, SecretToken) VALUES('T', 'U', @p0, 'X', 2147483647, 'T', 'S')", email);
            long uid = Convert.ToInt64(Scalar("PCSecretary", "SELECT UserID FROM UserTable WHERE Email=@p0", email));
            // Two folders up from the assembly's folder is taken as the source root that holds
            // PSUmgr.
            string root = Path.GetDirectoryName(Path.GetDirectoryName(new Uri(typeof(MagicFolder).Assembly.CodeBase).LocalPath));
            string src = File.ReadAllText(Path.Combine(root, "PSUmgr/src/FormAdd.cs"));
            // The script is the string-array initializer, from sCreateDatabase = new String[] up
            // to the first }; after it.
            int start = src.IndexOf("sCreateDatabase = new String[]");
            string block = src.Substring(start, src.IndexOf("};", start) - start);
            using (var c = new SqlConnection(Server))
            {
                c.Open();
                // The database name is pcsec plus the numeric id. USE then makes the script's
                // batches on this one connection run inside it.
                new SqlCommand("CREATE DATABASE pcsec" + uid, c).ExecuteNonQuery();
                new SqlCommand("USE pcsec" + uid, c).ExecuteNonQuery();
                string batch = "";
                // Matches each C# string literal, escaped quotes included; the content of each
                // literal is one script line.
                foreach (Match m in Regex.Matches(block, "\"((?:[^\"\\\\]|\\\\.)*)\""))
                {
                    // Only doubled backslashes are unescaped; other escapes such as \" stay as
                    // written.
                    string line = m.Groups[1].Value.Replace("\\\\", "\\");
                    // Lines gather into a batch until a GO line arrives, and a batch runs only
                    // when GO follows it. GO itself is never sent, and %%COMPUTERNAME%% becomes
                    // the machine name.
                    if (line.ToLower().Trim() != "go") { batch += line.Replace("%%COMPUTERNAME%%", Environment.MachineName) + "\n"; continue; }
                    new SqlCommand(batch, c).ExecuteNonQuery();
                    batch = "";
                }
            }
            return uid;
        }

        static void DropAccount(long uid)
        {
            // Pooled connections that still use the database would block DROP DATABASE, so the
            // pools are cleared first.
            SqlConnection.ClearAllPools();
            // Runs with no database chosen, so this connection is not using the database being
            // dropped.
            Scalar(null, "DROP DATABASE pcsec" + uid);
            Scalar("PCSecretary", "DELETE FROM UserTable WHERE UserID=@p0", uid);
        }

        // Runs the call, closing (and recording) the MessageBoxes it shows on this thread.
        static List<string> ClosingDialogs(Action call)
        {
            var shown = new List<string>();
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                // Copied with ToList because Close removes forms during the loop; InvokeRequired
                // skips boxes that belong to other threads.
                foreach (Form f in Application.OpenForms.Cast<Form>().ToList())
                    if (f.GetType().Name == "MessageBoxForm" && !f.InvokeRequired)
                    {
                        // Reads only msgbox_text, so each entry is the message without its
                        // caption.
                        shown.Add((string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f));
                        f.Close();
                    }
            };
            timer.Start();
            // Disposing the timer stops it, even if the call throws.
            try { call(); } finally { timer.Dispose(); }
            return shown;
        }

        static string[] Paths(ArrayList found)
        {
            // Sorted so the assertions do not depend on the order the search returns.
            return found.Cast<MagicFileType>().Select(f => f.Path).OrderBy(p => p).ToArray();
        }

        [Fact]
        public void MagicFolderWithTopicsStoresSearchesRenamesAndWipes()
        {
            long uid = CreateAccount("mf" + Guid.NewGuid().ToString("N") + "@example.org");
            string db = "pcsec" + uid;
            // A static setting, so every MagicFolder after this line works in the new account's
            // database.
            DBConnection.DatabaseName = db;

            var folder = new MagicFolder();
            folder.addTopic("Tax");
            folder.addTopic("Docs");
            folder.addTopic("Tax");
            folder.Save();
            Assert.NotNull(folder.ID);
            var same = new MagicFolder();
            same.addTopic("Docs");
            same.addTopic("Tax");
            same.Save();
            // Docs, Tax gets the same ID as Tax, Docs, Tax: neither duplicate topics nor their
            // order change which folder is found.
            Assert.Equal(folder.ID, same.ID);
            var fewer = new MagicFolder();
            fewer.addTopic("Tax");
            fewer.Save();
            // A smaller topic set is a different folder and gets a new ID.
            Assert.NotEqual(folder.ID, fewer.ID);
            // Only two type 3 rows exist, because folder and same share one.
            Assert.Equal(2, Convert.ToInt32(Scalar(db, "SELECT COUNT(*) FROM GlobalID WHERE Type=3")));

            folder.AddUri(@"C:\Docs\Tax");
            folder.AddUri(@"C:\Docs\Empty");
            // The second argument is a name, and searches match words in it, as office finds the
            // web page below.
            folder.AddUri(@"C:\Docs\Tax\return 2009.pdf", "Return");
            folder.AddUri("http://example.org/tax", "Tax office");
            Assert.True(folder.SaveUriToDatabase());
            // two topics, itself, and the four entries
            Assert.Equal(7, Convert.ToInt32(Scalar(db, "SELECT COUNT(*) FROM Network WHERE FromGlobalID=@p0", Convert.ToInt64(folder.ID))));

            // Both words must match: Tax and 2009 both appear in the file's path, while 2010
            // appears nowhere.
            Assert.Equal(new[] { @"C:\Docs\Tax\return 2009.pdf" }, Paths(folder.SearchFilesInDatabase("tax 2009")));
            Assert.Empty(folder.SearchFilesInDatabase("tax 2010"));
            Assert.Equal(new[] { @"C:\Docs\Empty", @"C:\Docs\Tax" }, Paths(folder.SearchFoldersInDatabase("Docs")));
            Assert.Equal(new[] { "http://example.org/tax" }, Paths(folder.SearchWebInDatabase("office")));
            // A leading space gives null rather than an empty result.
            Assert.Null(folder.SearchFilesInDatabase(" tax"));

            var rename = new MagicFolder();
            // The first argument is the new path and the third is the old one; renaming
            // C:\Docs\Tax to Taxes also moves the file under it.
            rename.AddUri(@"C:\Docs\Taxes", "", @"C:\Docs\Tax");
            rename.AddUri(@"C:\Docs\Old", "", @"C:\Docs\Empty");
            Assert.True(rename.RenameUriToDatabase());
            Assert.Equal(new[] { @"C:\Docs\Old", @"C:\Docs\Taxes" }, Paths(folder.SearchFoldersInDatabase("Docs")));
            Assert.Equal(new[] { @"C:\Docs\Taxes\return 2009.pdf" }, Paths(folder.SearchFilesInDatabase("2009")));
            rename = new MagicFolder();
            rename.AddUri(@"C:\Docs\Taxes\return.pdf", "", @"C:\Docs\Taxes\return 2009.pdf");
            Assert.True(rename.RenameUriToDatabase());
            Assert.Equal(new[] { @"C:\Docs\Taxes\return.pdf" }, Paths(folder.SearchFilesInDatabase("return")));
            // a renamed folder's files keep their subfolders; a sibling folder whose name starts alike keeps its files
            var more = new MagicFolder();
            more.addTopic("Docs");
            more.Save();
            more.AddUri(@"C:\Docs\Taxes\2009\receipt.pdf");
            more.AddUri(@"C:\Docs\Taxes_old\receipt.pdf");
            Assert.True(more.SaveUriToDatabase());
            rename = new MagicFolder();
            // Renaming Taxes back to Tax moves files in subfolders such as 2009\receipt.pdf. It
            // leaves Taxes_old alone, whose path only begins with the same letters.
            rename.AddUri(@"C:\Docs\Tax", "", @"C:\Docs\Taxes");
            Assert.True(rename.RenameUriToDatabase());
            // Exactly one row for each path: the moved files are not duplicated, and the sibling's
            // file stays where it was.
            foreach (string path in new[] { @"C:\Docs\Tax\return.pdf", @"C:\Docs\Tax\2009\receipt.pdf", @"C:\Docs\Taxes_old\receipt.pdf" })
                Assert.Equal(1, Convert.ToInt32(Scalar(db, "SELECT COUNT(*) FROM FileTable WHERE Path=@p0", path)));
            // a web page's rename has no statement of its own, and goes through
            rename = new MagicFolder();
            rename.AddUri("http://example.org/tax2", "", "http://example.org/tax");
            Assert.True(rename.RenameUriToDatabase());

            var wipe = new MagicFolder();
            wipe.AddUri("http://example.org/tax");
            Assert.True(wipe.WipeUriFromDatabase());
            Assert.Empty(folder.SearchWebInDatabase("office"));
            // The seven links from earlier, minus the wiped page, leave six.
            Assert.Equal(6, Convert.ToInt32(Scalar(db, "SELECT COUNT(*) FROM Network WHERE FromGlobalID=@p0", Convert.ToInt64(folder.ID))));
            DropAccount(uid);
        }

        [Fact]
        public void UploadStoresTheReportOrReportsUnknownAccountAndStop()
        {
            string email = "up" + Guid.NewGuid().ToString("N") + "@example.org";
            long uid = CreateAccount(email);
            // Two folders: the first has a folder path, a named web path, two topics and a file;
            // the second has one path and one topic.
            string xml = Path.GetTempFileName();
            File.WriteAllText(xml, "<magicfolders>"
                + @"<folder><path>C:\Docs\Tax</path><path name=""Tax office"">http://example.org/tax</path><topic>Docs</topic><topic>Tax</topic><file>a.txt</file></folder>"
                + @"<folder><path>C:\Music</path><topic>Music</topic></folder>"
                + "</magicfolders>");

            var progress = new List<string>();
            var errors = new List<UploadToRalvavan.ERROR>();
            int completed = 0;
            // Only the folder count and the path are recorded; the files count is ignored.
            UploadToRalvavan.MagicFolderUploadingEventDelegate onProgress = (folders, files, path) => progress.Add(folders + " " + path);
            UploadToRalvavan.MagicFolderUploadingErrorEventDelegate onError = e => errors.Add(e);
            UploadToRalvavan.MagicFolderUploadingCompleteEventDelegate onComplete = () => completed++;
            UploadToRalvavan.magicFolderUploadingEvent += onProgress;
            UploadToRalvavan.magicFolderUploading_ErrorEvent += onError;
            UploadToRalvavan.magicFolderUploadingCompleteEvent += onComplete;
            try
            {
                // Send shows exactly one box, Upload completed, on this thread, and ClosingDialogs
                // closes it.
                Assert.Equal(new[] { "Upload completed" }, ClosingDialogs(() => UploadToRalvavan.Send(xml, email)));
                Assert.Equal(1, completed);
                Assert.Empty(errors);
                // The first folder reports twice and the second once; each report carries a
                // running folder number and a folder path.
                Assert.Equal(new[] { @"1 C:\Docs\Tax", @"1 C:\Docs\Tax", @"2 C:\Music" }, progress);
                // Send sets DBConnection.DatabaseName to the pcsec database of the account found
                // by the email.
                Assert.Equal("pcsec" + uid, DBConnection.DatabaseName);
                var found = new MagicFolder();
                // The colon appears in every C:\ path, so this search lists every stored folder.
                Assert.Equal(new[] { @"C:\Docs\Tax", @"C:\Music" }, Paths(found.SearchFoldersInDatabase(":")));
                Assert.Equal(new[] { "http://example.org/tax" }, Paths(found.SearchWebInDatabase("office")));
                Assert.Equal(3, Convert.ToInt32(Scalar("pcsec" + uid, "SELECT COUNT(*) FROM GlobalID WHERE Type=3")));

                // An unknown email shows the account message and raises Account_NotExist.
                Assert.Equal(new[] { "Account name does not exist in the RALVAVAN database." },
                    ClosingDialogs(() => UploadToRalvavan.Send(xml, "nobody" + email)));
                Assert.Equal(new[] { UploadToRalvavan.ERROR.Account_NotExist }, errors.ToArray());

                errors.Clear();
                var stopped = new ManualResetEvent(false);
                // A stop event that is already set makes the next Send stop with Interrupt_ByUser,
                // show no dialog, and set the second event.
                new UploadToRalvavan(new ManualResetEvent(true), stopped);
                Assert.Empty(ClosingDialogs(() => UploadToRalvavan.Send(xml, email)));
                Assert.Equal(new[] { UploadToRalvavan.ERROR.Interrupt_ByUser }, errors.ToArray());
                Assert.True(stopped.WaitOne(0));
                // Still 1, so neither the unknown account nor the stopped upload raised
                // completion.
                Assert.Equal(1, completed);
            }
            finally
            {
                // Cleared so the already-set stop event does not carry over into other uses of
                // UploadToRalvavan in this process.
                UploadToRalvavan.StopUploading = null;
                UploadToRalvavan.UploadingHasStopped = null;
                UploadToRalvavan.magicFolderUploadingEvent -= onProgress;
                UploadToRalvavan.magicFolderUploading_ErrorEvent -= onError;
                UploadToRalvavan.magicFolderUploadingCompleteEvent -= onComplete;
                File.Delete(xml);
                DropAccount(uid);
            }
        }
    }
}
