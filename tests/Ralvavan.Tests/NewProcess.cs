using System;
using System.Diagnostics;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Text;
using Xunit;

namespace Ralvavan.Tests
{
    // A test that needs a new process's state (a browser, the Remoting services a program registers once, the
    // tray's first load) runs in a test process of its own: mono Ralvavan.Tests.exe <class> <method>, in bin/
    // beside the programs (so Application.StartupPath is bin/, as for them).
    static class NewProcess
    {
        const string Current = "RALVAVAN_TEST_METHOD";

        // in the test runner: runs the calling test (or the named method of its class) in a new test process and
        // fails with what it printed when it failed there; in that process itself: false, and the test goes on
        public static bool Run(object test, [CallerMemberName] string method = null)
        {
            if (Environment.GetEnvironmentVariable(Current) == test.GetType().FullName + "." + method) return false;
            End(Start(test, method));
            return true;
        }

        // starts the named method of the test's class in a new test process
        public static Process Start(object test, string method)
        {
            var psi = new ProcessStartInfo("mono", "\"" + new Uri(typeof(NewProcess).Assembly.CodeBase).LocalPath + "\" " + test.GetType().FullName + " " + method)
            { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            psi.EnvironmentVariables[Current] = test.GetType().FullName + "." + method;
            var p = new Process { StartInfo = psi };
            var output = new StringBuilder();
            DataReceivedEventHandler read = (s, e) => { lock (output) output.AppendLine(e.Data); };
            p.OutputDataReceived += read;
            p.ErrorDataReceived += read;
            p.Start();
            p.BeginOutputReadLine();
            p.BeginErrorReadLine();
            outputs[p] = output;
            return p;
        }

        static readonly System.Collections.Generic.Dictionary<Process, StringBuilder> outputs = new System.Collections.Generic.Dictionary<Process, StringBuilder>();

        // waits for a started test process (two minutes at most), fails with its output when it failed, else gives it
        public static string End(Process p)
        {
            bool ended = p.WaitForExit(120000);
            if (!ended) p.Kill();
            p.WaitForExit();
            string output;
            lock (outputs[p]) output = outputs[p].ToString();
            Assert.True(ended && p.ExitCode == 0, (ended ? "" : "(ended after two minutes) ") + output);
            return output;
        }

        [STAThread]
        static void Main(string[] args)
        {
            Type type = typeof(NewProcess).Assembly.GetType(args[0]);
            try
            {
                type.GetMethod(args[1], BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static)
                    .Invoke(Activator.CreateInstance(type), null);
            }
            catch (TargetInvocationException e)
            {
                Console.Error.WriteLine(e.InnerException);
                Environment.Exit(1);
            }
            Environment.Exit(0);   // also when the test left a program's threads running
        }
    }
}
