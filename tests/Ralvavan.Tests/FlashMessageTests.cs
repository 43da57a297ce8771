using System;
using System.Diagnostics;
using System.Windows.Forms;
using RALVAVAN.Message;
using Xunit;

// Mono's WinForms is not safe with several threads pumping messages at once: the GUI tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Ralvavan.Tests
{
    // RALVAVAN.FlashMessage: the topmost notice hides itself after its time; a user close only hides it.
    public class FlashMessageTests
    {
        static bool PumpUntil(Func<bool> done, int ms)
        {
            var sw = Stopwatch.StartNew();
            while (!done() && sw.ElapsedMilliseconds < ms) { Application.DoEvents(); System.Threading.Thread.Sleep(20); }
            return done();
        }

        [Fact]
        public void ShowsTheWelcomeTopmostAndHidesAfterItsTime()
        {
            var m = new FlashMessage();
            m.Show("Hello,\nWelcome to RALVAVAN.", 300, 0.8);
            Assert.True(m.Visible);
            Assert.True(m.TopMost);
            Assert.Equal("RALVAVAN  Message", m.Text);
            Assert.Contains("Welcome to RALVAVAN.", ((RichTextBox)m.Controls[0]).Text);
            Assert.True(PumpUntil(() => !m.Visible, 5000));
            Assert.Equal("", ((RichTextBox)m.Controls[0]).Text);

            m.Show("again", 5000, 0.8);
            m.Close();
            Assert.False(m.Visible);
            Assert.False(m.IsDisposed);
            m.Dispose();
        }

        [Fact]
        public void StartingTheProgramShowsTheNotice()
        {
            var p = Process.Start(new ProcessStartInfo("mono", "\"" + typeof(FlashMessage).Assembly.Location + "\"") { UseShellExecute = false });
            try
            {
                Assert.True(PumpUntil(() => TrayTests.Xdotool("search --onlyvisible --name \"^RALVAVAN  Message$\"") != "", 10000));
                Assert.False(p.HasExited);
                // the notice hides itself after three seconds, and the program ends
                Assert.True(p.WaitForExit(10000));
            }
            finally { if (!p.HasExited) p.Kill(); }
        }
    }
}
