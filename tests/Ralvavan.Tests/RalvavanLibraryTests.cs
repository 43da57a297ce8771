/*
 * Checks the library's settings store, its XML config reader and its connection-string table
 * against each other. The tests share the PCSecretary registry collection with TrayTests, so xUnit
 * runs them one after another rather than in parallel. Registry and Registry2 are expected to read
 * and write the same values. The chosen server type picks a subkey for per-type settings, and the
 * XML reader looks in the directory that clientLocation names.
 */
using System.IO;
using Ralvavan.Config;
using Ralvavan.SQL;
using Xunit;

namespace Ralvavan.Tests
{
    // Ralvavan.dll: registry settings, the config XML and the connection strings.
    [Collection("PCSecretary registry")]
    public class RalvavanLibraryTests
    {
        /// <summary>
        /// Root key for both Registry classes; the tests read it back through GetValue to check
        /// where each write landed.
        /// </summary>
        const string Key = @"Software\Ralvavan\PCSecretary";

        [Fact]
        public void RegistryValuesRoundTripUnderPCSecretary()
        {
            // A write through one class must be visible through the other in both directions, and
            // an absent value reads as an empty string, not null.
            Registry.noteLocation = "/tmp/notes/";
            Assert.Equal("/tmp/notes/", Registry2.noteLocation);
            Registry2.clientLocation = "/tmp/client/";
            Assert.Equal("/tmp/client/", Registry.clientLocation);
            Assert.Equal("", Registry.GetValue(Key, "NoSuchValue"));
        }

        [Fact]
        public void ServerTypeChoosesTheSubkeyAndMirrorsTheLocation()
        {
            var r = new Registry2();
            // The stored name is read again on each get of currentServerType: "vistaDB" gives
            // vistDB, and any text it does not know falls back to sql2000.
            Registry2.SetValue(Key, "CurrentServerType", "vistaDB");
            Assert.Equal(Registry2.serverType.vistDB, r.currentServerType);
            Registry2.SetValue(Key, "CurrentServerType", "unknown");
            Assert.Equal(Registry2.serverType.sql2000, r.currentServerType);

            // With sql2000 chosen, serverLocation is written under the sql2000 subkey, and
            // Registry.serverLocation reads that same value.
            r.currentServerType = Registry2.serverType.sql2000;
            Registry2.serverLocation = "http://a/";
            Assert.Equal("http://a/", Registry2.GetValue(Key + @"\sql2000", "ServerLocation"));
            Assert.Equal("http://a/", Registry.serverLocation);

            // Setting the type stores its name in CurrentServerType, so the serverLocation and
            // ConnectionString writes after it go under the sql2005 subkey. The last line puts
            // sql2000 back so later tests start from the default.
            r.currentServerType = Registry2.serverType.sql2005;
            Assert.Equal("sql2005", Registry2.GetValue(Key, "CurrentServerType"));
            Registry2.serverLocation = "http://b/";
            Registry2.ConnectionString = "cs2005";
            Assert.Equal("http://b/", Registry2.serverLocation);
            Assert.Equal("http://b/", Registry.serverLocation);
            Assert.Equal("cs2005", Registry2.GetValue(Key + @"\sql2005", "ConnectionString"));
            r.currentServerType = Registry2.serverType.sql2000;
        }

        [Fact]
        public void XmlGetValueReadsAChildOfItsParentOrGivesEmpty()
        {
            // clientLocation must end with a separator, because the config path is that value with
            // RalvaVanConfig.xml appended directly.
            string dir = Path.Combine(Path.GetTempPath(), "ralvavan-xml") + Path.DirectorySeparatorChar;
            Directory.CreateDirectory(dir);
            Registry2.clientLocation = dir;
            File.Delete(dir + "RalvaVanConfig.xml");
            // Without the file every lookup gives an empty string. With it, the child is read only
            // under the named parent, so Url under Other is not taken for Server.
            Assert.Equal("", XML.GetValue("Server", "Url"));
            File.WriteAllText(dir + "RalvaVanConfig.xml",
                "<config><Other><Url>x</Url></Other><Server><Name>n</Name><Url>http://s/</Url></Server></config>");
            Assert.Equal("x", XML.GetValue("Other", "Url"));
            Assert.Equal("http://s/", XML.GetValue("Server", "Url"));
            Assert.Equal("", XML.GetValue("Server", "Missing"));
        }

        [Fact]
        public void ConnectionStringsPerType()
        {
            // sql2005 has no string (null), and the undefined value 0 gets the sql2000 string.
            Assert.Contains("server=(local)", ConnectionString.getSring(sqlTypes.sql2000));
            Assert.Null(ConnectionString.getSring(sqlTypes.sql2005));
            Assert.StartsWith("Data Source =pcsecretary.vdb3", ConnectionString.getSring(sqlTypes.vistaDB));
            Assert.Equal(ConnectionString.getSring(sqlTypes.sql2000), ConnectionString.getSring((sqlTypes)0));

            // For each type, Ralvavan_SqlConnectionString built from sqlTypesToString's name must
            // give the same string as getSring. The literal "vistaDB" is not the name
            // sqlTypesToString gives, so it falls back to the sql2000 string, and 0 maps to an
            // empty name.
            var cs = new ConnectionString();
            foreach (sqlTypes t in new[] { sqlTypes.sql2000, sqlTypes.sql2005, sqlTypes.vistaDB })
                Assert.Equal(ConnectionString.getSring(t),
                    new Ralvavan_SqlConnectionString(cs.sqlTypesToString(t)).getSring());
            Assert.Equal(ConnectionString.getSring(sqlTypes.sql2000),
                new Ralvavan_SqlConnectionString("vistaDB").getSring());
            Assert.Equal("", cs.sqlTypesToString((sqlTypes)0));
        }
    }
}
