using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using LocalRalvavanAccounts;
using Ralvavan.SQL;
using Xunit;

namespace Ralvavan.Tests
{
    // The tests below make and remove the root folders that the Program Files paths become under Mono
    // (/RALVAVAN, /Microsoft SQL Server) and TerminateProcesses kills the suite's processes: run alone.
    [CollectionDefinition("Accounts", DisableParallelization = true)]
    public class AccountsCollection { }

    // LocalRalvavanAccounts.exe (Form2.getUserIDs) and TerminateProcesses.exe, against the SQL Server
    // stand-in started by test.sh.
    [Collection("Accounts")]
    public class AccountsTests
    {
        const string OldFolder = @"\RALVAVAN", SqlFolder = @"\Microsoft SQL Server";
        /// <summary>
        /// Loaded by assembly-qualified name, so the tests can reach the program's non-public Main
        /// and instance methods through reflection.
        /// </summary>
        static readonly Type TerminateProcesses = Type.GetType("TerminateProcesses.Program, TerminateProcesses");

        static SqlConnection Open(string db)
        {
            // With pooling off, each Open is a fresh login and each Dispose really closes the
            // connection, so no idle session lingers on a database the test later drops.
            var c = new SqlConnection("Integrated Security=SSPI;database=" + db + ";server=(local);Pooling=false");
            c.Open();
            return c;
        }

        static string AddAccount()
        {
            using (var c = Open("PCSecretary"))
            {
                // The INSERT and SELECT go in one batch, so SCOPE_IDENTITY sees the row just
                // inserted. It comes back as a numeric value, hence Convert.ToInt64. For example,
                // identity 42 returns "42".
                var cmd = new SqlCommand("INSERT INTO UserTable (Email, FirstName, LastName) VALUES (@pEmail, 'Test', 'User') SELECT SCOPE_IDENTITY()", c);
                // The 32 hex digits of a new Guid keep each e-mail unique across runs.
                cmd.Parameters.Add("@pEmail", SqlDbType.NVarChar, 255).Value = Guid.NewGuid().ToString("N") + "@accounts.example";
                return Convert.ToInt64(cmd.ExecuteScalar()).ToString();
            }
        }

        static void RemoveAccount(string id)
        {
            using (var c = Open("PCSecretary"))
            {
                var cmd = new SqlCommand("DELETE FROM UserTable WHERE UserID = @pID", c);
                // The ID is the decimal string from AddAccount, parsed back to the BigInt key.
                cmd.Parameters.Add("@pID", SqlDbType.BigInt).Value = long.Parse(id);
                cmd.ExecuteNonQuery();
            }
        }

        static void Sh(string command)
        {
            // The shell waits only for its own command, so a command ending in "&" returns at once
            // and leaves its job running.
            Process.Start(new ProcessStartInfo("/bin/sh", "-c '" + command + "'") { UseShellExecute = false }).WaitForExit();
        }

