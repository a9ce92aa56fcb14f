// Stand-in for SQL Server: a small console server that listens on a loopback TCP port, speaks the
// part of the TDS protocol that the framework's System.Data.SqlClient uses, and hands every
// statement on to SQLite (one file per database in the data folder).
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SqlServerStandIn
{
    public static class Program
    {
        public static string DataFolder;
        public static bool Verbose;

        public static int Main(string[] args)
        {
            int port = 14330;
            string data = Environment.GetEnvironmentVariable("SQLSTANDIN_DATA");
            string portSetting = Environment.GetEnvironmentVariable("SQLSTANDIN_PORT");
            if (!string.IsNullOrEmpty(portSetting)) port = int.Parse(portSetting);
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--port" && i + 1 < args.Length) port = int.Parse(args[++i]);
                else if (args[i] == "--data" && i + 1 < args.Length) data = args[++i];
                else if (args[i] == "--verbose") Verbose = true;
            }
            if (string.IsNullOrEmpty(data)) data = Path.Combine(Path.GetTempPath(), "sqlstandin");
            DataFolder = Path.GetFullPath(data);
            Directory.CreateDirectory(DataFolder);
            SQLitePCL.Batteries_V2.Init();

            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," + port + ", data in " + DataFolder);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                client.NoDelay = true;
                var connection = new Mux(client);
                var thread = new Thread(connection.Run) { IsBackground = true };
                thread.Start();
            }
        }

        public static void Log(string text)
        {
            if (Verbose) Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + text);
        }
    }
}
