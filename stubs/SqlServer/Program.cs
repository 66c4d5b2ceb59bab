// Stand-in for SQL Server, which is not here: a TDS listener on 127.0.0.1 that speaks only what
// the printer monitor's SqlClient listeners need (PRELOGIN without encryption, LOGIN7, RPC calls of
// stored procedures) and hands each procedure call on to PostgreSQL as CALL <procedure>(name => value).
// Usage: SqlServer [port, default 1433] [PostgreSQL host:port, default 127.0.0.1:5432]
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SqlServerStandIn
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
            int port = args.Length > 0 ? int.Parse(args[0]) : 1433;
            string postgres = args.Length > 1 ? args[1] : "127.0.0.1:5432";
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}, handing on to PostgreSQL at {postgres}");
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => new TdsSession(client, postgres).Run()) { IsBackground = true }.Start();
            }
        }
    }
}
