// STAND-IN for the UltiDev Cassini web server's configuration API (a host program that is not on
// this machine). Only the members RALVAVAN calls. Registrations are kept in one text file
// (LocalApplicationData/Cassini/applications.txt, one tab-separated line per application); each
// application gets the next free port from 7756 and is addressed as http://localhost:<port>/.
using System;
using System.Collections.Generic;
using System.IO;

namespace CassiniConfiguration
{
    public class Metabase
    {
        internal static readonly string FilePath = Path.Combine(Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Cassini"), "applications.txt");

        // One list per process, shared by every loaded metabase and the static calls.
        static readonly List<ApplicationEntry> entries = new List<ApplicationEntry>();

        public static Metabase Load()
        {
            lock (entries)
            {
                entries.Clear();
                entries.AddRange(ReadFile());
            }
            return new Metabase();
        }

        internal static List<ApplicationEntry> ReadFile()
        {
            var list = new List<ApplicationEntry>();
            if (File.Exists(FilePath))
                foreach (string line in File.ReadAllLines(FilePath))
                {
                    string[] f = line.Split('\t');
                    if (f.Length == 7)
                        list.Add(new ApplicationEntry(new Guid(f[0]), f[1], f[2], f[3], int.Parse(f[4]), f[5], f[6] == "1"));
                }
            return list;
        }

        public void Save()
        {
            lock (entries)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath));
                var lines = new List<string>();
                foreach (ApplicationEntry e in entries)
                    lines.Add(string.Join("\t", new[] { e.Guid.ToString(), e.Name, e.Description, e.PhysicalPath,
                        e.Port.ToString(), e.FrameworkVersion, e.Running ? "1" : "0" }));
                File.WriteAllLines(FilePath, lines.ToArray());
            }
        }

        public ApplicationEntry FindApplication(Guid guid)
        {
            lock (entries)
                return entries.Find(e => e.Guid == guid);
        }

        /// <summary>Registers (or re-registers in place) an application; it runs at once when start is true.</summary>
        public static ApplicationEntry RegisterApplication(Guid guid, string name, string description, string physicalPath, string extra, bool start)
        {
            Metabase m = Load();
            lock (entries)
            {
                ApplicationEntry e = m.FindApplication(guid);
                if (e == null)
                {
                    int port = 7756;
                    while (entries.Exists(x => x.Port == port)) port++;
                    e = new ApplicationEntry(guid, name, description, physicalPath, port, "2.0", start);
                    entries.Add(e);
                }
                else
                {
                    e.Name = name; e.Description = description; e.PhysicalPath = physicalPath; e.Running = start;
                }
                m.Save();
                return e;
            }
        }

        public static void UnregisterApplication(Guid guid)
        {
            Metabase m = Load();
            lock (entries)
                entries.RemoveAll(e => e.Guid == guid);
            m.Save();
        }
    }

    public class ApplicationEntry
    {
        internal Guid Guid;
        internal string Name, Description, PhysicalPath;
        internal int Port;
        internal bool Running;

        internal ApplicationEntry(Guid guid, string name, string description, string physicalPath, int port, string version, bool running)
        {
            Guid = guid; Name = name; Description = description; PhysicalPath = physicalPath; Port = port;
            FrameworkVersion = version; Running = running;
        }

        /// <summary>Target ASP.NET version ("1.1" or "2.0"); kept by Metabase.Save().</summary>
        public string FrameworkVersion { get; set; }

        internal string Url { get { return "http://localhost:" + Port + "/"; } }

        public string GetFriendlyName() { return Name; }

        public bool IsRunning() { return Running; }
    }
}

namespace RegisterCassiniServer.UltiDevCassiniWebServices
{
    /// <summary>Stand-in for the web-service proxy of Cassini's configuration service; answers from the registrations file.</summary>
    public class CassiniConfigurationService
    {
        public CassiniConfigurationService()
        {
            Url = new Uri(CassiniConfiguration.Metabase.FilePath).AbsoluteUri;
        }

        public string Url { get; set; }

        /// <summary>The registered application's address, else "".</summary>
        public string GetApplicationUrl(Guid applicationGuid)
        {
            foreach (CassiniConfiguration.ApplicationEntry e in CassiniConfiguration.Metabase.ReadFile())
                if (e.Guid == applicationGuid)
                    return e.Url;
            return "";
        }
    }
}
