/*
 * Exercises the ObroNix browser window and the portfolio list control through their public members
 * and, by reflection, their private event handlers, reaching them the way a user's clicks, drops
 * and label edits would. The small helpers call non-public instance methods, read private string
 * fields, pump the WinForms message loop until a condition holds, make a new temp folder per test
 * and flatten a row's subitems. The browser test re-runs itself in a process of its own through
 * NewProcess. The portfolio tests build controls in the runner's process, write real files and
 * then check the disk, the clipboard, a trash folder and a log. Environment variables one test
 * sets stay set for the tests after it unless that test resets them.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using ObroNix;
using RalvavanRemoteInterface;
using Xunit;

namespace Ralvavan.Tests
{
    // ObroNix browser library: the browser window the tray program drives, and the portfolio list.
    public class ObroNixBrowserTests
    {
        /// <summary>
        /// Looks the method up by name alone, so an overloaded private name would make GetMethod
        /// throw; an exception raised inside the handler comes back wrapped in a
        /// TargetInvocationException.
        /// </summary>
        static object Call(object o, string name, params object[] args)
        {
            return o.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(o, args);
        }

        /// <summary>
        /// Fits only string fields: the cast fails on any other type, and a wrong name gives a null
        /// FieldInfo and a NullReferenceException.
        /// </summary>
        static string Field(object o, string name)
        {
            return (string)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);
        }

        /// <summary>
        /// Handles pending window messages between checks, every 20 ms, so that work needing this
        /// thread's message loop can finish while the test waits. The last check's result is
        /// returned, so a success that lands just at the limit still counts; with a condition that
        /// never holds and ms = 10000, it returns false after about 500 rounds.
        /// </summary>
        static bool PumpUntil(Func<bool> done, int ms)
        {
            var sw = Stopwatch.StartNew();
            while (!done() && sw.ElapsedMilliseconds < ms) { Application.DoEvents(); System.Threading.Thread.Sleep(20); }
            return done();
        }

        // a lower-case folder: the portfolio keeps lower-cased paths, and this file system keeps case
        static string TempDir()
        {
            // The "N" format gives 32 lower-case hex digits with no dashes, so the added name has
            // no capitals; each call makes a different folder, and nothing here deletes it
            // afterwards.
            string d = Path.Combine(Path.GetTempPath(), "obronix-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(d);
            return d;
        }

        static string[] Row(ListViewItem i)
        {
            // SubItems[0] is the item's own text, so the array starts with the row's name.
            return i.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text).ToArray();
        }

        [Fact]
        public void BrowserFollowsTheTrayCommands()
        {
            // In the runner, Run starts this test in a new process and returns true; inside that
            // process it returns false and the body below runs.
            if (NewProcess.Run(this)) return;
            var b = new Form_browser();
            // Each counter records how many times the browser raised that event; the toolbox
            // clicks below should raise each one exactly once.
            int accounts = 0, servers = 0;
            b.accountSelectClickEvent += () => accounts++;
            b.selectServerEvent += () => servers++;
            b.Show();

            b.ConnectToServer("http://localhost:7756/admin/");
            Assert.Equal("http://localhost:7756/admin/", Field(b, "currentURL"));
            b.updateServerName("http://localhost:7756/");
            Assert.Contains("http://localhost:7756/", b.Text);
            // The logout page is built from the address last given to ConnectToServer, so the
            // server name set just before does not change it.
            b.logOut();
            Assert.Equal("http://localhost:7756/admin/logout.aspx", Field(b, "currentURL"));
            b.ConnectToServer("http://albums.example/admin/");
            // A refresh keeps the current address rather than going back to an earlier one.
            b.RefreshWeb();
            Assert.Equal("http://albums.example/admin/", Field(b, "currentURL"));

            b.toolboxPanel.Show();
            // Clicks every item of the first control on the toolbox panel; the counts below
            // require exactly one of them to raise each event.
            foreach (ToolStripItem item in ((ToolStrip)b.toolboxPanel.Controls[0]).Items) item.PerformClick();
            Assert.Equal(1, accounts);
            Assert.Equal(1, servers);
            b.HideThumbnails();

            b.form4.Show();
            // The reminder form is stopped and hidden first, so it does not reappear while the
            // browser is closed and brought back.
            b.form4.stopNagging();
            b.form4.Visible = false;
            // Closing only hides the browser; it must stay undisposed, because the remote calls
            // below bring the same window forward again.
            b.Close();
            Assert.False(b.Visible);
            Assert.False(b.IsDisposed);

            // BelreTra's remote calls (from another thread, as from another process) bring it forward
            string at = "tcp://localhost:" + RemotingClass.BrowserRemotingPort + "/";
            // Activator.GetObject gives a proxy to the object the browser registered at that TCP
            // address. Running the call on another thread keeps this thread free to pump messages
            // while the call waits.
            var call = Task.Run(() => ((ObroNixInterface)Activator.GetObject(typeof(ObroNixInterface), at + "inquiry")).inquiry("type=254,localid=5,globalid=9"));
            Assert.True(PumpUntil(() => call.IsCompleted, 10000));
            // Wait rethrows, inside an AggregateException, any exception the remote call ended
            // with.
            call.Wait();
            Assert.True(b.Visible);
            // The inquiry text is appended as the query of default.aspx under the address last
            // passed to ConnectToServer.
            Assert.Equal("http://albums.example/admin/default.aspx?type=254,localid=5,globalid=9", Field(b, "currentURL"));
            b.Hide();
            // popUp(false) still shows the window, here hidden a moment before.
            call = Task.Run(() => ((ObroNixInterface)Activator.GetObject(typeof(ObroNixInterface), at + "popUp")).popUp(false));
            Assert.True(PumpUntil(() => call.IsCompleted, 10000));
            call.Wait();
            Assert.True(b.Visible);
        }

        [Fact]
        public void PortfolioShowsFilesFoldersAndLinksAndSortsByAHeader()
        {
            string d = TempDir();
            File.WriteAllText(Path.Combine(d, "b.txt"), "x");
            Directory.CreateDirectory(Path.Combine(d, "docs"));
            var t = new ThumbNailControl_2_SpawnOff();
            t.Show();

            // Add returns true for a file; a folder, added with Show, and a link with a title and
            // a date get rows of their own.
            Assert.True(t.Add(Path.Combine(d, "b.txt")));
            Assert.True(t.Show(Path.Combine(d, "docs")));
            Assert.True(t.Add("http://albums.example/page", "Album", new DateTime(2020, 1, 2)));
            // A second Add of the same file also returns true but adds no row, which is why the
            // count stays at three.
            Assert.True(t.Add(Path.Combine(d, "b.txt")));
            Assert.Equal(3, t.listView1.Items.Count);
            var file = t.listView1.Items.Cast<ListViewItem>().Single(i => i.Text == "b.txt");
            DateTime w = File.GetLastWriteTime(Path.Combine(d, "b.txt"));
            // Columns: name, accessed date (today for a new row), full path, last write date and
            // time, extension and size; a one-byte file shows as 1 KB.
            Assert.Equal(new[] { "b.txt", DateTime.Now.ToShortDateString(), Path.Combine(d, "b.txt"), w.ToShortDateString() + " " + w.ToShortTimeString(), ".txt", "1 KB" }, Row(file));
            // The type column of a folder reads "folder" in place of an extension.
            Assert.Equal("folder", t.listView1.Items.Cast<ListViewItem>().Single(i => i.Text == "docs").SubItems[4].Text);
            // The link was added in lower case, yet Contains finds it under an upper-case scheme.
            Assert.True(t.Contains("HTTP://albums.example/page"));

            // opens sorted by Accessed, newest first; a click on that header reverses it, a second click again
            Assert.Equal("Album", t.listView1.Items[2].Text);
            Call(t, "listView1_ColumnClick", t, new ColumnClickEventArgs(1));
            Assert.Equal("Album", t.listView1.Items[0].Text);
            Call(t, "listView1_ColumnClick", t, new ColumnClickEventArgs(1));
            Assert.Equal("Album", t.listView1.Items[2].Text);
            // A click on the name header sorts by name ascending, which here puts the link first.
            Call(t, "listView1_ColumnClick", t, new ColumnClickEventArgs(0));
            Assert.Equal(new[] { "Album", "b.txt", "docs" }, t.listView1.Items.Cast<ListViewItem>().Select(i => i.Text));

            t.listView1.Items[0].Selected = true;
            // SelectedItems gives the selected rows' targets, here the link's address rather than
            // its title.
            Assert.Equal(new[] { "http://albums.example/page" }, t.SelectedItems().Cast<string>());
            // Clear both empties the list and forgets its entries, so Contains no longer finds a
            // file added earlier.
            t.Clear();
            Assert.Empty(t.listView1.Items);
            Assert.False(t.Contains(Path.Combine(d, "b.txt")));
            t.Dispose();
        }

        /// <summary>
        /// Builds the two formats a browser offers for a dragged link: a FileGroupDescriptorW
        /// stream whose one entry's file name is the title, and a UniformResourceLocator stream
        /// holding the address as UTF-8 ending in a NUL. The title is written as UTF-16 at its
        /// fixed place in the zero-filled buffer, so it ends at the first zero character after it.
        /// </summary>
        static DataObject LinkDrop(string title, string url)
        {
            var fgd = new byte[4 + 592];
            fgd[0] = 1;
            Encoding.Unicode.GetBytes(title).CopyTo(fgd, 4 + 72);
            var d = new DataObject();
            d.SetData("FileGroupDescriptorW", new MemoryStream(fgd));
            d.SetData("UniformResourceLocator", new MemoryStream(Encoding.UTF8.GetBytes(url + "\0")));
            return d;
        }

        [Fact]
        public void DroppedFilesTextLinksAndNotesBecomeRows()
        {
            string d = TempDir();
            File.WriteAllText(Path.Combine(d, "a.txt"), "a");
            File.WriteAllText(Path.Combine(d, "c.txt"), "c");
            // Creates a real .lnk file through the Windows Script Host shell object, pointing at
            // a.txt.
            var lnk = (IWshRuntimeLibrary.IWshShortcut)new IWshRuntimeLibrary.WshShellClass().CreateShortcut(Path.Combine(d, "to a.lnk"));
            lnk.TargetPath = Path.Combine(d, "a.txt");
            lnk.Save();
            var t = new ThumbNailControl_2_SpawnOff();

            // a shortcut outside Notes stands for its target, and the files after it are still added
            Call(t, "doDragDrop", new DataObject(DataFormats.FileDrop, new[] { Path.Combine(d, "to a.lnk"), Path.Combine(d, "c.txt") }));
            Assert.True(t.Contains(Path.Combine(d, "a.txt")));
            Assert.True(t.Contains(Path.Combine(d, "c.txt")));
            // Dropped plain text that is an address becomes a row named by that text.
            Call(t, "doDragDrop", new DataObject(DataFormats.Text, "http://news.example/my_page"));
            // The dropped link's row is named by its title without the .url ending, and its Tag
            // keeps the address.
            Call(t, "doDragDrop", LinkDrop("Weather.url", "http://weather.example/"));
            // Sorted here because the list's own order depends on its sort column.
            Assert.Equal(new[] { "a.txt", "c.txt", "http://news.example/my_page", "Weather" }, t.listView1.Items.Cast<ListViewItem>().Select(i => i.Text).OrderBy(x => x));
            Assert.Equal("http://weather.example/", t.listView1.Items.Cast<ListViewItem>().Single(i => i.Text == "Weather").Tag);

            // a dropped BelreTra note gets its shortcut under Notes, named by the note's title
            string notes = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "/Ralvavan Saved Files/Notes/";
            Directory.CreateDirectory(notes);
            // Removes a shortcut left by an earlier run; File.Delete does not throw when the file
            // is missing.
            File.Delete(notes + "Tax_ 2020 .Lnk");
            // The text's parts are split at "[_|_]": program path, note argument, title and icon
            // address. In the shortcut's file name the title's ':' becomes '_' and its '?' becomes
            // a space.
            Call(t, "doDragDrop", new DataObject(DataFormats.Text, @"C:\Program Files\ralvavan\Album Client\belretra.exe[_|_]noteid=7[_|_]Tax: 2020?[_|_]http://s/icon.gif"));
            // The shortcut's path keeps the part after the drive and program folder, with the
            // program's file name spelled as shown.
            Assert.Equal(@"\ralvavan\Album Client\BelreTra.exe", new ShellShortcut_2(notes + "Tax_ 2020 .Lnk").Path);
            // Five rows: the four from the earlier drops plus the note.
            Assert.Equal(5, t.listView1.Items.Count);
            Assert.True(t.Contains(Environment.GetFolderPath(Environment.SpecialFolder.Personal) + @"\Ralvavan Saved Files\Notes\Tax_ 2020 .Lnk"));
            t.Dispose();
        }

        /// <summary>
        /// Leaves only the named row selected and returns it; with no row of that name,
        /// SelectedItems[0] throws.
        /// </summary>
        static ListViewItem Select(ThumbNailControl_2_SpawnOff t, string name)
        {
            foreach (ListViewItem i in t.listView1.Items) i.Selected = i.Text == name;
            return t.listView1.SelectedItems[0];
        }

        [Fact]
        public void RowsRenameOpenAndDeleteTheirFiles()
        {
            string d = TempDir();
            File.WriteAllText(Path.Combine(d, "old.txt"), "o");
            File.WriteAllText(Path.Combine(d, "open.txt"), "p");
            string log = Path.Combine(d, "explorer.log");
            // Process environment variables are inherited by the programs the control starts:
            // EXPLORER_LOG names the file the test reads the explorer.exe arguments back from, and
            // XDG_DATA_HOME puts the freedesktop trash (Trash/files and Trash/info) inside the
            // temp folder.
            Environment.SetEnvironmentVariable("EXPLORER_LOG", log);
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(d, "share"));
            var t = new ThumbNailControl_2_SpawnOff();
            t.Show();
            t.Add(Path.Combine(d, "old.txt"));
            t.Add(Path.Combine(d, "open.txt"));
            t.Add("http://albums.example/");

            // renaming a row renames the file; the entry stays findable under its new name
            Call(t, "listView1_AfterLabelEdit", t, new LabelEditEventArgs(Select(t, "old.txt").Index, "New.txt"));
            Assert.True(File.Exists(Path.Combine(d, "New.txt")));
            Assert.False(File.Exists(Path.Combine(d, "old.txt")));
            // The entry is found under the new name, with a backslash path.
            Assert.True(t.Contains(d + @"\New.txt"));
            // deleting it from the list forgets it, so it can be added again
            Call(t, "fromRALVAVANToolStripMenuItem_Click_1", t, EventArgs.Empty);
            Assert.False(t.Contains(d + @"\New.txt"));
            t.Add(d + @"\New.txt");
            Assert.Equal(3, t.listView1.Items.Count);
            // a rename that the disk refuses (a folder has that name) leaves the row on its file
            Directory.CreateDirectory(Path.Combine(d, "taken.txt"));
            // A folder already named taken.txt makes the rename fail; refused collects the message
            // texts shown meanwhile, and exactly one is expected.
            var refused = TrayTests.Answering(() => Call(t, "listView1_AfterLabelEdit", t, new LabelEditEventArgs(Select(t, "open.txt").Index, "taken.txt")), 1);
            Assert.Equal("Unable to rename file open.txt to taken.txt", Assert.Single(refused));
            // The failed rename leaves the row's Tag on the original path.
            Assert.Equal(Path.Combine(d, "open.txt"), Select(t, "open.txt").Tag);

            // Open and "open the containing folder" go through explorer.exe
            Select(t, "open.txt");
            // Two rows selected: Open starts explorer.exe once for each, giving two of the three
            // log lines.
            t.listView1.Items.Cast<ListViewItem>().Single(i => i.Text == "http://albums.example/").Selected = true;
            Call(t, "openToolStripMenuItem_Click_1", t, EventArgs.Empty);
            Select(t, "open.txt");
            // "Open the containing folder" passes "/select," and the path, the third line.
            Call(t, "openTheContainningFolderToolStripMenuItem_Click_1", t, EventArgs.Empty);
            // The starts run as separate processes and may finish in any order, hence the wait for
            // three lines and the sorted comparison.
            Assert.True(PumpUntil(() => File.Exists(log) && File.ReadAllLines(log).Length == 3, 10000));
            Assert.Equal(new[] { "/select," + Path.Combine(d, "open.txt"), Path.Combine(d, "open.txt"), "http://albums.example/" },
                File.ReadAllLines(log).OrderBy(x => x));

            // deleting the original moves it to the trash and drops its row
            Select(t, "open.txt");
            // The original goes to the trash: its content under Trash/files, and a .trashinfo
            // under Trash/info recording where it was.
            Call(t, "originalsToolStripMenuItem_Click_1", t, EventArgs.Empty);
            Assert.False(File.Exists(Path.Combine(d, "open.txt")));
            Assert.Equal("p", File.ReadAllText(Path.Combine(d, "share/Trash/files/open.txt")));
            Assert.Contains("Path=" + Path.Combine(d, "open.txt"), File.ReadAllText(Path.Combine(d, "share/Trash/info/open.txt.trashinfo")));
            Assert.False(t.Contains(Path.Combine(d, "open.txt")));
            // Two rows remain: the renamed file and the link.
            Assert.Equal(2, t.listView1.Items.Count);
            t.Dispose();
            Environment.SetEnvironmentVariable("EXPLORER_LOG", null);     // later tests and the programs they start: the usual places
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", null);
        }

        [Fact]
        public void CopyCutPasteAndTheMailPreview()
        {
            string d = TempDir();
            File.WriteAllText(Path.Combine(d, "a.txt"), "a");
            File.WriteAllText(Path.Combine(d, "mail.msg"), "m");
            // Both text files are written as UTF-16; the saved mail's header and body come from
            // mail_.txt and mail.txt beside mail.msg.
            File.WriteAllText(Path.Combine(d, "mail_.txt"), "From: ann@example.com", Encoding.Unicode);
            File.WriteAllText(Path.Combine(d, "mail.txt"), "See you at noon.", Encoding.Unicode);
            var t = new ThumbNailControl_2_SpawnOff();
            var other = new ThumbNailControl_2_SpawnOff();
            t.Show();
            other.Show();
            t.Add(Path.Combine(d, "a.txt"));
            t.Add("http://albums.example/");
            t.Add(Path.Combine(d, "mail.msg"));

            // hovering a saved mail shows its header and body; leaving the list hides them
            Call(t, "listView1_ItemMouseHover", t, new ListViewItemMouseHoverEventArgs(Select(t, "mail.msg")));
            // The preview is the form kept in the private outlookTips field.
            var preview = (Form)t.GetType().GetField("outlookTips", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(t);
            Assert.True(preview.Visible);
            // Its controls hold the body first and the header second.
            Assert.Equal(new[] { "See you at noon.", "From: ann@example.com" }, preview.Controls.Cast<Control>().Select(c => c.Text));
            Call(t, "listView1_MouseLeave", t, EventArgs.Empty);
            Assert.False(preview.Visible);

            // copy a file and paste it into another list; cut a link: it leaves this list for the other
            Select(t, "a.txt");
            // Copy goes through the system clipboard, which the other list's paste then reads.
            Call(t, "copyToolStripMenuItem_Click", t, EventArgs.Empty);
            Call(other, "pasteToolStripMenuItem_Click_1", other, EventArgs.Empty);
            Assert.True(other.Contains(Path.Combine(d, "a.txt")));
            Select(t, "http://albums.example/");
            // Cut drops the link from this list at once, before any paste.
            Call(t, "cutToolStripMenuItem_Click", t, EventArgs.Empty);
            Assert.False(t.Contains("http://albums.example/"));
            Call(other, "pasteToolStripMenuItem_Click_1", other, EventArgs.Empty);
            Assert.True(other.Contains("http://albums.example/"));
            // This list keeps a.txt and mail.msg.
            Assert.Equal(2, t.listView1.Items.Count);
            // clipboard HTML: a header with the markup's byte offsets, then the markup, as other programs give it too
            string html = (string)Clipboard.GetData(DataFormats.Html);
            // The offset is the ten digits after "StartHTML:" and counts bytes from the start of
            // the clipboard text.
            int start = int.Parse(html.Split(new[] { "StartHTML:" }, StringSplitOptions.None)[1].Substring(0, 10));
            Assert.StartsWith("<html>", html.Substring(start));
            // Both addresses have the same length, so the header's byte offsets still hold after
            // the swap, and the edited HTML pastes as a new link.
            Clipboard.SetData(DataFormats.Html, html.Replace("http://albums.example/", "http://photos.example/"));
            Call(other, "pasteToolStripMenuItem_Click_1", other, EventArgs.Empty);
            Assert.True(other.Contains("http://photos.example/"));
            t.Dispose();
            other.Dispose();
        }
    }
}
