/*
 * Drives a local SQL Server through System.Data.SqlClient to check the T-SQL shapes that the
 * backup, import and account jobs send. Each test creates a fresh database named sqlt plus eight
 * hex digits, with a Keyword table (identity key and computed length column) and a FileTable. It
 * runs its commands on its own connection and drops the database at the end. Results are checked
 * down to their CLR types, since numeric, int, bigint and smallint values come back as different
 * types. The detach test relies on connection pooling to keep an idle session inside the database.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using Xunit;

namespace Ralvavan.Tests
{
    // SQL Server stand-in (stubs/SqlServer, started by test.sh): the riskier T-SQL translations and the
    // session/file commands that the backup, import and account jobs rest on, through System.Data.SqlClient.
    public class SqlServerStandInTests
    {
        /// <summary>
        /// Pooling is off by default, so closing a connection ends its session; pooled is true only
        /// where a lingering session is wanted. The bool is written into the string as True or
        /// False.
        /// </summary>
        static string Cs(string db, bool pooled = false) { return "Persist Security Info=False;Integrated Security=SSPI;database=" + db + ";server=(local);Connect Timeout=30;Pooling=" + pooled; }

        // Test databases are named sqlt... (not pcsec...) so the backup jobs' own tests never pick them up.
        static void Drop(string db)
        {
            // Run from master, because a database cannot be dropped while the dropping connection
            // is using it.
            using (var c = new SqlConnection(Cs("master"))) { c.Open(); new SqlCommand("DROP DATABASE " + db, c).ExecuteNonQuery(); }
        }

        static string NewDatabase()
        {
            // The first eight hex digits of a GUID (for example sqlt3f9a0c1b) keep names unique
            // across runs and usable without brackets.
            string name = "sqlt" + Guid.NewGuid().ToString("N").Substring(0, 8);
            using (var c = new SqlConnection(Cs("master")))
            {
                c.Open();
                new SqlCommand("CREATE DATABASE " + name, c).ExecuteNonQuery();
                // USE switches only this connection, so the two tables are created in the new
                // database rather than in master.
                new SqlCommand("USE " + name, c).ExecuteNonQuery();
                new SqlCommand("CREATE TABLE [dbo].[Keyword] ([Keyword] [Nvarchar] (255) NOT NULL, [KeywordID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY CLUSTERED, [Letters] AS (len([Keyword]))) ON [PRIMARY]", c).ExecuteNonQuery();
                new SqlCommand("CREATE TABLE [dbo].[FileTable] ([LocalId] [bigint] IDENTITY (1, 1) NOT NULL PRIMARY KEY CLUSTERED, [Path] [nvarchar] (1000) NOT NULL, [LastAccess] [datetime] NULL) ON [PRIMARY]", c).ExecuteNonQuery();
            }
            return name;
        }

        [Fact]
        public void IfExistsElseTopLikeAndTypedParameters()
        {
            string db = NewDatabase();
            using (var c = new SqlConnection(Cs(db)))
            {
                c.Open();
                // The tabs mirror the text the jobs send. The parameter appears as @pKeyword and
                // @pkeyword, and both spellings must bind to the one parameter added below.
                var cmd = new SqlCommand("\tIF EXISTS(SELECT 1 FROM Keyword WHERE Keyword.Keyword=@pKeyword)\tBEGIN\t\tSelect Top 1 Keyword.KeywordID FROM Keyword\tWHERE Keyword.Keyword=@pkeyword\tEND\tELSE\tBEGIN\t\tINSERT INTO Keyword(Keyword) VALUES (@pKeyword) select SCOPE_IDENTITY()\tEND", c);
                var p = cmd.Parameters.Add("@pKeyword", SqlDbType.NVarChar, 255);
                // An InputOutput parameter that the batch never touches; its value must come back
                // unchanged as 7.
                var io = cmd.Parameters.Add("@pToGlobalID", SqlDbType.BigInt);
                io.Direction = ParameterDirection.InputOutput; io.Value = 7L;
                p.Value = "Tax"; object first = cmd.ExecuteScalar();
                p.Value = "Docs"; object second = cmd.ExecuteScalar();
                // Trace: Tax inserts row 1, and SCOPE_IDENTITY returns 1 as a decimal. Docs
                // inserts row 2. TAX matches Tax under the case-insensitive comparison, so the
                // SELECT branch returns the int KeywordID 1.
                p.Value = "TAX"; object again = cmd.ExecuteScalar();
                Assert.Equal(1m, first);                       // SCOPE_IDENTITY is numeric
                Assert.Equal(2m, second);
                Assert.Equal(1, again);                        // found row: int column, case-insensitive match
                Assert.Equal(7L, io.Value);

                // Two INSERTs in one batch. The second leaves LastAccess NULL, which the reader
                // checks below depend on.
                new SqlCommand("INSERT INTO FileTable(Path, LastAccess) VALUES ('C:\\Docs\\Tax\\a.txt', GETDATE()) INSERT INTO FileTable(Path) VALUES ('C:\\Docs\\b.txt')", c).ExecuteNonQuery();
                var like = new SqlCommand("IF EXISTS(SELECT TOP 1 LocalID FROM FileTable WHERE Path LIKE @pOldPath + '%') SELECT ALL LocalID From FileTable WHERE Path LIKE @pOldPath + '%' ELSE SELECT 0 LocalID", c);
                // The lowercase prefix still matches C:\Docs\Tax\a.txt, so LIKE is
                // case-insensitive too. LocalId 1 comes back as long because the column is bigint.
                like.Parameters.Add("@pOldPath", SqlDbType.NVarChar, 1000).Value = "c:\\docs\\tax";
                Assert.Equal(1L, like.ExecuteScalar());
                like.Parameters[0].Value = "z:\\";
                // With no match the ELSE branch runs, and its literal 0 is an int, not a long.
                Assert.Equal(0, like.ExecuteScalar());

                // Newest row first, which is b.txt. Its NULL LastAccess must still report DateTime
                // as the field type, and TOP 1 leaves no second row.
                using (var r = new SqlCommand("SELECT TOP 1 Path, LastAccess FROM FileTable with (nolock) ORDER BY LocalID DESC", c).ExecuteReader())
                {
                    Assert.True(r.Read());
                    Assert.Equal("C:\\Docs\\b.txt", r.GetString(0));
                    Assert.True(r.IsDBNull(1));
                    Assert.Equal(typeof(DateTime), r.GetFieldType(1));
                    Assert.False(r.Read());
                }
                Assert.Equal(2, (int)new SqlCommand("SELECT COUNT(*) FROM [dbo].[FileTable]", c).ExecuteScalar());
                // IDENT_CURRENT gives decimal 2 after two inserts. @@spid is a smallint, which is
                // why the detach test reads session ids as short.
                Assert.Equal(2m, new SqlCommand("SELECT IDENT_CURRENT('FileTable')", c).ExecuteScalar());
                Assert.IsType<short>(new SqlCommand("select @@spid", c).ExecuteScalar());
            }
            Drop(db);
        }

        [Fact]
        public void RollbackKeepsNothingAndErrorsRaiseSqlException()
        {
            string db = NewDatabase();
            using (var c = new SqlConnection(Cs(db)))
            {
                c.Open();
                // Commands on a connection with an open transaction must be given that
                // transaction; after the rollback the count is 0.
                var t = c.BeginTransaction();
                Assert.Equal(1, new SqlCommand("INSERT INTO FileTable(Path) VALUES ('x')", c, t).ExecuteNonQuery());
                t.Rollback();
                Assert.Equal(0, (int)new SqlCommand("SELECT COUNT(*) FROM FileTable", c).ExecuteScalar());
                // Error numbers the jobs branch on: 208 for an invalid object name, 6106 for KILL
                // of a session id that is not active, and 1801 for a database that already exists.
                Assert.Equal(208, Assert.Throws<SqlException>(() => new SqlCommand("SELECT 1 FROM Missing", c).ExecuteScalar()).Number);
                Assert.Equal(6106, Assert.Throws<SqlException>(() => new SqlCommand("KILL 32000", c).ExecuteNonQuery()).Number);
                Assert.Equal(1801, Assert.Throws<SqlException>(() => new SqlCommand("CREATE DATABASE " + db, c).ExecuteNonQuery()).Number);
            }
            Drop(db);
        }

        [Fact]
        public void SpWhoKillDetachCopyAttach()
        {
            string db = NewDatabase(), copy = db + "c";
            List<string> files;
            // Pooled, so after Dispose the physical connection stays open and keeps a session in
            // db; that session is what blocks the detach below.
            using (var idle = new SqlConnection(Cs(db, true)))
            {
                idle.Open();
                new SqlCommand("INSERT INTO FileTable(Path) VALUES ('kept')", idle).ExecuteNonQuery();
            }   // back in the pool, still a session in db
            using (var m = new SqlConnection(Cs("master")))
            {
                m.Open();
                // This connection's own session id, left out of the kill list so it does not kill
                // itself.
                short me = (short)new SqlCommand("select @@spid", m).ExecuteScalar();
                new SqlCommand("use [" + db + "]", m).ExecuteNonQuery();
                files = new List<string>();
                // In sp_helpfile, column 2 is the physical file name and column 4 the size as text
                // ending in KB. The data file comes first and the log second, an order the copies
                // below rely on.
                using (var r = new SqlCommand("exec sp_helpfile", m).ExecuteReader())
                    while (r.Read()) { files.Add(r.GetString(2)); Assert.EndsWith(" KB", r.GetString(4)); }
                Assert.Equal(new[] { db + ".mdf", db + "_log.ldf" }, files.ConvertAll(Path.GetFileName));
                new SqlCommand("use master", m).ExecuteNonQuery();

                var others = new List<short>();
                // In sp_who, column 0 is the smallint spid and column 6 the database name, which
                // can be NULL.
                using (var r = new SqlCommand("exec sp_who", m).ExecuteReader())
                    while (r.Read())
                        if (!r.IsDBNull(6) && r.GetString(6) == db && r.GetInt16(0) != me) others.Add(r.GetInt16(0));
                Assert.NotEmpty(others);
                string detach = "exec sp_detach_db @dbname='" + db + "'";
                // Detach fails with 3703 while other sessions use the database. Each one is then
                // killed, and a second KILL of the same id must fail because the session is gone.
                Assert.Equal(3703, Assert.Throws<SqlException>(() => new SqlCommand(detach, m).ExecuteNonQuery()).Number);
                foreach (short spid in others)
                {
                    new SqlCommand("KILL " + spid, m).ExecuteNonQuery();
                    Assert.Throws<SqlException>(() => new SqlCommand("KILL " + spid, m).ExecuteNonQuery());
                }
                // No other session uses db now, so the detach succeeds and the files can be
                // copied.
                new SqlCommand(detach, m).ExecuteNonQuery();

                // The files are free: copy them under a new name and attach the copy (Windows-style path).
                string dir = Path.GetDirectoryName(files[0]);
                File.Copy(files[0], Path.Combine(dir, copy + ".mdf"));
                File.Copy(files[1], Path.Combine(dir, copy + "_log.ldf"));
                // The data file is named with a backslash and an upper-case MDF, the way the jobs
                // write Windows paths, and must still resolve to the copied file.
                new SqlCommand("exec sp_attach_db @dbname='" + copy + "', @filename1='" + (dir + "\\" + copy + ".MDF") + "',@filename2='" + Path.Combine(dir, copy + "_log.ldf") + "'", m).ExecuteNonQuery();
                // sp_databases must list the attached copy and no longer list the detached
                // original.
                using (var r = new SqlCommand("exec sp_databases", m).ExecuteReader())
                {
                    var names = new List<string>();
                    while (r.Read()) names.Add(r.GetString(0));
                    Assert.Contains(copy, names);
                    Assert.DoesNotContain(db, names);
                }
                new SqlCommand("use " + copy, m).ExecuteNonQuery();
                // The row written through the pooled session survived the detach, the copy and the
                // attach.
                Assert.Equal("kept", new SqlCommand("SELECT Path FROM FileTable", m).ExecuteScalar());
            }
            Drop(copy);
            // The detached original is no longer known to the server, so its files are deleted
            // directly instead of dropped.
            files.ForEach(File.Delete);
        }
    }
}
