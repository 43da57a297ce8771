/*
 * Runs the tray program's main form inside this process and drives it through reflection on its
 * private fields and handlers. It checks the server list file, the registry location, the browser
 * page and the other programs the form starts. A background poller answers message boxes: it finds
 * open forms that have a msgbox_text field, invokes their Yes, No or Ok click handler and collects
 * each text for the asserts. Other programs are started through the run script with /bin/sh, found
 * and checked under /proc, and their windows are looked up and clicked with xdotool.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting.Channels;
using System.Threading;
using System.Windows.Forms;
using CassiniConfiguration;
using ObroNix;
using Ralvavan.Config;
using SystemTrayIcon;
using Xunit;

namespace Ralvavan.Tests
{
    // ObroNix.exe, the tray program "RALVAVAN Control Center", with its browser (ObroNixBrowser.dll) and
    // the licence-server stand-in. It kills the suite's processes by name: run alone, with the registry tests.
    // Each start of the tray program is a test process of its own (its first load, its one browser and its
    // Remoting services), in bin/ beside the programs it starts.
    [Collection("PCSecretary registry")]
    public class TrayTests
    {
        /// <summary>
        /// The same key as the library tests, which also belong to the PCSecretary registry
        /// collection.
        /// </summary>
        const string Key = @"Software\Ralvavan\PCSecretary";
        /// <summary>
        /// Two directory levels up from the program's assembly. The assembly sits in bin/, and Root
        /// holds both the run script and bin/.
        /// </summary>
        static readonly string Root = Path.GetDirectoryName(Path.GetDirectoryName(new Uri(typeof(Form_Main).Assembly.CodeBase).LocalPath));
        const BindingFlags Any = BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static;

        /// <summary>
        /// GetField returns null for an unknown name, so a misspelt field ends in a
        /// NullReferenceException here.
        /// </summary>
        static object Field(object o, string name) { return o.GetType().GetField(name, Any).GetValue(o); }

        /// <summary>
        /// The overload is chosen from each argument's GetType, so every argument must be non-null.
        /// </summary>
        static void Call(object o, string name, params object[] args) { o.GetType().GetMethod(name, Any, null, args.Select(a => a.GetType()).ToArray(), null).Invoke(o, args); }

        /// <summary>
        /// Runs this thread's message loop every 20 ms until done holds or ms have passed. It then
        /// tests done once more, so a condition met right at the deadline still counts.
        /// </summary>
        static bool Pump(Func<bool> done, int ms)
        {
            var sw = Stopwatch.StartNew();
            while (!done() && sw.ElapsedMilliseconds < ms) { Application.DoEvents(); Thread.Sleep(20); }
            return done();
        }

        // Answers each message box shown (on any thread) while run runs and until expect of them were shown:
        // answer(text) gives "Yes", "No" or "Ok".
        internal static List<string> Answering(Func<string, string> answer, Action run, int expect = 0)
        {
            // The poller writes texts while Pump reads it on this thread, so both sides lock it.
            // seen stops a box from being answered twice while its click is still queued.
            var texts = new List<string>();
            var seen = new HashSet<Form>();
            bool done = false;
            var poller = new Thread(() =>
            {
                while (!done)
                {
                    foreach (Form f in Application.OpenForms.Cast<Form>().ToArray())
                    {
                        var text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                        // Only forms that declare a msgbox_text field count as message boxes, and
                        // only once they are visible.
                        if (text == null || !f.Visible || !seen.Add(f)) continue;
                        string t = (string)text.GetValue(f);
                        lock (texts) texts.Add(t);
                        // The handler named by the answer plus Click (for example YesClick) runs
                        // through BeginInvoke on the thread that owns the box.
                        MethodInfo click = f.GetType().GetMethod(answer(t) + "Click", BindingFlags.NonPublic | BindingFlags.Instance);
                        f.BeginInvoke(new MethodInvoker(() => click.Invoke(f, new object[] { f, EventArgs.Empty })));
                    }
                    Thread.Sleep(100);
                }
            });
            poller.Start();
            // After run returns, this waits up to 10 s until expect boxes have been seen, since
            // boxes can appear later on other threads; with expect 0 it returns at once. The
            // poller is stopped and joined even when run throws.
            try { run(); Pump(() => { lock (texts) return texts.Count >= expect; }, 10000); }
            finally { done = true; poller.Join(); }
            return texts;
        }

        internal static List<string> Answering(Action run, int expect = 0) { return Answering(t => "Ok", run, expect); }

        // the server list file, with its current server and servers (url, nickname pairs); no servers: no file
        static void ServerList(string current, params string[] servers)
        {
            // The file is deleted first, so a call with no servers leaves no file at all. A null
            // current server is written as an empty attribute value.
            File.Delete(Form_Main.ServerListFileName);
            if (servers.Length == 0) return;
            Directory.CreateDirectory(Path.GetDirectoryName(Form_Main.ServerListFileName));
            string xml = "<ServerList CurrentServerName=\"x\" CurrentServerURL=\"" + current + "\">";
            for (int i = 0; i < servers.Length; i += 2) xml += "<Server URL=\"" + servers[i] + "\" Name=\"" + servers[i + 1] + "\"/>";
            File.WriteAllText(Form_Main.ServerListFileName, xml + "</ServerList>");
        }

        static string Saved() { return File.ReadAllText(Form_Main.ServerListFileName); }

        // a start of the tray program on this thread (Main's new Form_Main, shown as Application.Run shows it)
        static Form_Main Start(List<string> shown)
        {
            var f = new Form_Main();
            // Show plus one DoEvents runs the form's start-up. Its message boxes are answered Ok,
            // and their texts are added to shown for the caller.
            shown.AddRange(Answering(() => { f.Show(); Application.DoEvents(); }));
            return f;
        }

        static Form_browser Browser(Form_Main f) { return (Form_browser)Field(f, "form_browser"); }

        static string Page(Form_Main f) { return (string)Field(Browser(f), "currentURL"); }

        static ListViewItem Row(Form_Main f, string url)
        {
            // Rows are matched by the url kept in Tag; Single throws unless exactly one row
            // matches.
            return ((ListView)Field(f, "listView1")).Items.Cast<ListViewItem>().Single(i => (string)i.Tag == url);
        }

        static int Sh(string command)
        {
            // The command is placed inside single quotes. The whole trimmed output is parsed as a
            // number, so the command must print only a pid, or nothing, which gives 0.
            var p = Process.Start(new ProcessStartInfo("/bin/sh", "-c '" + command + "'") { UseShellExecute = false, RedirectStandardOutput = true });
            string pid = p.StandardOutput.ReadToEnd().Trim();
            p.WaitForExit();
            return pid == "" ? 0 : int.Parse(pid);
        }

        // starts a program as a user does (./run), not as a child of this process, and gives its process id
        static int RunProgram(string name)
        {
            // The shell runs the program in the background with its output discarded. echo $!
            // prints that job's pid, which must then show up among the processes with the
            // program's name.
            int pid = Sh(Root + "/run " + name + " >/dev/null 2>&1 & echo $!");
            Assert.True(Pump(() => Process.GetProcessesByName(name).Any(p => p.Id == pid), 20000), name + " did not start");
            return pid;
        }

        static bool Alive(int pid)
        {
            string stat = "/proc/" + pid + "/stat";
            // The state letter is the first field after the ')' that closes the command name. Z
            // marks an exited process that has not yet been reaped, and it counts as not alive. A
            // process that vanishes between the two reads raises IOException and counts as ended.
            try { return File.Exists(stat) && File.ReadAllText(stat).Split(')')[1].Trim()[0] != 'Z'; }
            catch (IOException) { return false; }
        }

        // ids of the processes whose command line holds the text
        static int[] Started(string text)
        {
            // Scans the numeric /proc entries. Processes that end during the scan are skipped, and
            // so are those that are no longer alive.
            return Directory.GetDirectories("/proc").Select(d => Path.GetFileName(d)).Where(n => n.All(char.IsDigit))
                .Where(n => { try { return File.ReadAllText("/proc/" + n + "/cmdline").Contains(text); } catch (IOException) { return false; } })
                .Select(int.Parse).Where(Alive).ToArray();
        }

        [Fact]
        public void StartShowsTheRefusedLicenceAndAsksForAServerAndQuitEndsTheSuite()
        {
            if (NewProcess.Run(this)) return;
            // With no list file the start has no server, so it asks for one.
            ServerList(null);
            // A running notebook, used to check that Quit ends it.
            int notebook = RunProgram("BelreTra");
            // Main runs on its own STA background thread, so its message loop keeps going while
            // this thread waits and answers boxes.
            var main = new Thread(() => typeof(Form_Main).GetMethod("Main", Any).Invoke(null, new object[] { new string[0] }));
            main.SetApartmentState(ApartmentState.STA);
            main.IsBackground = true;
            main.Start();
            Form_Main f = null;
            // Waits for Main's form to become visible, answering the single prompt the start
            // shows.
            var shown = Answering(() => Assert.True(Pump(() => (f = Application.OpenForms.OfType<Form_Main>().LastOrDefault()) != null && f.Visible, 20000)), 1);
            Assert.Contains("You have not select an RALVAVAN server", Assert.Single(shown));
            Assert.True(((Form)Field(f, "licenseform")).Visible);
            Assert.True(((NotifyIcon)Field(f, "notifyIcon1")).Visible);
            Assert.Equal("Online: RALVAVAN Fun Album", Row(f, "http://albums.example/").Text);
            var menu = (ToolStripMenuItem)Field(f, "quitToolStripMenuItem");
            // Item 1 of the tray menu shows the licence holder, which stays at the evaluation text
            // here.
            Assert.Equal("License to: [Evaluation]", menu.Owner.Items[1].Text);

            // Quit asks first; Yes ends the suite's processes and the program
            Assert.Contains("Do you still want to exit RALVAVAN?", Assert.Single(Answering(t => "No", () => f.Invoke(new MethodInvoker(menu.PerformClick)))));
            Assert.True(Alive(notebook) && main.IsAlive);
            // BeginInvoke does not wait for the handler. Main's thread ending shows that the
            // program quit, and the notebook process must then end as well.
            Answering(t => "Yes", () => { f.BeginInvoke(new MethodInvoker(menu.PerformClick)); Assert.True(main.Join(20000)); });
            Assert.True(Pump(() => !Alive(notebook), 10000));
        }

        [Fact]
        public void ServerListAddsConnectsRenamesAndRemovesAndTheNextStartReconnects()
        {
            // The two parts run one after the other in separate processes, sharing only the list
            // file and the registry; the second checks what the first saved.
            ServerList(null);
            NewProcess.Run(this, nameof(AddConnectAndRename));
            NewProcess.Run(this, nameof(NextStartReconnectsAndRemoves));
        }

        void AddConnectAndRename()
        {
            var shown = new List<string>();
            Form_Main f = Start(shown);
            var name = (TextBox)Field(f, "textBox_serverName");
            var url = (TextBox)Field(f, "textBox_serverURL");
            name.Text = "Office";
            url.Text = "http://office.example:8080/";
            // Add saves the entry, and the saved element puts Name before URL.
            Call(f, "button2_Click", f, EventArgs.Empty);
            Assert.Contains("<Server Name=\"Office\" URL=\"http://office.example:8080/\" />", Saved());

            // selecting connects: the registry, the browser, the file; a running notebook is closed with a notice
            int notebook = RunProgram("BelreTra");
            // Selecting the row connects: one notice is shown before the notebook is closed, and
            // admin/ is appended to the url for the registry and the browser.
            shown = Answering(() => Row(f, "http://office.example:8080/").Selected = true, 1);
            Assert.Contains("RALVAVAN Notebook will be closed", Assert.Single(shown));
            Assert.True(Pump(() => !Alive(notebook), 10000));
            Assert.Equal("http://office.example:8080/admin/", Registry2.GetValue(Key, "ServerLocation"));
            Assert.Equal("http://office.example:8080/admin/", Page(f));
            Assert.True(Browser(f).Visible);
            Assert.Contains("CurrentServerName=\"Office\" CurrentServerURL=\"http://office.example:8080/\"", Saved());

            // a nickname is renamed in place; an empty one is refused
            var edit = new LabelEditEventArgs(Row(f, "http://office.example:8080/").Index, "Work");
            Call(f, "listView1_AfterLabelEdit", f, edit);
            Assert.Contains("<Server Name=\"Work\" URL=\"http://office.example:8080/\" />", Saved());
            edit = new LabelEditEventArgs(edit.Item, "");
            Call(f, "listView1_AfterLabelEdit", f, edit);
            // An empty label cancels the edit, and the file keeps the name Work.
            Assert.True(edit.CancelEdit);
            Assert.Contains("Name=\"Work\"", Saved());

            Call(f, "button_done_Click", f, EventArgs.Empty);
            // Done only hides the form; the process keeps running.
            Assert.False(f.Visible);
        }

        void NextStartReconnectsAndRemoves()
        {
            // Cleared, so the checks below pass only if this start writes the location again from
            // the saved current server.
            Registry2.SetValue(Key, "ServerLocation", "");
            var shown = new List<string>();
            Form_Main f = Start(shown);
            // With a current server saved, the start shows no message box.
            Assert.Empty(shown);
            Assert.Equal("http://office.example:8080/admin/", Registry2.GetValue(Key, "ServerLocation"));
            Assert.Equal("http://office.example:8080/admin/", Page(f));

            Answering(() => Row(f, "http://office.example:8080/").Selected = true);
            // Remove acts on the selected row. The one row left is the online album entry, which
            // the first test shows even without a list file.
            Call(f, "button_RemoveServer_Click", f, EventArgs.Empty);
            Assert.DoesNotContain("<Server Name=\"Work\"", Saved());
            Assert.Single(((ListView)Field(f, "listView1")).Items);
        }

        [Fact]
        public void AddingAServerRefusesAnAddressWithoutHttpOrClosingSlashAndAOneLetterNickname()
        {
            if (NewProcess.Run(this)) return;
            ServerList(null);
            Form_Main f = Start(new List<string>());
            // Each case gives a name, a url and the single message expected. Every case is
            // refused, and no list file is written.
            foreach (var c in new[] { new[] { "Office", "office.example:8080/", "The server address is not a valid URL." },
                                      new[] { "Office", "http://office.example:8080", "Did you forget to end the adress (URL) with a \"/\"?" },
                                      new[] { "O", "http://office.example:8080/", "Please enter server name." } })
            {
                ((TextBox)Field(f, "textBox_serverName")).Text = c[0];
                ((TextBox)Field(f, "textBox_serverURL")).Text = c[1];
                Assert.Equal(c[2], Assert.Single(Answering(() => Call(f, "button2_Click", f, EventArgs.Empty), 1)));
                Assert.False(File.Exists(Form_Main.ServerListFileName));
            }
        }

        [Fact]
        public void LocalCassiniEntryConnectsToTheRegisteredApplicationElseLooksForRegisterCasini()
        {
            if (NewProcess.Run(this)) return;
            // An empty current server and one local entry on port 7756.
            ServerList("", "http://localhost:7756/", "Local");
            // With the application registered, selecting the entry connects to its admin/ page.
            CassiniRegister.register();
            var shown = new List<string>();
            Form_Main f = Start(shown);
            Answering(() => Row(f, "http://localhost:7756/").Selected = true);
            Assert.Equal("http://localhost:7756/admin/", Registry2.GetValue(Key, "ServerLocation"));
            Assert.Equal("http://localhost:7756/admin/", Page(f));

            CassiniRegister.unregister();
            // Once it is unregistered, Connect tries the first registration and reports that
            // RegisterCasini.exe is missing. The stored location is then the bare url, without
            // admin/.
            shown = Answering(() => Call(f, "button_connect_Click", f, EventArgs.Empty), 2);
            Assert.Equal(new[] { "Try to register RALVAVAN Server Application in Cassini server the 1st time.",
                "RegisterCasini.exe is missing. Failed to register RALVAVAN application in Cassini server." }, shown);
            Assert.Equal("http://localhost:7756/", Registry2.GetValue(Key, "ServerLocation"));
        }

        [Fact]
        public void TrayMenuStartsTheNotebookAndMenuAndBrowserShowEachWindow()
        {
            if (NewProcess.Run(this)) return;
            ServerList("http://office.example/", "http://office.example/", "Office");
            Form_Main f = Start(new List<string>());
            var b = Browser(f);
            // Tray menu items are looked up by name in the menu that owns the Quit item.
            Func<string, ToolStripItem> item = n => ((ToolStripMenuItem)Field(f, "quitToolStripMenuItem")).Owner.Items[n];

            // the notebook beside the program, in bin/, is the one started
            Registry2.SetValue(Key, "ClientLocation", Root + "/none/");
            item("toolStripMenuItem1_notebook").PerformClick();
            // Killed once the check passes, so the notebook does not outlive the test.
            Process.GetProcessById(StaysWithItsWindow("/bin/belretra.exe", "Ralvavan Notebook")).Kill();

            b.Hide();
            item("toolStripMenuItem1_browser").PerformClick();
            Assert.True(b.Visible);
            Assert.Equal("http://office.example/admin/", Page(f));

            f.Hide();
            item("loginToolStripMenuItem").PerformClick();
            Assert.True(f.Visible);
            // The toolbox item shows the browser's toolbox panel, and the browser's own server
            // button brings the server list form back.
            item("toolBoxToolStripMenuItem").PerformClick();
            Assert.True(b.toolboxPanel.Visible);
            f.Hide();
            ((ToolStripItem)Field(b, "toolStripButton_server")).PerformClick();     // the browser's Select server
            Assert.True(f.Visible);

            var licence = (CherryTomato_Server.MainForm)Field(f, "licenseform");
            licence.Hide();
            item("activateLicenseToolStripMenuItem").PerformClick();
            // Activating the licence shows the licence form with its timer running, while the
            // licence still checks as not valid.
            Assert.True(licence.Visible && licence.timer.Enabled);
            Assert.False(licence.isValidLicense());

            b.Hide();
            // A left double click on the tray icon shows the browser again.
            Call(f, "notifyIcon1_MouseDoubleClick", f, new MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0));
            Assert.True(b.Visible);
        }

        // the program started from <Root><program> (its command line) runs on a few seconds later, its window shown
        static int StaysWithItsWindow(string program, string window)
        {
            int[] started = null;
            // There must be exactly one process whose command line holds the path, and its window
            // must be visible under that exact title. It must still be alive 3 s later, so a
            // program that starts and exits at once fails.
            Assert.True(Pump(() => (started = Started(Root + program)).Length == 1, 10000), program + " was not started");
            Assert.True(Pump(() => Xdotool("search --onlyvisible --name \"^" + window + "$\"") != "", 20000), window + " was not shown");
            Thread.Sleep(3000);
            Assert.True(Alive(started[0]), program + " ended");
            return started[0];
        }

        internal static string Xdotool(string args)
        {
            var p = Process.Start(new ProcessStartInfo("xdotool", args) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true });
            // Standard output and error are returned together, and callers treat any non-empty
            // result as a match.
            string o = p.StandardOutput.ReadToEnd().Trim() + p.StandardError.ReadToEnd().Trim();
            p.WaitForExit();
            return o;
        }

        // The program started as a user starts it (Application.StartupPath is bin/), driven with the mouse.
        [Fact]
        public void BrowserSelectAccountStartsLocalAccountsAndQuitArgumentEndsTheProgram()
        {
            ServerList("http://office.example/", "http://office.example/", "Office");
            // The button's centre is measured in a separate process that shows the same window.
            // The last output line, "x y", is used as the mouse position relative to the browser
            // window.
            string account = NewProcess.End(NewProcess.Start(this, nameof(AccountButtonCenter))).Trim().Split('\n').Last();

            // A TCP Remoting client channel lets this process call the running program's popUp
            // service; finally unregisters it.
            int tray = RunProgram("ObroNix"), accounts = 0;
            var client = new System.Runtime.Remoting.Channels.Tcp.TcpClientChannel("tray-test", null);
            ChannelServices.RegisterChannel(client, false);
            try
            {
                // the browser is hidden once the start has reconnected (the list is shown); BelreTra's popUp call brings it forward
                Assert.True(Pump(() => Xdotool("search --onlyvisible --name \"^RALVAVAN Server List$\"") != "", 20000), "started");
                var popUp = (RalvavanRemoteInterface.ObroNixInterface)Activator.GetObject(typeof(RalvavanRemoteInterface.ObroNixInterface),
                    "tcp://localhost:" + RalvavanRemoteInterface.RemotingClass.BrowserRemotingPort + "/popUp");
                // Retried until the program's Remoting service accepts the call.
                Assert.True(Pump(() => { try { popUp.popUp(false); return true; } catch (Exception) { return false; } }, 20000), "popUp");
                string browser = null;
                Assert.True(Pump(() => (browser = Xdotool("search --onlyvisible --name ^RALVAVAN$")) != "", 10000), "browser window");

                // the licence form and the server list are moved out of the way first
                Xdotool("search --name \"^RALVAVAN (License|Server List)$\" windowmove %@ 3000 3000");
                // Moves to the button's offset within the browser window, waits half a second and
                // left-clicks.
                Xdotool("mousemove --window " + browser + " " + account + " sleep 0.5 click 1");
                accounts = StaysWithItsWindow("/bin/LocalRalvavanAccounts.exe", "RALVAVAN Local Accounts");

                // A second start with the quit argument must make the running program end.
                Sh(Root + "/run ObroNix quit >/dev/null 2>&1");
                Assert.True(Pump(() => !Alive(tray), 10000));
            }
            finally
            {
                ChannelServices.UnregisterChannel(client);
                // Kills whatever is still alive, even on failure. If the click step was not
                // reached, accounts stays 0, and Alive filters it out because /proc/0 does not
                // exist.
                foreach (int pid in new[] { tray, accounts }.Where(Alive)) Process.GetProcessById(pid).Kill();
            }
        }

        // Named mutexes are process-local under Mono: the second start is Main in a process that holds the mutex.
        // It only points to the tray icon: no form, so no licence check.
        [Fact]
        public void ASecondStartOnlyPointsToTheRunningOne()
        {
            if (NewProcess.Run(this)) return;
            bool created;
            // This process holds the program's mutex, so the Main started below finds it taken and
            // acts as a second start.
            using (new Mutex(true, "64884AA1-99E3-44b8-8F04-2B0C58E88D80", out created))
            {
                var main = new Thread(() => typeof(Form_Main).GetMethod("Main", Any).Invoke(null, new object[] { new string[0] }));
                main.SetApartmentState(ApartmentState.STA);
                // Main must show its one notice and return on its own within 20 s.
                var shown = Answering(() => { main.Start(); Assert.True(main.Join(20000)); }, 1);
                Assert.Contains("has been launched in the System Tray", Assert.Single(shown));
                Assert.DoesNotContain(Application.OpenForms.Cast<Form>(), f => f.GetType().FullName == "CherryTomato_Server.MainForm");
            }
        }

        // where the browser's Select account button is: the same window, in a process of its own
        void AccountButtonCenter()
        {
            // The form is shown so the toolstrip lays out and the button's Bounds are real. The
            // centre is printed to standard output for the parent process to read.
            var probe = new Form_browser();
            probe.Show();
            var r = ((ToolStripItem)Field(probe, "toolStripButton_account")).Bounds;
            Console.WriteLine((r.X + r.Width / 2) + " " + (r.Y + r.Height / 2));
        }
    }
}
