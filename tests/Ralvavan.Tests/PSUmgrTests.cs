/*
 * Runs the PSUmgr account manager against the PCSecretary database on the local SQL Server: the
 * program's Main and the main form's button handlers run for real on the test's thread, while
 * Drive's timer fills in and confirms each dialog and records the message boxes. Helpers run
 * scalar SQL with numbered parameters, hash a password the way the stored values are compared here
 * (upper-case hex MD5 of the ASCII bytes), read private fields by reflection, type into textBox1,
 * textBox2 and so on, and press button1. Each test seeds rows under unique addresses and deletes
 * them in finally. FormMain.settings is static and shared by every test, pointed at a per-process
 * temp settings file.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;
using Microsoft.Win32;
using SQL_Detection;
using Xunit;

namespace Ralvavan.Tests
{
    // Run alone: the program's own connections are pooled and stay in the last database they used
    // (its database scan visits every one), and Main runs Application.Run on the test's thread.
    [CollectionDefinition("PSUmgr", DisableParallelization = true)]
    public class PSUmgrCollection { }

    // PSUmgr.exe: the account management's six jobs against the SQL Server stand-in. Dialogs are
    // answered by a timer, as a user would answer them; message boxes are recorded and closed.
    [Collection("PSUmgr")]
    public class PSUmgrTests
    {
        /// <summary>
        /// Pooling=false makes each of the test's connections really close when disposed, so none
        /// of them keeps a database in use.
        /// </summary>
        const string Cs = "Persist Security Info=False;Integrated Security=SSPI;database=PCSecretary;server=(local);Pooling=false";

        static object Sql(string q, params object[] values)
        {
            using (var c = new SqlConnection(Cs))
            {
                c.Open();
                var cmd = new SqlCommand(q, c);
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                return cmd.ExecuteScalar();
            }
        }

        static string Md5(string s)
        {
            // Gives 32 upper-case hex characters, two per hash byte.
            return string.Concat(MD5.Create().ComputeHash(Encoding.ASCII.GetBytes(s)).Select(b => b.ToString("X2")));
        }

        static T Get<T>(object o, string field)
        {
            return (T)o.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
        }

        static void Type(Form f, params string[] texts)
        {
            // Fills textBox1 with the first text, textBox2 with the second and so on; boxes beyond
            // the texts given keep what they had.
            for (int i = 0; i < texts.Length; i++) Get<TextBox>(f, "textBox" + (i + 1)).Text = texts[i];
        }

        static void Ok(Form f) { Get<Button>(f, "button1").PerformClick(); }

        /// <summary>
        /// Runs act while a timer takes the steps in turn, each on the first visible form of its type,
        /// and answers every message box with OK; returns the message boxes' texts.
        /// </summary>
        static List<string> Drive(Action act, params Tuple<System.Type, Action<Form>>[] steps)
        {
            // The timer ticks on this thread, so ticks arrive only while act runs a message loop:
            // Main's Application.Run or a dialog's modal loop. Each tick walks the open forms
            // newest first.
            var texts = new List<string>();
            var queue = new Queue<Tuple<System.Type, Action<Form>>>(steps);
            var answered = new HashSet<Form>();
            bool busy = false;
            var clock = Stopwatch.StartNew();
            var timer = new Timer { Interval = 100 };
            timer.Tick += delegate
            {
                foreach (Form f in Application.OpenForms.Cast<Form>().Reverse().ToList())
                {
                    // Forms that belong to another thread are skipped; so are hidden ones.
                    if (f.InvokeRequired || !f.Visible) continue;   // only this test's own windows
                    // After a minute a step is taken to be missing: the open dialogs are closed
                    // (the detection dialog is given a choice and confirmed), so act can return
                    // and the queue check below fails the test.
                    if (clock.ElapsedMilliseconds > 60000)
                    {
                        // a step that never came: let the program end (the detection dialog must choose)
                        if (f is SQL_Detection_Form) ((SQL_Detection_Form)f).setSelection("sql2000");
                        // busy keeps to a single queued close per tick run, until that close has
                        // happened.
                        if (!busy) { busy = true; f.BeginInvoke((MethodInvoker)delegate { busy = false; if (f is SQL_Detection_Form) Ok(f); else f.Close(); }); }
                        break;
                    }
                    else if (f.GetType().Name == "MessageBoxForm")
                    {
                        // The answered set records each box once, even if it is still open on the
                        // next tick; setting DialogResult closes the modal box.
                        if (answered.Add(f)) { texts.Add(Get<string>(f, "msgbox_text")); f.DialogResult = DialogResult.OK; }
                    }
                    else if (!busy && queue.Count > 0 && queue.Peek().Item1 == f.GetType())
                    {
                        var step = queue.Dequeue().Item2;
                        busy = true;
                        // BeginInvoke runs the step after the tick returns. A step that presses OK
                        // may open a modal box and block inside it; busy keeps later steps waiting
                        // while ticks go on answering such boxes.
                        f.BeginInvoke((MethodInvoker)delegate { try { step(f); } finally { busy = false; } });
                    }
                }
            };
            timer.Start();
            // The timer is stopped and disposed even when act throws.
            try { act(); } finally { timer.Stop(); timer.Dispose(); }
            // Each step must have been taken, or the test fails here.
            Assert.Empty(queue);
            return texts;
        }

        static Tuple<System.Type, Action<Form>> On<T>(Action<T> a) where T : Form
        {
            // Pairs the form type the step waits for with the action, cast back to that type when
            // the step runs.
            return Tuple.Create(typeof(T), (Action<Form>)(f => a((T)f)));
        }

        /// <summary>
        /// Invoking Main runs the program's whole start-up: server detection, the password dialog,
        /// then the main form.
        /// </summary>
        static readonly MethodInfo Main = typeof(FormMain).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);

        static Tuple<System.Type, Action<Form>> Detect()
        {
            // Picks the "sql2000" choice and confirms it.
            return On<SQL_Detection_Form>(d => { d.setSelection("sql2000"); Ok(d); });
        }

        /// <summary>A new settings file as the program seeds it at its first start.</summary>
        static readonly string SettingsFile = Path.Combine(Path.GetTempPath(), "psumgr-test-" + Process.GetCurrentProcess().Id + ".config");

        /// <summary>
        /// The file name holds the process id, so test processes running at once do not share it.
        /// It starts with one dummy key and no server key.
        /// </summary>
        static void NewSettingsFile()
        {
            FormMain.settings.sPath = SettingsFile;
            File.WriteAllText(SettingsFile, "<configuration><appSettings><add key=\"dummy\" value=\"\" /></appSettings></configuration>");
        }

        static FormMain ShowMain()
        {
            // Showing FormMain without Main shows no detection or login dialog first.
            NewSettingsFile();
            FormMain.settings.sSQLPath = "(local)";
            var m = new FormMain();
            m.Show();
            return m;
        }

        static string[] Row(ListView l, long uid)
        {
            // Null when no row carries that id, as after a delete.
            return l.Items.Cast<ListViewItem>().Where(i => i.Text == uid.ToString())
                .Select(i => i.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text).ToArray()).FirstOrDefault();
        }

        static void Select(FormMain m, long uid)
        {
            // Leaves only the row with that id selected.
            foreach (ListViewItem i in Get<ListView>(m, "listView1").Items) i.Selected = i.Text == uid.ToString();
        }

        static long NewUser(string email)
        {
            // INSERT and SCOPE_IDENTITY run as one batch, so the scalar is the new UserID; it
            // comes back as a decimal, hence Convert. The password stored is Md5("pw").
            return Convert.ToInt64(Sql("INSERT INTO UserTable (Email, FirstName, LastName, Password) VALUES (@p0, 'Ann', 'Lee', @p1) SELECT SCOPE_IDENTITY()", email, Md5("pw")));
        }

        /// <summary>
        /// Eight hex digits of a new GUID keep addresses apart between tests and runs.
        /// </summary>
        static string Unique() { return "psu" + Guid.NewGuid().ToString("N").Substring(0, 8) + "@example.com"; }

        [Fact]
        public void FirstStartDetectsTheServerCreatesParametersAndStoresTheAdminPassword()
        {
            // No Parameters table is the first-start state; a missing table makes the DROP throw,
            // which is ignored.
            try { Sql("DROP TABLE Parameters"); } catch (SqlException) { }
            FormMain.settings.sPath = SettingsFile;
            File.Delete(SettingsFile);
            // Emptying the server and hash settings brings up detection and the set-password
            // dialog.
            FormMain.settings.sSQLPath = "";
            FormMain.settings.sPwdHash = "";

            // The first password dialog gets two different entries and is refused with a message;
            // the same dialog is then filled correctly, and the main form is closed to end Main.
            var texts = Drive(() => Main.Invoke(null, null),
                Detect(),
                On<FormSetPassword>(f => { Type(f, "one", "two", "pet"); Ok(f); }),
                On<FormSetPassword>(f => { Type(f, "secret", "secret", "pet"); Ok(f); }),
                On<FormMain>(f => f.Close()));

            Assert.Contains(texts, t => t.StartsWith("The password wasn't correctly confirmed"));
            Assert.Equal(Md5("secret"), Sql("SELECT [Value] FROM Parameters WHERE [Name]='Hash'"));
            Assert.Equal("pet", Sql("SELECT [Value] FROM Parameters WHERE [Name]='Hint'"));
            // closing saved the settings
            Assert.Contains("key=\"SQL.Server\" value=\"(local)\"", File.ReadAllText(FormMain.settings.sPath));
        }

        // a file edited by hand: a comment first and a <clear/> entry, which has no key
        [Fact]
        public void SettingsAreSavedIntoAFileWithACommentAndAClearEntry()
        {
            FormMain.settings.sPath = SettingsFile;
            // A hand-edited file: a comment and a <clear /> entry, neither of which has a key,
            // come before any <add>.
            File.WriteAllText(SettingsFile, "<configuration><appSettings><!-- by hand --><clear /></appSettings></configuration>");
            FormMain.settings.sSQLPath = "(local)";
            FormMain.settings.SaveSettings();
            Assert.Contains("<add key=\"SQL.Server\" value=\"(local)\"", File.ReadAllText(SettingsFile));
        }

        // a log line waits while another thread writes (here: holds the log's lock for a moment)
        [Fact]
        public void ALogLineWaitsForAnotherWriter()
        {
            string saved = Logger.LogPath, log = Path.GetTempFileName();
            Logger.LogPath = log;
            // rwl is static, so the object passed to GetValue is ignored.
            var rwl = (System.Threading.ReaderWriterLock)typeof(Logger).GetField("rwl", BindingFlags.NonPublic | BindingFlags.Static).GetValue(Logger.Instance);
            var writer = new System.Threading.Thread(() => { rwl.AcquireWriterLock(-1); System.Threading.Thread.Sleep(500); rwl.ReleaseWriterLock(); });
            writer.Start();
            // Gives the other thread time to take the writer lock before Write, which then waits
            // for the rest of the 500 ms.
            System.Threading.Thread.Sleep(100);
            try { Logger.Instance.Write(LogEventType.Information, "after the other writer"); }
            finally { writer.Join(); if (saved != "") Logger.LogPath = saved; }
            Assert.Contains("after the other writer", File.ReadAllText(log));
        }

        [Fact]
        public void LaterStartChecksThePasswordShowsTheHintAndChangesIt()
        {
            // Creates the Parameters table only if selecting from it fails.
            try { Sql("SELECT COUNT(*) FROM Parameters"); }
            catch (SqlException) { Sql("CREATE TABLE Parameters (idParam int IDENTITY(1,1) NOT NULL, [Name] varchar(50) NOT NULL, [Value] varchar(50))"); }
            // Leaves exactly the two rows: the hash of "secret" and the hint "pet".
            Sql("DELETE FROM Parameters INSERT INTO Parameters ([Name], [Value]) VALUES ('Hash', @p0) INSERT INTO Parameters ([Name], [Value]) VALUES ('Hint', 'pet')", Md5("secret"));
            NewSettingsFile();
            FormMain.settings.sPwdHash = "";
            string hint = null;

            // A wrong password keeps the login dialog open and shows the hint in label2, read
            // after OK. The right one with checkBox1 checked leads on to FormSetPassword, where
            // the new password and hint are set.
            Drive(() => Main.Invoke(null, null),
                Detect(),
                On<FormLogin>(f => { Type(f, "wrong"); Ok(f); hint = Get<Label>(f, "label2").Text; }),
                On<FormLogin>(f => { Type(f, "secret"); Get<CheckBox>(f, "checkBox1").Checked = true; Ok(f); }),
                On<FormSetPassword>(f => { Type(f, "new", "new", "fresh"); Ok(f); }),
                On<FormMain>(f => f.Close()));

            Assert.Contains("pet", hint);
            Assert.Equal(Md5("new"), Sql("SELECT [Value] FROM Parameters WHERE [Name]='Hash'"));
            Assert.Equal("fresh", Sql("SELECT [Value] FROM Parameters WHERE [Name]='Hint'"));
        }

        [Fact]
        public void MainListShowsTheAccounts()
        {
            string email = Unique();
            long uid = NewUser(email);
            try
            {
                var m = ShowMain();
                // Columns: id, address, first name, last name.
                Assert.Equal(new[] { uid.ToString(), email, "Ann", "Lee" }, Row(Get<ListView>(m, "listView1"), uid));
                m.Close();
            }
            finally { Sql("DELETE FROM UserTable WHERE UserID = @p0", uid); }
        }

        [Fact]
        public void AddCreatesTheAccountAndItsDatabaseAndRefusesDuplicatesAndMismatches()
        {
            string taken = Unique(), email = Unique();
            long other = NewUser(taken);
            var m = ShowMain();
            try
            {
                // A refused address or a mismatched confirmation keeps FormAdd open with a message
                // box, so the three steps fill in the same dialog in turn.
                var texts = Drive(m.browAddClick,
                    On<FormAdd>(f => { Type(f, taken, "Bob", "Ray", "pw", "pw"); Ok(f); }),
                    On<FormAdd>(f => { Type(f, email, "Bob", "Ray", "pw", "px"); Ok(f); }),
                    On<FormAdd>(f => { Type(f, email, "Bob", "Ray", "pw", "pw"); Ok(f); }));

                // Only the two refusals show message boxes; success shows none.
                Assert.Equal(2, texts.Count);
                Assert.Equal("User with e-mail '" + taken + "' already exists!", texts[0]);
                Assert.StartsWith("The password wasn't correctly confirmed", texts[1]);
                long uid = Convert.ToInt64(Sql("SELECT UserID FROM UserTable WHERE Email = @p0", email));
                // The new account's row is the one selected.
                Assert.Equal(uid.ToString(), Get<ListView>(m, "listView1").SelectedItems[0].Text);
                Assert.Equal(Md5("pw"), Sql("SELECT Password FROM UserTable WHERE UserID = @p0", uid));
                Assert.Equal(20, ((string)Sql("SELECT TOKEN FROM UserTable WHERE UserID = @p0", uid)).Length);
                // Each account gets a database named pcsec plus its id, with empty WebPage and
                // PasteBuffer tables.
                Assert.Equal(0, Sql("USE pcsec" + uid + " SELECT COUNT(*) FROM WebPage"));
                Assert.Equal(0, Sql("USE pcsec" + uid + " SELECT COUNT(*) FROM PasteBuffer"));
                Sql("DROP DATABASE pcsec" + uid);
            }
            finally
            {
                m.Close();
                Sql("DELETE FROM UserTable WHERE Email = @p0 OR Email = @p1", taken, email);
                // Closes the pooled connections the program keeps, some of which may still be in a
                // per-user database.
                SqlConnection.ClearAllPools();
            }
        }
    
        [Fact]
        public void EditChangesTheAccountAndDeleteDropsItsDatabase()
        {
            string email = Unique(), changed = Unique(), taken = Unique();
            long uid = NewUser(email), other = NewUser(taken);
            // The account needs a database of its own for Delete to drop.
            Sql("CREATE DATABASE pcsec" + uid);
            var m = ShowMain();
            try
            {
                Select(m, uid);
                // Two fields typed: address and first name; the last name keeps "Lee", and the
                // password fields stay empty, which leaves the stored hash unchanged.
                var refused = Drive(m.browEditClick,
                    On<FormEdit>(f => { Type(f, taken, "Eve"); Ok(f); }),
                    On<FormEdit>(f => { Type(f, changed, "Eve"); Ok(f); }));
                Assert.Equal(new[] { "User with e-mail '" + taken + "' already exists!" }, refused);
                Assert.Equal(new[] { uid.ToString(), changed, "Eve", "Lee" }, Row(Get<ListView>(m, "listView1"), uid));
                Assert.Equal(Md5("pw"), Sql("SELECT Password FROM UserTable WHERE UserID = @p0", uid));
                // Filling the password and its confirmation changes the stored hash.
                Drive(m.browEditClick, On<FormEdit>(f => { Type(f, changed, "Eve", "Lee", "new", "new"); Ok(f); }));
                Assert.Equal(Md5("new"), Sql("SELECT Password FROM UserTable WHERE UserID = @p0", uid));

                // Delete needs no dialog step: only its confirmation box comes up, and Drive
                // answers it OK.
                var texts = Drive(m.browDeleteClick);
                Assert.Equal(new[] { "Are you sure delete selected Ralvavan user?" }, texts);
                Assert.Null(Sql("SELECT UserID FROM UserTable WHERE UserID = @p0", uid));
                Assert.Null(Row(Get<ListView>(m, "listView1"), uid));
                // USE fails because the account's database is gone.
                Assert.Throws<SqlException>(() => Sql("USE pcsec" + uid));
            }
            finally
            {
                m.Close();
                Sql("DELETE FROM UserTable WHERE UserID = @p0 OR UserID = @p1", uid, other);
                SqlConnection.ClearAllPools();
            }
        }

        [Fact]
        public void LoginAsOpensTheServersLoginPageAndHelpOpensTheHelpPage()
        {
            if (NewProcess.Run(this)) return;   // its browser window: a process's first
            string email = Unique();
            long uid = NewUser(email);
            using (var k = Registry.CurrentUser.CreateSubKey(@"Software\Ralvavan\PCSecretary")) k.SetValue("ServerLocation", "http://localhost:7756/admin/");
            string record = Path.GetTempFileName();
            // The help page opener is expected to write the address it opens into this file, which
            // the test polls below.
            Environment.SetEnvironmentVariable("XDG_OPEN_RECORD", record);
            var m = ShowMain();
            try
            {
                Select(m, uid);
                string shown = null;
                var texts = Drive(m.browLoginClick, On<FormWebBrowser>(f =>
                {
                    // sUri holds the address the login window was given.
                    shown = Get<string>(f, "sUri");
                    // no browser engine here: the server's login page leads on to default.aspx
                    f.GetType().GetMethod("webBrowser1_Navigated", BindingFlags.NonPublic | BindingFlags.Instance)
                        .Invoke(f, new object[] { null, new WebBrowserNavigatedEventArgs(new Uri("http://localhost:7756/default.aspx")) });
                    f.Close();
                }));
                Assert.Equal("http://localhost:7756/login.aspx?EMail=" + Uri.EscapeDataString(email), shown);
                // One message box, naming the account's first and last name in quotes.
                Assert.Contains("'Ann Lee'", Assert.Single(texts));

                m.browHelpClick();
                var clock = Stopwatch.StartNew();
                while (File.ReadAllText(record) == "" && clock.ElapsedMilliseconds < 10000) System.Threading.Thread.Sleep(50);
                Assert.Equal("http://www.ralvavan.net/SQL_user_help.shtml", File.ReadAllText(record).Trim());
            }
            finally
            {
                m.Close();
                Sql("DELETE FROM UserTable WHERE UserID = @p0", uid);
                File.Delete(record);
            }
        }
    }
}
