// Stand-in for SQL Server: databases, sessions and the system procedures the suite calls
// (sp_databases, sp_helpfile, sp_who, KILL, sp_detach_db, sp_attach_db, CREATE/DROP DATABASE).
// Every database is one SQLite file <name>.mdf with a real <name>_log.ldf beside it; the list of
// attached databases is kept in databases.txt in the data folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    public class DbInfo
    {
        public string Name, Mdf, Ldf;
    }

    /// <summary>One client connection's state (spid, current database, transaction, identity).</summary>
    public class Session
    {
        static int nextSpid = 51;
        public readonly short Spid;
        public DbInfo Db, LoginDb;
        public long? ScopeIdentity;
        public long RowCount;
        public bool InTran;
        public string Login = "", Host = "", Command = "AWAITING COMMAND";
        public Action KillConnection;
        public readonly object Sync = new object();
        readonly Dictionary<DbInfo, SqliteConnection> conns = new Dictionary<DbInfo, SqliteConnection>();
        readonly HashSet<DbInfo> tranConns = new HashSet<DbInfo>();

        public Session() { lock (typeof(Session)) Spid = (short)nextSpid++; }

        public SqliteConnection Conn()
        {
            SqliteConnection c;
            if (!conns.TryGetValue(Db, out c))
            {
                c = Catalog.Open(Db.Mdf);
                conns[Db] = c;
            }
            // The SQLite transaction starts only when a database is first used after BEGIN TRAN.
            // BEGIN IMMEDIATE locks writes to that whole file, so other sessions' writes to the
            // database wait until COMMIT, unlike SQL Server's row and page locks.
            if (InTran && !tranConns.Contains(Db))
            {
                using (var cmd = new SqliteCommand("BEGIN IMMEDIATE", c)) Executor.Wrap(() => cmd.ExecuteNonQuery());
                tranConns.Add(Db);
            }
            return c;
        }

        public void BeginTran() { InTran = true; }

        public void EndTran(bool commit)
        {
            if (!InTran)
            {
                // COMMIT with no open transaction returns silently here, whereas SQL Server raises
                // error 3902 for it.
                if (commit) return;
                throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
            }
            foreach (var db in tranConns)
            {
                SqliteConnection c;
                if (conns.TryGetValue(db, out c))
                    using (var cmd = new SqliteCommand(commit ? "COMMIT" : "ROLLBACK", c)) { try { cmd.ExecuteNonQuery(); } catch (SqliteException) { if (commit) throw; } }
            }
            tranConns.Clear();
            InTran = false;
        }

        /// <summary>Closes this session's SQLite connection to one database (detach, drop).</summary>
        public void CloseDb(DbInfo db)
        {
            SqliteConnection c;
            if (conns.TryGetValue(db, out c)) { c.Dispose(); conns.Remove(db); tranConns.Remove(db); }
        }

        public void CloseAll()
        {
            try { if (InTran) EndTran(false); } catch { }
            foreach (var c in conns.Values) c.Dispose();
            conns.Clear();
        }

        /// <summary>sp_reset_connection: rolls back, returns to the login database.</summary>
        public void Reset()
        {
            try { if (InTran) EndTran(false); } catch { }
            Db = Catalog.Find(LoginDb.Name) ?? Catalog.Find("master");
            ScopeIdentity = null;
        }
    }

    public static class Catalog
    {
        public static string DataDir;
        static readonly object sync = new object();
        static readonly List<DbInfo> dbs = new List<DbInfo>();
        public static readonly List<Session> Sessions = new List<Session>();

        static string ListFile { get { return Path.Combine(DataDir, "databases.txt"); } }

        public static void Load(string dataDir, string schemaFile)
        {
            DataDir = Path.GetFullPath(dataDir);
            Directory.CreateDirectory(DataDir);
            if (File.Exists(ListFile))
                foreach (var l in File.ReadAllLines(ListFile))
                {
                    var p = l.Split('\t');
                    if (p.Length == 3) dbs.Add(new DbInfo { Name = p[0], Mdf = p[1], Ldf = p[2] });
                }
            // master is created as an ordinary empty database, so system views such as
            // sys.databases are not there to query.
            if (Find("master") == null) Create("master", "master.mdf", "mastlog.ldf");
            if (Find("PCSecretary") == null)
            {
                if (!File.Exists(schemaFile)) throw new FileNotFoundException("PCSecretary schema not found", schemaFile);
                Create("PCSecretary");
                var s = new Session { Db = Find("PCSecretary") };
                s.LoginDb = s.Db;
                try
                {
                    // The schema script ships with the main code; batches are split on GO lines.
                    var batch = new List<string>();
                    foreach (var line in File.ReadAllLines(schemaFile).Concat(new[] { "GO" }))
                    {
                        if (line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase))
                        {
                            if (batch.Count > 0) new Executor(s, new NoResults(), null).Run(string.Join("\n", batch));
                            batch.Clear();
                        }
                        else batch.Add(line);
                    }
                }
                finally { s.CloseAll(); }
            }
        }

        class NoResults : IResults
        {
            public void Rows(List<Col> cols, List<object[]> rows) { }
            public void Count(ushort curCmd, long rows) { }
            public void DatabaseChanged(string newDb, string oldDb) { }
        }

        static void Save()
        {
            File.WriteAllLines(ListFile, dbs.Select(d => d.Name + "\t" + d.Mdf + "\t" + d.Ldf).ToArray());
        }

        public static DbInfo Find(string name)
        {
            lock (sync) return dbs.FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public static List<DbInfo> All() { lock (sync) return dbs.ToList(); }

        public static SqliteConnection Open(string mdf, bool create = false)
        {
            if (!create && !File.Exists(mdf))
                throw new SqlError(945, "Database cannot be opened due to inaccessible files: the file \"" + mdf + "\" is missing.", 14);
            var c = new SqliteConnection("Data Source=" + mdf + ";Version=3;Pooling=False");
            c.Open();
            // With the 20-second busy timeout, a lock held longer fails, and Wrap turns that into
            // error 1222. SQL Server by default waits for a lock without limit.
            using (var cmd = new SqliteCommand("PRAGMA busy_timeout=20000; CREATE TABLE IF NOT EXISTS __identity(tbl TEXT PRIMARY KEY COLLATE NOCASE, col TEXT, seed INTEGER, incr INTEGER, cur INTEGER)", c))
                cmd.ExecuteNonQuery();
            return c;
        }

        public static void Create(string name, string mdfName = null, string ldfName = null)
        {
            lock (sync)
            {
                if (Find(name) != null) throw new SqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
                string mdf = Path.Combine(DataDir, mdfName ?? name + ".mdf"), ldf = Path.Combine(DataDir, ldfName ?? name + "_log.ldf");
                foreach (var f in new[] { mdf, ldf })
                    if (File.Exists(f)) throw new SqlError(5170, "Cannot create file '" + f + "' because it already exists. Change the file path or the file name, and retry the operation.");
                using (Open(mdf, true)) { }
                // The log file stays empty; nothing is ever written to it.
                File.WriteAllBytes(ldf, new byte[0]);
                dbs.Add(new DbInfo { Name = name, Mdf = mdf, Ldf = ldf });
                Save();
            }
        }

        /// <summary>Fails when another session has the database as its current database.</summary>
        static DbInfo Release(Session me, string name, int notFound, string notFoundText, int inUse, string inUseText)
        {
            var db = Find(name);
            if (db == null) throw new SqlError(notFound, notFoundText);
            if (string.Equals(db.Name, "master", StringComparison.OrdinalIgnoreCase)) throw new SqlError(3708, "Cannot detach or drop the master database because it is a system database.");
            List<Session> all = null;
            // A client that just closed its connection may still be listed for a moment.
            for (int i = 0; i < 20; i++)
            {
                lock (Sessions) all = Sessions.ToList();
                if (!all.Any(x => x.Db == db && (x != me || me.Db == db))) break;
                // Failing comes only after about two seconds of retries, where SQL Server refuses
                // a database in use at once.
                if (i == 19) throw new SqlError(inUse, inUseText);
                System.Threading.Thread.Sleep(100);
            }
            foreach (var x in all)
                if (x == me) x.CloseDb(db); else lock (x.Sync) x.CloseDb(db);
            lock (sync) { dbs.Remove(db); Save(); }
            return db;
        }

        public static void Drop(Session me, string name)
        {
            var db = Release(me, name, 3701, "Cannot drop the database '" + name + "', because it does not exist or you do not have permission.",
                3702, "Cannot drop database \"" + name + "\" because it is currently in use.");
            File.Delete(db.Mdf); File.Delete(db.Ldf);
        }

        public static void Detach(Session me, string name)
        {
            Release(me, name, 15010, "The database '" + name + "' does not exist. Supply a valid database name. To see available databases, use sys.databases.",
                3703, "Cannot detach the database '" + name + "' because it is currently in use.");
        }

        /// <summary>Opens a database from the given files: the data file is the SQLite file, the .ldf its log.</summary>
        public static void Attach(string name, List<string> files)
        {
            if (Find(name) != null) throw new SqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
            var paths = files.Select(Resolve).ToList();
            string mdf = paths.FirstOrDefault(p => !p.EndsWith(".ldf", StringComparison.OrdinalIgnoreCase));
            string ldf = paths.FirstOrDefault(p => p.EndsWith(".ldf", StringComparison.OrdinalIgnoreCase));
            if (mdf == null || !File.Exists(mdf))
                throw new SqlError(5120, "Unable to open the physical file \"" + (mdf ?? files.FirstOrDefault()) + "\". Operating system error 2: \"2(The system cannot find the file specified.)\".");
            // Any readable SQLite file is accepted as the data file; no SQL Server file header is
            // checked.
            try { using (var c = Open(mdf)) using (var cmd = new SqliteCommand("SELECT count(*) FROM sqlite_master", c)) cmd.ExecuteScalar(); }
            catch (SqliteException) { throw new SqlError(5172, "The header for file '" + mdf + "' is not a valid database file header."); }
            if (ldf == null) ldf = Path.Combine(Path.GetDirectoryName(mdf), Path.GetFileNameWithoutExtension(mdf) + "_log.ldf");
            if (!File.Exists(ldf)) File.WriteAllBytes(ldf, new byte[0]);
            lock (sync) { dbs.Add(new DbInfo { Name = name, Mdf = mdf, Ldf = ldf }); Save(); }
        }

        /// <summary>Windows-style path (backslashes, any case) to the file that exists here.</summary>
        public static string Resolve(string p)
        {
            p = p.Replace('\\', '/');
            if (File.Exists(p)) return Path.GetFullPath(p);
            if (!Path.IsPathRooted(p)) p = Path.Combine(DataDir, p);
            string cur = "/";
            foreach (var part in p.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string next = Path.Combine(cur, part);
                if (!File.Exists(next) && !Directory.Exists(next) && Directory.Exists(cur))
                {
                    var hit = Directory.EnumerateFileSystemEntries(cur).FirstOrDefault(e => string.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase));
                    if (hit != null) next = hit;
                }
                cur = next;
            }
            return cur;
        }
    }

    public static class Procs
    {
        public static void Run(Session s, IResults o, List<Tok> t, Dictionary<string, object> prm)
        {
            int i = 1;
            while (i + 1 < t.Count && t[i + 1].IsSym(".")) { i += 2; while (i < t.Count && t[i].IsSym(".")) i++; }
            if (i >= t.Count) throw new SqlError(102, "Incorrect syntax near 'EXEC'.", 15);
            string proc = t[i].Name.ToLowerInvariant();
            var args = new List<KeyValuePair<string, object>>();
            if (i + 1 < t.Count)
                foreach (var a in Executor.SplitTop(t.Skip(i + 1).ToList()))
                {
                    if (a.Count == 0) continue;
                    string name = null; int v = 0;
                    if (a.Count >= 3 && a[0].Kind == TokKind.Param && a[1].IsSym("=")) { name = a[0].Text.ToLowerInvariant(); v = 2; }
                    var x = a[v]; object val;
                    if (x.Kind == TokKind.Str) val = x.Val;
                    else if (x.Kind == TokKind.Num) val = x.Text;
                    else if (x.Kind == TokKind.Param) { prm.TryGetValue(x.Text.Substring(1).ToLowerInvariant(), out val); }
                    else val = x.Name;
                    args.Add(new KeyValuePair<string, object>(name, val));
                }
            Func<string, int, string> arg = (n, pos) =>
            {
                var named = args.FirstOrDefault(a => a.Key == n);
                if (named.Key != null) return named.Value == null ? null : named.Value.ToString();
                return pos < args.Count && args[pos].Key == null && args[pos].Value != null ? args[pos].Value.ToString() : null;
            };
            switch (proc)
            {
                case "sp_databases":
                    o.Rows(new List<Col> { new Col("DATABASE_NAME", ColType.NVarChar), new Col("DATABASE_SIZE", ColType.Int4), new Col("REMARKS", ColType.NVarChar) },
                        Catalog.All().Select(d => new object[] { d.Name, (int)((Size(d.Mdf) + Size(d.Ldf)) / 1024), null }).ToList());
                    break;
                case "sp_helpfile":
                    {
                        var d = s.Db;
                        // maxsize and growth are fixed texts, not settings read from the files.
                        o.Rows(new List<Col> { new Col("name", ColType.NVarChar), new Col("fileid", ColType.Int2), new Col("filename", ColType.NVarChar),
                            new Col("filegroup", ColType.NVarChar), new Col("size", ColType.NVarChar), new Col("maxsize", ColType.NVarChar),
                            new Col("growth", ColType.NVarChar), new Col("usage", ColType.NVarChar) },
                            new List<object[]> {
                                new object[] { d.Name, (short)1, d.Mdf, "PRIMARY", Size(d.Mdf) / 1024 + " KB", "Unlimited", "1024 KB", "data only" },
                                new object[] { d.Name + "_log", (short)2, d.Ldf, null, Size(d.Ldf) / 1024 + " KB", "2147483648 KB", "10%", "log only" } });
                        break;
                    }
                case "sp_who":
                    {
                        List<Session> all;
                        lock (Catalog.Sessions) all = Catalog.Sessions.ToList();
                        // Only client sessions are listed, none of SQL Server's system processes.
                        // blk is always 0, and the caller always shows as runnable running SELECT.
                        o.Rows(new List<Col> { new Col("spid", ColType.Int2), new Col("ecid", ColType.Int2), new Col("status", ColType.NVarChar),
                            new Col("loginame", ColType.NVarChar), new Col("hostname", ColType.NVarChar), new Col("blk", ColType.NVarChar),
                            new Col("dbname", ColType.NVarChar), new Col("cmd", ColType.NVarChar), new Col("request_id", ColType.Int4) },
                            all.OrderBy(x => x.Spid).Select(x => new object[] { x.Spid, (short)0, x == s ? "runnable" : "sleeping", x.Login, x.Host, "0",
                                x.Db == null ? null : x.Db.Name, x == s ? "SELECT" : x.Command, 0 }).ToList());
                        break;
                    }
                case "sp_detach_db":
                    Catalog.Detach(s, arg("@dbname", 0));
                    break;
                case "sp_attach_db":
                    {
                        string name = arg("@dbname", 0);
                        var files = new List<string>();
                        for (int n = 1; n <= 16; n++) { var f = arg("@filename" + n, n); if (f != null) files.Add(f); }
                        Catalog.Attach(name, files);
                        break;
                    }
                // These login and user procedures do nothing, since there are no logins or users
                // here.
                case "sp_grantlogin": case "sp_grantdbaccess": case "sp_addrolemember": case "sp_addlogin": case "sp_adduser": case "sp_defaultdb":
                    break;
                default:
                    throw new SqlError(2812, "Could not find stored procedure '" + t[i].Name + "'.");
            }
        }

        static long Size(string f) { try { return new FileInfo(f).Length; } catch { return 0; } }

        public static void Kill(Session s, List<Tok> t)
        {
            short spid;
            if (t.Count < 2 || !short.TryParse(t[1].Text, out spid)) throw new SqlError(102, "Incorrect syntax near 'KILL'.", 15);
            Session target;
            lock (Catalog.Sessions) target = Catalog.Sessions.FirstOrDefault(x => x.Spid == spid);
            if (target == null) throw new SqlError(6106, "Process ID " + spid + " is not an active process ID.", 11);
            if (target == s) throw new SqlError(6104, "Cannot use KILL to kill your own process.");
            if (t.Any(x => x.Is("STATUSONLY")))
                throw new SqlError(6120, "Status report cannot be obtained. Rollback operation for Process ID " + spid + " is not in progress.");
            // The target is cut off at once, and CloseAll rolls back its open transaction with no
            // rollback phase that could be reported on.
            lock (Catalog.Sessions) Catalog.Sessions.Remove(target);
            if (target.KillConnection != null) target.KillConnection();
            lock (target.Sync) target.CloseAll();
        }
    }
}
