/*
 * Drives the BelreTra notebook's Form1 from test code, using reflection and WinForms message
 * pumping. Each test sets ServerLocation or NoteLocation under the PCSecretary key and opens a
 * window on a note. It then checks one of four things: the URL field the window builds, the files
 * it saves, the Remoting calls it makes, or the message boxes it shows. Pump keeps the message
 * loop turning until a condition holds, Answering closes dialogs while a step runs, and Field
 * reads private fields by name. Tests that start Program.Main or register Remoting channels go
 * through NewProcess, and some tests hand named private methods to NewProcess.Run one after
 * another as separate steps.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Tcp;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using BelreTra;
using CassiniConfiguration;
using RalvavanRemoteInterface;
using Ralvavan.Config;
using Xunit;

namespace Ralvavan.Tests
{
    // BelreTra.exe, the Ralvavan Notebook, with RalvavanRemoteInterface.dll. A Form1 registers the notebook's
    // Remoting services, once in a process: each test's notebook is a test process of its own.
    [Collection("PCSecretary registry")]
    public class BelreTraTests
    {
        /// <summary>
        /// The HKCU registry path that both these tests and the notebook use for ServerLocation and
        /// NoteLocation.
        /// </summary>
        const string Key = @"Software\Ralvavan\PCSecretary";

        /// <summary>
        /// Polls done and runs Application.DoEvents between polls, so timers and Invoke calls on
        /// this thread still fire. It returns done's value after the loop, so a condition met right
        /// at the deadline still passes; with ms = 10000 and 20 ms sleeps, that is at most about
        /// 500 polls.
        /// </summary>
        static bool Pump(Func<bool> done, int ms)
        {
            var sw = System.Diagnostics.Stopwatch.StartNew();
            while (!done() && sw.ElapsedMilliseconds < ms) { Application.DoEvents(); Thread.Sleep(20); }
            return done();
        }

        static object Field(object o, string name)
        {
            // Searches only the object's runtime type, for private instance or static fields. A
            // field that is inherited or misnamed makes GetField return null, and the GetValue
            // call then throws NullReferenceException.
            return o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static).GetValue(o);
        }

        // runs a step on this thread and closes each message box it shows; gives their texts
        static List<string> Answering(Action step)
        {
            var texts = new List<string>();
            // A WinForms timer ticks on this thread's message loop, so it only runs while step is
            // pumping messages, as a modal message box does.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                // A message box shows up as an open form whose type is named MessageBoxForm.
                // ToList copies the list first because Close changes Application.OpenForms while
                // the loop runs.
                foreach (Form f in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                {
                    // Joins every private string field of the box, so the caption and the message
                    // land in one entry; the tests check it with Contains.
                    texts.Add(string.Join(" ", f.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance)
                        .Where(x => x.FieldType == typeof(string)).Select(x => x.GetValue(f))));
                    f.Close();
                }
            };
            timer.Start();
            // The timer is stopped even if step throws, so no stray tick closes a later test's
            // boxes.
            try { step(); } finally { timer.Stop(); timer.Dispose(); }
            return texts;
        }

        // Program.Main(args) on its own UI thread, as a start of BelreTra
        static Thread StartMain(params string[] args)
        {
            // Program is not public, so Main is found by name in Form1's assembly and invoked with
            // the args array as its single parameter.
            MethodInfo main = typeof(Form1).Assembly.GetType("BelreTra.Program").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            var t = new Thread(() => main.Invoke(null, new object[] { args }));
            // WinForms needs a single-threaded apartment on its UI thread. Making the thread a
            // background thread keeps a hung window from holding the test process open.
            t.SetApartmentState(ApartmentState.STA);
            t.IsBackground = true;
            t.Start();
            return t;
        }

        // the notebook's window on a note of the server (the ServerLocation it reads at its load)
        static Form1 OpenNote(string noteId, string server = "http://localhost/ralvavan/")
        {
            // Written before the form is created, because the form reads ServerLocation when it
            // loads.
            Registry2.SetValue(Key, "ServerLocation", server);
            var f = new Form1();
            f.setNoteID(noteId);
            f.Show();
            // One pass of the message loop lets the form's load and navigation work run before the
            // caller reads its fields.
            Application.DoEvents();
            return f;
        }

        [Fact]
        public void StartNavigatesToTheNotePageAndClosingEndsTheProgram()
        {
            // When NewProcess.Run returns true the test returns at once. The body below runs only
            // on the false side, which the class comment places in a process of its own.
            if (NewProcess.Run(this)) return;
            Registry2.SetValue(Key, "ServerLocation", "http://localhost/ralvavan/");
            Thread t = StartMain("noteid=5");
            Form1 f = null;
            // Main builds its window on its own thread, so the test waits up to 10 s for a visible
            // Form1 to appear in OpenForms.
            Assert.True(Pump(() => (f = Application.OpenForms.OfType<Form1>().FirstOrDefault(x => x.Visible)) != null, 10000));
            Assert.Equal("http://localhost/ralvavan/notes.aspx?noteid=5", Field(f, "myUrl_"));
            // The form belongs to Main's thread, so both the click and Close go through Invoke.
            f.Invoke(new MethodInvoker(() => ((Button)Field(f, "button1")).PerformClick()));
            f.Invoke(new MethodInvoker(f.Close));
            // Closing the window must let Main return, and a successful Join on its thread shows
            // that it did.
            Assert.True(Pump(() => t.Join(0), 10000));
        }

        // Named mutexes are process-local under Mono: the second start is Program.Main in a process that holds
        // the mutex; the first window is another process's.
        [Fact]
        public void ASecondStartHandsItsNoteToTheFirstWindow()
        {
            // The first window runs in a separate process, and finally ends that process whatever
            // the outcome.
            var first = NewProcess.Start(this, nameof(FirstWindowGetsTheNote));
            try
            {
                // Waits until Xdotool finds a visible window titled exactly "Ralvavan Notebook",
                // so the second start only runs once the first window is up.
                Assert.True(Pump(() => TrayTests.Xdotool("search --onlyvisible --name \"^Ralvavan Notebook$\"") != "", 20000));
                NewProcess.Run(this, nameof(SecondStart));
            }
            finally { NewProcess.End(first); }
        }

        void FirstWindowGetsTheNote()
        {
            Form1 first = OpenNote("noteid=1");
            // Passes only when the second start's noteid=7 replaces this window's noteid=1 URL
            // within 30 s.
            Assert.True(Pump(() => (string)Field(first, "myUrl_") == "http://localhost/ralvavan/notes.aspx?noteid=7", 30000));
        }

        void SecondStart()
        {
            Registry2.SetValue(Key, "ServerLocation", "http://localhost/ralvavan/");
            bool created;
            // Holding the named mutex makes this Main act as a second start, which hands noteid=7
            // to the first window; its thread must end within 15 s.
            using (var mutex = new Mutex(true, "935C7FF0-AD21-4D90-919D-C873C69BB606", out created))
                Assert.True(StartMain("noteid=7").Join(15000));
        }

        [Fact]
        public void SaveNoteStaysInTheNoteLocationAndReadNoteGivesItBack()
        {
            // Each step runs in its own process, so the step that saves a location does not start
            // with state from the step that deleted it.
            NewProcess.Run(this, nameof(ADefaultLocationIsSetWhenNoneIsSaved));
            NewProcess.Run(this, nameof(ASavedLocationIsKeptAndNotesStayInIt));
        }

        void ADefaultLocationIsSetWhenNoneIsSaved()
        {
            // Passing false to DeleteValue means no exception is thrown when NoteLocation is
            // already absent.
            using (var k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Key)) k.DeleteValue("NoteLocation", false);
            // Only the end of the default path is fixed; its beginning depends on the machine.
            Assert.EndsWith(@"\Ralvavan Saved Files\Notes\", OpenNote("").readNoteLocation());
        }

        // a location saved without a closing separator
        void ASavedLocationIsKeptAndNotesStayInIt()
        {
            // The GUID suffix gives a folder that no earlier run has used.
            string notes = Path.Combine(Path.GetTempPath(), "ralvavan-notes" + Guid.NewGuid().ToString("N"));
            Registry2.SetValue(Key, "NoteLocation", notes);
            Form1 f = OpenNote("");
            Assert.Equal(notes, f.readNoteLocation());
            f.SaveNote("n1.htm", "<p>note</p>");
            Assert.Equal("<p>note</p>", File.ReadAllText(Path.Combine(notes, "n1.htm")));
            Assert.Equal("<p>note</p>", f.ReadNote("n1.htm"));

            // The name ..\n2.htm points at the temp folder, outside the note location, so SaveNote
            // must show exactly one box and write no file there.
            var shown = Answering(() => f.SaveNote(@"..\n2.htm", "x"));
            Assert.Contains("is not inside the note location", Assert.Single(shown));
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "n2.htm")));
            // A name that leads out of the note location reads back as an empty string.
            Assert.Equal("", f.ReadNote(@"..\n1.htm"));
            f.Close();
        }

        [Fact]
        public void OpenObjectStartsTheDecryptedCommandOnlyForItsId()
        {
            if (NewProcess.Run(this)) return;
            // The marker is deleted first, so only this run's command can create it.
            string mark = Path.Combine(Path.GetTempPath(), "ralvavan-openobject");
            File.Delete(mark);
            byte[] message;
            using (Aes aes = Aes.Create())
            {
                // Uses the same key as the client's encryption; Aes.Create picks a fresh random
                // IV.
                aes.Key = Ralvavan.Security.Client.Encryption.Key;
                // The plain text is a command, an argument and an id, separated by |. The two
                // calls below expect the command to run only when OpenObject's second argument is
                // 42.
                byte[] plain = Encoding.UTF8.GetBytes("touch|" + mark + "|42");
                // The message is the 16-byte AES IV followed by the ciphertext, and it is passed
                // as Base64.
                message = aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray();
            }
            Form1 f = OpenNote("");
            f.OpenObject(Convert.ToBase64String(message), 41);
            // Half a second without pumping is the window in which a command started with the
            // wrong id would have created the file.
            Thread.Sleep(500);
            Assert.False(File.Exists(mark));
            f.OpenObject(Convert.ToBase64String(message), 42);
            Assert.True(Pump(() => File.Exists(mark), 5000));
            f.Close();
        }

        [Fact]
        public void ScreenCaptureSavesAnImageInTheNoteLocation()
        {
            if (NewProcess.Run(this)) return;
            Form1 f = OpenNote("");
            // GetFullPath makes the count and the newest-file lookup work on one absolute folder.
            string notes = Path.GetFullPath(f.readNoteLocation());
            // Created first so that GetFiles does not throw when the location does not exist yet.
            Directory.CreateDirectory(notes);
            int before = Directory.GetFiles(notes, "*.png").Length;
            f.ScreenCapture();
            string[] after = Directory.GetFiles(notes, "*.png");
            Assert.Equal(before + 1, after.Length);
            // The newest .png by write time is taken to be the capture.
            using (var img = new System.Drawing.Bitmap(after.OrderBy(File.GetLastWriteTime).Last()))
            {
                // Form.Width includes the frame, so an equal width shows that the whole window was
                // captured.
                Assert.Equal(f.Width, img.Width);
                // the Refresh button as the screen shows it: its face and its text, not the form's plain background
                var button = (Button)Field(f, "button1");
                // Converts the button's rectangle to screen coordinates, then shifts it by the
                // form's top-left corner so it indexes into the image.
                var r = button.RectangleToScreen(button.ClientRectangle);
                r.Offset(-f.Left, -f.Top);
                var colours = new HashSet<System.Drawing.Color>();
                for (int x = r.Left; x < r.Right; x++)
                    for (int y = r.Top; y < r.Bottom; y++) colours.Add(img.GetPixel(x, y));
                // Needs more than one colour and at least one that differs from BackColor, so a
                // blank or background-only area fails; the failure message lists the colours seen.
                Assert.True(colours.Count > 1 && colours.Any(c => c.ToArgb() != f.BackColor.ToArgb()), string.Join(" ", colours));
            }
        }

        /// <summary>
        /// Stands in for the browser's Remoting service. Each registered URI gets its own
        /// singleton, so Calls is static to collect the calls from both.
        /// </summary>
        class Browser : MarshalByRefObject, ObroNixInterface
        {
            public static List<string> Calls = new List<string>();
            public void popUp(bool flag) { Calls.Add("popUp " + flag); }
            public void inquiry(string item) { Calls.Add(item); }
        }

        [Fact]
        public void NoteCallsReachTheBrowser()
        {
            if (NewProcess.Run(this)) return;
            // Listens on RemotingClass's browser port, so the notebook's Remoting calls reach this
            // process.
            var chan = new TcpChannel(new Hashtable { { "name", "browser" }, { "port", RemotingClass.BrowserRemotingPort } }, null, null);
            ChannelServices.RegisterChannel(chan, false);
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(Browser), "inquiry", WellKnownObjectMode.Singleton);
            RemotingConfiguration.RegisterWellKnownServiceType(typeof(Browser), "popUp", WellKnownObjectMode.Singleton);
            Form1 f = OpenNote("noteid=3");
            // Local id 3 and global id 99 become the inquiry string
            // type=254,localid=3,globalid=99.
            f.BelreTra("3", "99");
            f.popupObroNix();
            Assert.Equal(new[] { "type=254,localid=3,globalid=99", "popUp False" }, Browser.Calls);
            // An empty local id shows a box and sends nothing, so the call count stays at two.
            Assert.Contains("This note has not yet been saved in any Magic Folders.", Assert.Single(Answering(() => f.BelreTra("", "99"))));
            Assert.Equal(2, Browser.Calls.Count);
        }

        [Fact]
        public void ACassiniServerLocationGoesThroughTheCassiniChecks()
        {
            // Each step runs in its own process: one starts with no Cassini registration, the
            // other with a registration set to another framework version.
            NewProcess.Run(this, nameof(ARegistrationIsMadeWhenMissing));
            NewProcess.Run(this, nameof(AnotherFrameworkVersionIsNamed));
        }

        void ARegistrationIsMadeWhenMissing()
        {
            // Removing the registration means that opening a localhost:7756 location has to
            // register it again.
            CassiniRegister.unregister();
            Form1 f = OpenNote("noteid=5", "http://localhost:7756/admin/");
            Assert.True(CassiniRegister.isRalvavanRegistered());
            // The Cassini address forms the URL the same way any other server does.
            Assert.Equal("http://localhost:7756/admin/notes.aspx?noteid=5", Field(f, "myUrl_"));
        }

        void AnotherFrameworkVersionIsNamed()
        {
            CassiniRegister.register();
            // Setting 1.1 against the running 2.0 brings up the box; finally restores 2.0 for the
            // tests that follow.
            CassiniRegister.DotNet_Framework_version = "1.1";
            try { Assert.Contains("currently running on .NET 2.0", Assert.Single(Answering(() => OpenNote("noteid=5", "http://localhost:7756/admin/")))); }
            finally { CassiniRegister.DotNet_Framework_version = "2.0"; }
        }
    }
}
