/*
 * Tests for the importer's folder scanner and main form. They build a throwaway folder tree in the
 * temp directory and run the scanner or the form on it, reaching private fields and handlers
 * through reflection. A WinForms timer answers each dialog the form opens. Results are then
 * checked in the message texts, the XML report and the account's SQL Server database. The statics
 * the form changes are cleared after each test so the next one starts fresh.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using MagicFolderCreator;
using RALVAVAN.WindowsImporter;
using Xunit;

namespace Ralvavan.Tests
{
    // RALVAVANWindowsImporter: the folder scan report (FileExtractor), and fmMain's scan, account and
    // upload jobs against the SQL Server stand-in. Shares UploadToRalvavan's static events with
    // MagicFolderCreatorTests, so it runs apart from the other tests.
    [CollectionDefinition("UploadToRalvavan", DisableParallelization = true)]
    public class UploadToRalvavanCollection { }

    [Collection("UploadToRalvavan")]
    public class WindowsImporterTests
    {
        /// <summary>
        /// Takes in public, non-public, instance and static members, so Get and Call reach private
        /// fields and handlers, and static helpers on MagicFolderCreatorTests can be found.
        /// </summary>
        const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

        /// <summary>
        /// Looks the field up on the runtime type; a wrong name gives a null FieldInfo and so a
        /// NullReferenceException.
        /// </summary>
        static object Get(object o, string name) { return o.GetType().GetField(name, Any).GetValue(o); }
        /// <summary>
        /// Exceptions thrown inside the invoked method arrive wrapped in TargetInvocationException.
        /// </summary>
        static object Call(object o, string name, params object[] args) { return o.GetType().GetMethod(name, Any).Invoke(o, args); }

        static string Tree(params string[] files)
        {
            // The random "imp" folder keeps runs apart; the returned path is its "Docs" child, so
            // callers delete the parent to clean up.
            string root = Path.Combine(Path.GetTempPath(), "imp" + Guid.NewGuid().ToString("N"), "Docs");
            foreach (string f in files)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(root, f)));
                // Each .url file gets an InternetShortcut body with a URL line; every other file
                // holds "x". For example, Tree("fav.url", "Tax/a.txt") gives Docs/fav.url and
                // Docs/Tax/a.txt.
                File.WriteAllText(Path.Combine(root, f), f.EndsWith(".url") ? "[InternetShortcut]\r\nURL=http://example.org/tax\r\n" : "x");
            }
            return root;
        }

        static string Topics(string path)
        {
            // Splits on '/' only and drops empty pieces, so "/tmp/imp1/Docs" becomes three topic
            // elements: tmp, imp1 and Docs.
            return string.Concat(path.Split('/').Where(s => s != "").Select(s => "<topic>" + s + "</topic>"));
        }

        static object Scalar(string db, string sql)
        {
            // Windows authentication against the local server, with the database chosen by name.
            using (var c = new SqlConnection("Integrated Security=SSPI;server=(local);Connect Timeout=30;database=" + db))
            {
                c.Open();
                // Returns the first column of the first row; the connection is closed when the
                // using block ends.
                return new SqlCommand(sql, c).ExecuteScalar();
            }
        }

        // Creates fmMain shown, runs start on this thread, answers each dialog that appears (on any thread)
        // until done: MessageBoxes by answer(text) ("Yes", "No" or "OK"), the folder browser with OK, the
        // account dialog with the next of accounts. Returns what was shown: message texts, and
        // "account?" (plus " off-UI" when the dialog was not on the form's thread).
        static List<string> Drive(fmMain f, Action start, Func<string, string> answer, Func<bool> done, params string[] accounts)
        {
            // answered stops a dialog being clicked again on later ticks while it is still closing
            // and listed in OpenForms.
            var shown = new List<string>();
            var answered = new HashSet<Form>();
            // Account answers are used in order; one more account dialog than answers makes
            // Dequeue throw.
            var queue = new Queue<string>(accounts);
            // A WinForms timer ticks on this thread, and only while messages are pumped: by the
            // DoEvents loop below or by a modal dialog's own loop.
            var timer = new System.Windows.Forms.Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                // ToList takes a snapshot, because clicking a button can close a form and change
                // OpenForms during the loop.
                foreach (Form d in Application.OpenForms.Cast<Form>().ToList())
                {
                    // Hidden forms are skipped for now and looked at again on a later tick, once
                    // they are shown.
                    if (d == f || answered.Contains(d) || !d.Visible) continue;
                    Action act = null;
                    // Message boxes are found by the type name MessageBoxForm, and their text is
                    // read from its private msgbox_text field.
                    if (d.GetType().Name == "MessageBoxForm")
                    {
                        string text = (string)Get(d, "msgbox_text");
                        shown.Add(text);
                        string button = answer(text);
                        // Mnemonic ampersands are removed, so "&Yes" matches "Yes"; an answer that
                        // matches no button makes First throw.
                        act = () => d.Controls.OfType<Button>().First(b => b.Text.Replace("&", "") == button).PerformClick();
                    }
                    else if (d is AccountName)
                    {
                        // InvokeRequired is true when the dialog was created on a thread other
                        // than the one running the timer.
                        shown.Add("account?" + (d.InvokeRequired ? " off-UI" : ""));
                        string account = queue.Dequeue();
                        act = () => { d.Controls.OfType<TextBox>().First().Text = account; d.Controls.OfType<Button>().First(b => b.Text == "OK").PerformClick(); };
                    }
                    else if (d.Controls.OfType<Button>().Any(b => b.Text.Replace("&", "") == "OK"))
                    {
                        act = () => d.Controls.OfType<Button>().First(b => b.Text.Replace("&", "") == "OK").PerformClick();
                    }
                    // Forms with no known handling are not marked as answered, so they are tried
                    // again on every tick.
                    if (act == null) continue;
                    answered.Add(d);
                    // A dialog owned by another thread is clicked through BeginInvoke on that
                    // thread.
                    if (d.InvokeRequired) d.BeginInvoke(act); else act();
                }
            };
            timer.Start();
            try
            {
                start();
                var sw = Stopwatch.StartNew();
                // Pumps messages for up to 60 seconds; the assertion's message lists every text
                // shown, for diagnosis.
                while (!done() && sw.ElapsedMilliseconds < 60000) { Application.DoEvents(); Thread.Sleep(20); }
                Assert.True(done(), string.Join(" | ", shown));
            }
            finally { timer.Dispose(); }
            return shown;
        }

        static bool Idle(fmMain f)
        {
            var t = (Thread)Get(f, "m_WorkerThread");
            // False while no worker thread has been stored, so a job that has not started yet
            // never counts as idle.
            return t != null && !t.IsAlive;
        }

        // fmMain attaches itself to UploadToRalvavan's static events for the life of the process and hands its
        // stop events to the static uploader and scanner.
        static void Detach(fmMain f)
        {
            foreach (EventInfo ev in typeof(UploadToRalvavan).GetEvents())
            {
                // Reads each static event's backing field, which has the event's name, and removes
                // only the handlers bound to this form.
                var d = (Delegate)typeof(UploadToRalvavan).GetField(ev.Name, Any).GetValue(null);
                if (d == null) continue;
                foreach (Delegate h in d.GetInvocationList().Where(h => h.Target == f)) ev.RemoveEventHandler(null, h);
            }
            f.Dispose();
            // Puts the upload mode back to folders-only and clears the stop handles.
            UploadToRalvavan.uploadFoldersOnly = true;
            UploadToRalvavan.StopUploading = null;
            UploadToRalvavan.UploadingHasStopped = null;
            FileExtractor.FileExtractor.StopUploading = null;
            FileExtractor.FileExtractor.UploadingHasStopped = null;
        }

        [Fact]
        public void ReportHoldsEachFolderWithItsPathTopicsFilesAndShortcutsOrFoldersOnlyOrStopsAtAFolder()
        {
            string root = Tree("fav.url", "Tax/a.txt");
            string output = Path.Combine(Path.GetDirectoryName(root), "out");
            var stop = new ManualResetEvent(false);
            var stopped = new ManualResetEvent(false);
            // The third run below sets stop and expects the extractor to signal stopped.
            FileExtractor.FileExtractor.StopUploading = stop;
            FileExtractor.FileExtractor.UploadingHasStopped = stopped;
            var ext = new FileExtractor.FileExtractor();
            var progress = new List<string>();
            FileExtractor.FileExtractorEventArgs completed = null;
            ext.Extracting += (s, a) => progress.Add(a.FilesProcessed + "/" + a.FoldersProcessed);
            ext.ExtractCompleted += (s, a) => completed = a;

            FileExtractor.FileExtractor.ExtractFoldersOnly = false;
            string xml = ext.Extract(root, output);
            Assert.Equal(Path.Combine(output, "MagicFolders.xml"), xml);
            Assert.Equal("<magicfolders>"
                + "<folder><path>" + root + "</path><path name=\"fav\">http://example.org/tax</path>" + Topics(root) + "<file>fav.url</file></folder>"
                + "<folder><path>" + root + "/Tax</path>" + Topics(root + "/Tax") + "<file>a.txt</file></folder>"
                + "</magicfolders>", File.ReadAllText(xml));
            // Progress is cumulative files/folders after each folder: 1 file and 1 folder after
            // the root, then 2 and 2 after Tax.
            Assert.Equal(new[] { "1/1", "2/2" }, progress);
            Assert.Equal(new object[] { 2, 2, xml }, new object[] { completed.FoldersProcessed, completed.FilesProcessed, completed.XMLFilename });

            // With folders only, the file entries are left out but the shortcut's named path entry
            // stays.
            FileExtractor.FileExtractor.ExtractFoldersOnly = true;
            ext.Extract(root, output);
            Assert.DoesNotContain("<file>", File.ReadAllText(xml));
            Assert.Contains("<path name=\"fav\">", File.ReadAllText(xml));

            // a stop is seen at the next folder; the report then ends there and completion still comes
            completed = null;
            ext.Extracting += (s, a) => stop.Set();
            ext.Extract(root, output);
            // WaitOne(0) checks the signal without blocking.
            Assert.True(stopped.WaitOne(0));
            Assert.Equal(1, completed.FoldersProcessed);
            Assert.DoesNotContain("Tax</path>", File.ReadAllText(xml));
            FileExtractor.FileExtractor.StopUploading = null;
            FileExtractor.FileExtractor.UploadingHasStopped = null;
            Directory.Delete(Path.GetDirectoryName(root), true);
        }

        [Fact]
        public void BrowseScansAsksForTheAccountUploadsThenOffersReuseAndRescansWithFiles()
        {
            string email = "imp" + Guid.NewGuid().ToString("N") + "@example.org";
            // CreateAccount is a static helper on MagicFolderCreatorTests that returns the new
            // user id; the account's database is named "pcsec" followed by that id.
            long uid = (long)typeof(MagicFolderCreatorTests).GetMethod("CreateAccount", Any).Invoke(null, new object[] { email });
            string db = "pcsec" + uid;
            string root = Tree("Tax/a.txt");
            // An empty account makes the form ask for one with the account dialog.
            fmMain.RALVAVAN_Account = "";
            fmMain.userSelectedFolder = root;
            var f = new fmMain();
            try
            {
                f.Show();
                // Answers Yes to the "Complete..." upload prompt and OK to everything else; done
                // once the worker has finished and a report path is set.
                var shown = Drive(f, () => ((Button)Get(f, "btnChooseFolder")).PerformClick(),
                    t => t.StartsWith("Complete") ? "Yes" : "OK", () => Idle(f) && f.xmlFilename != "", email);
                Assert.Equal(new[] { "Complete the folders scan inside \"" + root + "\". Continue to upload to RALVAVAN database?", "account?", "Upload completed" }, shown);
                // Shows the last folder uploaded; with folders only, its file count is 0.
                Assert.Equal("Uploading the folder:\n" + root + "/Tax\n\n   Folders: 2 of 2\n   Files in the last folder: 0", ((Label)Get(f, "lblProcessedInformation")).Text);
                Assert.Equal(email, fmMain.RALVAVAN_Account);
                // folders only (the box is checked at start): the folders are stored, no files
                Assert.Equal(2L, Convert.ToInt64(Scalar(db, "SELECT COUNT(*) FROM FolderTable")));
                Assert.Equal(0L, Convert.ToInt64(Scalar(db, "SELECT COUNT(*) FROM FileTable")));
                // Rows with Type=3 equal the number of path pieces of the Tax folder; for
                // /tmp/impX/Docs/Tax that is 4.
                Assert.Equal((long)Topics(root + "/Tax").Split(new[] { "<topic>" }, StringSplitOptions.RemoveEmptyEntries).Length,
                    Convert.ToInt64(Scalar(db, "SELECT COUNT(*) FROM GlobalID WHERE Type=3")));

                ((CheckBox)Get(f, "checkBox1")).Checked = false;
                // "No" to reuse forces a fresh scan. The wait is on the thread name, because
                // xmlFilename is already set from the first run.
                shown = Drive(f, () => ((Button)Get(f, "btnChooseFolder")).PerformClick(),
                    t => t.StartsWith("Do you want to reuse") ? "No" : t.StartsWith("Complete") ? "Yes" : "OK", () => Idle(f) && ((Thread)Get(f, "m_WorkerThread")).Name.StartsWith("Uploading"));
                // The account is remembered now, so the prompt names it and no account dialog
                // appears.
                Assert.Equal(new[] { "Do you want to reuse your last scan data for folder \"" + root + "\".",
                    "Complete the folders scan inside \"" + root + "\". Continue to upload to RALVAVAN database, account: " + email + "?", "Upload completed" }, shown);
                // The stored path joins the folder and the file name with a backslash; there is
                // one row, so ExecuteScalar returns it.
                Assert.Equal(root + "/Tax\\a.txt", Scalar(db, "SELECT Path FROM FileTable"));
            }
            finally
            {
                Detach(f);
                // The account is dropped only after the form's handlers are removed.
                typeof(MagicFolderCreatorTests).GetMethod("DropAccount", Any).Invoke(null, new object[] { uid });
                Directory.Delete(Path.GetDirectoryName(root), true);
            }
        }

        [Fact]
        public void StartArgumentGivesTheAccountOrPreselectsAnExistingRootedFolder()
        {
            string root = Tree("a.txt");
            // One switch that names the account and one existing rooted folder, each given on its
            // own run.
            foreach (string arg in new[] { "/LOGIN=a@example.org", root })
            {
                // Non-default values show what Main resets.
                fmMain.RALVAVAN_Account = "x";
                fmMain.userSelectedFolder = "";
                fmMain started = null;
                var timer = new System.Windows.Forms.Timer { Interval = 50 };
                // Closes the form once it is open, so Main's message loop returns.
                timer.Tick += (s, e) => { started = Application.OpenForms.OfType<fmMain>().FirstOrDefault(); if (started != null) started.Close(); };
                timer.Start();
                typeof(fmMain).GetMethod("Main", Any).Invoke(null, new object[] { new[] { arg } });
                timer.Dispose();
                Detach(started);
                // The login switch sets the account and leaves the folder empty; the folder
                // argument sets the folder and clears the account to "".
                Assert.Equal(arg == root ? new[] { "", root } : new[] { "a@example.org", "" }, new[] { fmMain.RALVAVAN_Account, fmMain.userSelectedFolder });
            }
            Directory.Delete(Path.GetDirectoryName(root), true);
        }

        [Fact]
        public void UnknownAccountIsReportedAndANoAccountErrorAsksOnTheFormThreadAgainUntilGivenAndRestarts()
        {
            string root = Tree("a.txt");
            // The report is written beside the Docs folder, not inside the tree.
            string xml = new FileExtractor.FileExtractor().Extract(root, Path.GetDirectoryName(root));
            string nobody = "nobody" + Guid.NewGuid().ToString("N") + "@example.org";
            var f = new fmMain();
            try
            {
                f.Show();
                f.xmlFilename = xml;
                // Done once the form clears xmlFilename, which it does after reporting the failed
                // upload.
                var shown = Drive(f, () => Call(f, "UploadThreadStart", xml, nobody), t => "OK", () => Idle(f) && f.xmlFilename == "");
                Assert.Equal(new[] { "Account name does not exist in the RALVAVAN database.", "An error has occurred during uploading to RALVAVAN database. Error: Account_NotExist" }, shown);

                // the uploader raises its errors on the upload thread
                f.xmlFilename = xml;
                // A separate thread raises the uploader's error, as the upload thread would.
                var upload = new Thread(() => Call(f, "UploadToRalvavan_magicFolderUploading_ErrorEvent", UploadToRalvavan.ERROR.NO_USER_ID_ENTER));
                // The blank answer is refused and asked for again; the second answer is unknown,
                // and so leads to the same two messages as before.
                shown = Drive(f, upload.Start, t => "OK", () => !upload.IsAlive && Idle(f) && f.xmlFilename == "", "  ", nobody);
                Assert.Equal(new[] { "account?", "account?", "Account name does not exist in the RALVAVAN database.", "An error has occurred during uploading to RALVAVAN database. Error: Account_NotExist" }, shown);
            }
            finally
            {
                Detach(f);
                Directory.Delete(Path.GetDirectoryName(root), true);
            }
        }

        // Browse Folder writes the report (of a folder with braces in its name); View XML Report hands its path to
        // %SystemRoot%\system32\notepad.exe
        [Fact]
        public void ViewReportShowsTheScannedReportInNotepad()
        {
            // Points at the braces-named subfolder inside Docs, so cleanup deletes two levels up.
            string root = Path.Combine(Tree("{2009}/a.txt"), "{2009}");
            string record = Path.GetTempFileName();
            // The test expects the path handed to notepad to be written to the file this variable
            // names.
            Environment.SetEnvironmentVariable("NOTEPAD_RECORD", record);
            fmMain.userSelectedFolder = root;
            var f = new fmMain();
            try
            {
                f.Show();
                // "No" to the upload prompt, so only the scan runs.
                Drive(f, () => ((Button)Get(f, "btnChooseFolder")).PerformClick(), t => "No", () => Idle(f) && f.xmlFilename != "");
                Call(f, "lblXmlFilename_Click", f, EventArgs.Empty);
                var sw = Stopwatch.StartNew();
                while (File.ReadAllText(record) == "" && sw.ElapsedMilliseconds < 10000) Thread.Sleep(50);
                string given = File.ReadAllText(record).Trim();
                Assert.Equal(f.xmlFilename, given);
                Assert.Contains("<folder><path>" + root + "</path>", File.ReadAllText(given));
                sw.Restart();
                string notepad;
                while ((notepad = TrayTests.Xdotool("search --onlyvisible --name \"^MagicFolders.xml - Notepad$\"")) == "" && sw.ElapsedMilliseconds < 10000) Thread.Sleep(50);
                Assert.NotEqual("", notepad);
                TrayTests.Xdotool("windowkill " + notepad.Split('\n')[0]);
            }
            finally
            {
                Environment.SetEnvironmentVariable("NOTEPAD_RECORD", null);
                File.Delete(record);
                Detach(f);
                Directory.Delete(Path.GetDirectoryName(Path.GetDirectoryName(root)), true);
            }
        }

        [Fact]
        public void FavoritesAndReportSayWhenUnavailableAndCloseStopsAScanAfterAsking()
        {
            // A thousand folders keep the scan busy long enough for the close to stop it.
            string root = Tree(Enumerable.Range(0, 1000).Select(i => "d" + i + "/x.txt").ToArray());
            fmMain.userSelectedFolder = root;
            var f = new fmMain();
            try
            {
                f.Show();
                // done is already true, so both dialogs are answered by the timer while they run
                // as modal dialogs inside start.
                var shown = Drive(f, () => { ((Button)Get(f, "button_IE")).PerformClick(); Call(f, "lblXmlFilename_Click", f, EventArgs.Empty); },
                    t => "OK", () => true);
                // under Mono the Favorites folder is ""
                Assert.Equal(new[] { "Unable to access your favorite folder at \"\".", "No Report is available at this point." }, shown);
                // The failed Favorites attempt still leaves folders-only unchecked.
                Assert.False(((CheckBox)Get(f, "checkBox1")).Checked);

                bool closed = false;
                f.FormClosed += (s, e) => closed = true;
                // The close is posted behind the click, so it runs once the scan has started. Yes
                // confirms stopping the scan and No answers any "Interrupted" prompt.
                shown = Drive(f, () => { ((Button)Get(f, "btnChooseFolder")).PerformClick(); f.BeginInvoke(new Action(f.Close)); },
                    t => t.StartsWith("Interrupted") ? "No" : t.StartsWith("A background") ? "Yes" : "OK", () => closed && Idle(f));
                Assert.Equal(new[] { "A background process is in progress. Ok to terminate the process?",
                    "Termination for the background process has been sent. Please wait for the process to stop..." }, shown.Take(2));
                // The stopped scan never reaches the upload prompt.
                Assert.DoesNotContain(shown, t => t.StartsWith("Complete"));
            }
            finally
            {
                Detach(f);
                Directory.Delete(Path.GetDirectoryName(root), true);
            }
        }
    }
}