        // Answers each MessageBox shown on this thread (answer(text) gives "Yes", "No" or "Ok") and keeps its text.
        static List<string> Answering(Func<string, string> answer, Action run)
        {
            var texts = new List<string>();
            // A Windows Forms timer ticks on this thread's message loop. It can therefore fire
            // while run is blocked inside a modal message box, which pumps that loop every 100 ms.
            var timer = new Timer { Interval = 100 };
            timer.Tick += delegate
            {
                // The forms are copied first because clicking a button closes the box and changes
                // OpenForms during the loop.
                foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
                {
                    // A message box is recognised by its private msgbox_text field. Forms without
                    // it, or not yet shown, are skipped until a later tick.
                    var text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                    if (text == null || !f.Visible) continue;
                    texts.Add((string)text.GetValue(f));
                    // The answer names a private handler. For example, "Ok" calls OkClick(f,
                    // EventArgs.Empty), as a click on that button would.
                    f.GetType().GetMethod(answer(texts.Last()) + "Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(f, new object[] { f, EventArgs.Empty });
                }
            };
            timer.Start();
            try { run(); }
            finally { timer.Dispose(); }
            return texts;
        }

        [Fact]
        public void LocalAccountsShowsTheUserIDsOfEachInstance()
        {
            string a = AddAccount(), b = AddAccount();
            try
            {
                var form = new Form2();
                form.Show();
                // The first control is taken as the ListView. Each row becomes its text plus first
                // sub-item, for example "42 (local)".
                var rows = ((ListView)form.Controls[0]).Items.Cast<ListViewItem>().Select(i => i.Text + " " + i.SubItems[1].Text).ToList();
                form.Close();
                Assert.Contains(a + " (local)", rows);
                Assert.Contains(b + @" (local)\SQLExpress", rows);

                // Both instance types must report both new IDs as strings.
                foreach (sqlTypes type in new[] { sqlTypes.DB, sqlTypes.Express })
                {
                    ArrayList ids = form.getUserIDs(type);
                    Assert.Contains(a, ids.Cast<string>());
                    Assert.Contains(b, ids.Cast<string>());
                }
                Assert.Null(form.getUserIDs(sqlTypes.vistaDB));     // not a SQL Server: can't be read
            }
            finally { RemoveAccount(a); RemoveAccount(b); }
        }

        [Fact]
        public void TerminateProcessesPreparesTheInstallation()
        {
            // The finally block deletes these folders with rm -rf. Stopping here keeps existing
            // folders of those names from being erased.
            Assert.False(Directory.Exists(OldFolder) || Directory.Exists(SqlFolder), "root folders in use");
            string home = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            string explorerLog = Path.GetTempFileName(), saved = home + "/Ralvavan Saved Files";
            // Set on this process before Main runs, so anything the program starts inherits it.
            // The test later waits for the log file to be filled.
            Environment.SetEnvironmentVariable("EXPLORER_LOG", explorerLog);
            string kept = AddAccount(), missing = AddAccount(), data = null;
            // Started the way a user starts it, and not as a child of this process (Mono names its own children by their start command).
            Sh(Path.GetDirectoryName(Path.GetDirectoryName(new Uri(typeof(Form2).Assembly.CodeBase).LocalPath)) + "/run LocalRalvavanAccounts >/dev/null 2>&1 &");
            Func<Process[]> running = () => Process.GetProcessesByName("LocalRalvavanAccounts");
            try
            {
                Directory.CreateDirectory(OldFolder + @"\Album Client");
                File.WriteAllText(OldFolder + @"\Album Client\BelreTra.exe", "");
                File.WriteAllText(OldFolder + @"\readme.txt", "");
                // The account "kept" has its database; the SQL Server data folder is the stand-in's (MSSQL.1: (local)).
                using (var c = Open("master"))
                {
                    new SqlCommand("CREATE DATABASE pcsec" + kept, c).ExecuteNonQuery();
                    new SqlCommand("USE pcsec" + kept, c).ExecuteNonQuery();
                    using (var r = new SqlCommand("exec sp_helpfile", c).ExecuteReader()) { r.Read(); data = Path.GetDirectoryName(r.GetString(2)); }
                }
                Directory.CreateDirectory(SqlFolder + @"\MSSQL.1\MSSQL");
                Sh("ln -s \"" + data + "\" \"/Microsoft SQL Server/MSSQL.1/MSSQL/Data\"");
                File.WriteAllText(data + "/pcsec0.mdf", "");           // no account 0: an abandoned file
                // Waits at most 100 × 100 ms, 10 s, for the background start to show up.
                for (int i = 0; i < 100 && running().Length == 0; i++) System.Threading.Thread.Sleep(100);
                Assert.NotEmpty(running());

                // Prompts about pcsec0.mdf or the old folder get "Yes", warnings get "Ok", and
                // every other question gets "No".
                var texts = Answering(t => t.Contains("pcsec0.mdf") || t.Contains(OldFolder) ? "Yes" : t.StartsWith("Warning") ? "Ok" : "No",
                    () => TerminateProcesses.GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null));

                // Waits at most 5 s for the running LocalRalvavanAccounts to be killed.
                for (int i = 0; i < 50 && running().Length > 0; i++) System.Threading.Thread.Sleep(100);
                Assert.Empty(running());
                Assert.False(Directory.Exists(OldFolder));
                Assert.Contains(texts, t => t.Contains("pcsec0.mdf") && t.Contains("rename it as \"pcsec0_old.mdf\""));
                Assert.False(File.Exists(data + "/pcsec0.mdf"));
                // Single needs exactly one "RALVAVAN Saved-*" folder, which holds the renamed
                // pcsec0_old.mdf.
                Assert.True(File.Exists(Directory.GetDirectories(data, "RALVAVAN Saved-*").Single() + "/pcsec0_old.mdf"));
                Assert.True(File.Exists(data + "/pcsec" + kept + ".mdf") && File.Exists(data + "/pcsec" + kept + "_log.ldf") && File.Exists(data + "/PCSecretary.mdf"));
                // The account with a database raises no prompt, while the account without one is
                // named as lacking it.
                Assert.DoesNotContain(texts, t => t.Contains("pcsec" + kept) || t.Contains("ID=" + kept + " "));
                Assert.Contains(texts, t => t.Contains("ID=" + missing + " does not have"));
                // Waits at most 5 s for the log file to be written.
                for (int i = 0; i < 50 && File.ReadAllText(explorerLog) == ""; i++) System.Threading.Thread.Sleep(100);
                Assert.Equal("http://www.ralvavan.example/site/follow me.shtml\n", File.ReadAllText(explorerLog));
                foreach (string f in new[] { "Personal Settings", "SQL backup", "Notes", "Emails" })
                    Assert.True(Directory.Exists(saved + "/" + f), f);
            }
            finally
            {
                foreach (Process p in running()) p.Kill();
                Environment.SetEnvironmentVariable("EXPLORER_LOG", null);
                RemoveAccount(kept); RemoveAccount(missing);
                // The database is dropped only when data was read, which happens after CREATE
                // DATABASE succeeded.
                if (data != null) using (var c = Open("master")) new SqlCommand("DROP DATABASE pcsec" + kept, c).ExecuteNonQuery();
                Sh("rm -rf /RALVAVAN \"/Microsoft SQL Server\" \"" + saved + "\" " + explorerLog + (data == null ? "" : " \"" + data + "\"/pcsec0.mdf \"" + data + "\"/RALVAVAN\\ Saved-*"));
            }
        }

