// Stand-in for SQL Server (the suite's databases run here over SQLite; not Microsoft SQL Server).
// A TDS server on 127.0.0.1:1433 and the SQL Browser answer on UDP 1434 (any named instance,
// e.g. SQLExpress, is this same server), so the code's own connection strings work unchanged:
// data source (local) or (local)\SQLExpress, Integrated Security.
//   mono bin/SqlServer.exe [--data DIR] [--schema FILE] [--port N]
// Data folder: --data, else $RALVAVAN_SQL_DATA, else ~/.ralvavan-sql. PCSecretary is created from
// db/PCSecretary.sql (or --schema / $RALVAVAN_SQL_SCHEMA) when the folder has none. Errors are
// logged to stdout; RALVAVAN_SQL_TRACE=1 logs every batch too.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string data = Environment.GetEnvironmentVariable("RALVAVAN_SQL_DATA");
            if (string.IsNullOrEmpty(data)) data = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".ralvavan-sql");
            string exeDir = Path.GetDirectoryName(typeof(Program).Assembly.Location);
            string schema = Environment.GetEnvironmentVariable("RALVAVAN_SQL_SCHEMA");
            if (string.IsNullOrEmpty(schema)) schema = Path.Combine(exeDir, "..", "db", "PCSecretary.sql");
            int port = 1433;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--data") data = args[i + 1];
                else if (args[i] == "--schema") schema = args[i + 1];
                else if (args[i] == "--port") port = int.Parse(args[i + 1]);
            }
            Catalog.Load(data, schema);

            var listeners = new[] { new TcpListener(IPAddress.Loopback, port), new TcpListener(IPAddress.IPv6Loopback, port) };
            foreach (var l in listeners)
            {
                try { l.Start(); } catch (SocketException) { if (l.LocalEndpoint.AddressFamily == AddressFamily.InterNetwork) throw; continue; }
                var listener = l;
                new Thread(() =>
                {
                    while (true)
                    {
                        try
                        {
                            var c = listener.AcceptTcpClient();
                            c.NoDelay = true;
                            var session = new TdsSession(c);
                            new Thread(() => { try { session.Run(); } catch (Exception e) { Log("session ended: " + e); } }) { IsBackground = true }.Start();
                        }
                        catch (Exception e) { Log("accept: " + e.Message); Thread.Sleep(100); }
                    }
                }) { IsBackground = true }.Start();
            }
            new Thread(() => Browser(port)) { IsBackground = true }.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + port + ", data folder " + Catalog.DataDir);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        static readonly bool trace = Environment.GetEnvironmentVariable("RALVAVAN_SQL_TRACE") == "1";

        /// <summary>Errors go to the log (stdout, server.log when started by stubs/SqlServer/start).</summary>
        public static void Log(string line)
        {
            lock (typeof(Program)) Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + line);
        }

        /// <summary>Every batch, with RALVAVAN_SQL_TRACE=1.</summary>
        public static void Trace(string line) { if (trace) Log(line); }

        /// <summary>SQL Browser (SSRP): answers instance queries with this server's TCP port.</summary>
        static void Browser(int port)
        {
            UdpClient udp;
            try { udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, 1434)); }
            catch (SocketException e) { Console.WriteLine("SQL Browser not started: " + e.Message); return; }
            while (true)
            {
                var from = new IPEndPoint(IPAddress.Any, 0);
                byte[] req;
                try { req = udp.Receive(ref from); } catch (SocketException) { continue; }
                if (req.Length == 0 || req[0] < 0x02 || req[0] > 0x04) continue;
                string inst = req[0] == 0x04 && req.Length > 1 ? Encoding.ASCII.GetString(req, 1, req.Length - 1).TrimEnd('\0') : "SQLEXPRESS";
                if (inst == "") inst = "MSSQLSERVER";
                string text = "ServerName;" + Environment.MachineName + ";InstanceName;" + inst.ToUpperInvariant() + ";IsClustered;No;Version;9.00.1399.06;tcp;" + port + ";;";
                var body = Encoding.ASCII.GetBytes(text);
                var resp = new byte[body.Length + 3];
                resp[0] = 0x05; resp[1] = (byte)body.Length; resp[2] = (byte)(body.Length >> 8);
                Buffer.BlockCopy(body, 0, resp, 3, body.Length);
                udp.Send(resp, resp.Length, from);
            }
        }
    }
}
