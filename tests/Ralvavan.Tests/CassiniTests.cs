/*
 * Runs RegisterCasini's Main and the CassiniRegister library in this process against Cassini's
 * applications file under LocalApplicationData. The tests check the ServerLocation that each run
 * writes and the folder it records. RunRegisterCasini clears ServerLocation and resets the static
 * root before each Main call, so every call starts the way a fresh program would. The collection
 * definition keeps every class that touches the PCSecretary key running one at a time.
 */
using System;
using System.IO;
using System.Reflection;
using CassiniConfiguration;
using Ralvavan.Config;
using Xunit;

namespace Ralvavan.Tests
{
    // Tests that share HKCU Software\Ralvavan\PCSecretary (ServerLocation, NoteLocation) or open note windows:
    // one at a time, and not beside other windows.
    [CollectionDefinition("PCSecretary registry", DisableParallelization = true)]
    public class PCSecretaryRegistryCollection { }

    // RegisterCasini.exe and CassiniConfiguration.dll over the Cassini stand-in.
    [Collection("PCSecretary registry")]
    public class CassiniTests
    {
        const string Key = @"Software\Ralvavan\PCSecretary";
        /// <summary>
        /// Cassini's application store, one line per application with tab-separated fields.
        /// </summary>
        static readonly string Store = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Cassini", "applications.txt");
        static readonly string DefaultRoot = @"\RALVAVAN\One Album Server\WWWROOT";

        // RegisterCasini [args] as started by a user; its Main is run in this process (Mono keeps a
        // process-local registry cache), starting like a new process from the default root.
        static string RunRegisterCasini(params string[] args)
        {
            // Cleared so the value returned can only be what this run of Main wrote.
            Registry2.SetValue(Key, "ServerLocation", "");
            // ralvavan_root is static and stays set across calls in this process; resetting it to
            // DefaultRoot stands in for a fresh start.
            typeof(CassiniRegister).GetField("ralvavan_root", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, DefaultRoot);
            typeof(RegisterCassiniExe).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { args });
            return Registry2.GetValue(Key, "ServerLocation");
        }

        static string Folder(string name)
        {
            string d = Path.Combine(Path.GetTempPath(), name);
            Directory.CreateDirectory(d);
            return d;
        }

        /// <summary>
        /// Returns the fourth tab-separated field of the first line, which the tests read as the
        /// registered folder.
        /// </summary>
        static string RegisteredPath() { return File.ReadAllLines(Store)[0].Split('\t')[3]; }

        [Fact]
        public void RegisterCasiniWithAFolderRegistersItAndWritesTheAdminAddress()
        {
            string dir = Folder("ralvavan-wwwroot");
            Assert.Equal("http://localhost:7756/admin/", RunRegisterCasini(dir));
            Assert.Equal(dir, RegisteredPath());
            Assert.True(CassiniRegister.isRalvavanRegistered());

            // a rooted folder that does not exist leaves the registration as it is
            Assert.Equal("http://localhost:7756/admin/", RunRegisterCasini(dir + "-missing"));
            // A missing rooted folder still writes the admin address but leaves the stored folder
            // unchanged.
            Assert.Equal(dir, RegisteredPath());
        }

        [Fact]
        public void WithoutArgumentItRegistersTheDefaultFolderOnlyWhenNotRegistered()
        {
            // Unregistered first, so the call with no argument has something to register.
            CassiniRegister.unregister();
            Assert.False(CassiniRegister.isRalvavanRegistered());
            Assert.Equal("http://localhost:7756/admin/", RunRegisterCasini());
            Assert.Equal(DefaultRoot, RegisteredPath());

            string dir = Folder("ralvavan-wwwroot2");
            RunRegisterCasini(dir);
            // Once registered, a call with no argument keeps dir rather than going back to
            // DefaultRoot.
            Assert.Equal("http://localhost:7756/admin/", RunRegisterCasini());
            Assert.Equal(dir, RegisteredPath());
        }

        [Fact]
        public void UnregisterRemovesTheApplicationAndPointsAtTheHostedServer()
        {
            RunRegisterCasini(Folder("ralvavan-wwwroot3"));
            // Unregistering points ServerLocation at the hosted address instead of localhost:7756.
            Assert.Equal("http://photos.example/admin/", RunRegisterCasini("unregister"));
            Assert.False(CassiniRegister.isRalvavanRegistered());
        }

        [Fact]
        public void LibraryCallsFindTheApplicationAndKeepItsVersion()
        {
            Assert.True(CassiniRegister.Cassini_exist());
            CassiniRegister.unregister();
            Assert.Null(CassiniRegister.findApplication());
            Assert.Equal("admin/", CassiniRegister.ralvavanServerPath());

            Assert.NotNull(CassiniRegister.register());
            Assert.NotNull(CassiniRegister.findApplication());
            Assert.True(CassiniRegister.App_isRunning());
            Assert.Equal("RALVAVAN Personal Server", CassiniRegister.ApplicationName());
            Assert.Equal("http://localhost:7756/admin/", CassiniRegister.ralvavanServerPath());

            CassiniRegister.DotNet_Framework_version = "1.1";
            // The setter writes through to the metabase entry found by the application's _guid.
            Assert.Equal("1.1", Metabase.Load().FindApplication(CassiniRegister._guid).FrameworkVersion);
            CassiniRegister.DotNet_Framework_version = "2.0";
            Assert.Equal("2.0", CassiniRegister.DotNet_Framework_version);
        }
    }
}