        [Fact]
        public void AnsweringNoKeepsTheOldFolderWithAWarningAndTheUnregisteredFile()
        {
            Assert.False(Directory.Exists(OldFolder) || Directory.Exists(SqlFolder), "root folders in use");
            string data = SqlFolder + @"\MSSQL.2\MSSQL\Data";          // not MSSQL.1: the accounts of (local)\SQLExpress
            try
            {
                Directory.CreateDirectory(OldFolder);
                Directory.CreateDirectory(data);
                File.WriteAllText(data + @"\pcsec0.mdf", "");
                // The true argument allows a non-public constructor, so the two steps can be
                // called without going through Main.
                object program = Activator.CreateInstance(TerminateProcesses, true);
                // Every question is answered "No" and each warning "Ok".
                var texts = Answering(t => t.StartsWith("Warning") ? "Ok" : "No", () =>
                {
                    TerminateProcesses.GetMethod("delete_OldRALVAVANFiles", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(program, null);
                    TerminateProcesses.GetMethod("rename_AbandonPcsecDatabaseFiles", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(program, null);
                });
                Assert.True(Directory.Exists(OldFolder));
                Assert.Contains(texts, t => t.StartsWith("Warning****\nThe presense of old RALVAVAN application files"));
                Assert.Contains(texts, t => t.Contains("pcsec0.mdf"));
                // After "No", the file is neither renamed nor moved and no saved-files folder
                // appears beside it.
                Assert.Equal(new[] { "pcsec0.mdf" }, Directory.GetFileSystemEntries(data).Select(Path.GetFileName));
            }
            finally { Sh("rm -rf /RALVAVAN \"/Microsoft SQL Server\""); }
        }
    }
}
