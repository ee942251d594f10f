// Stand-in for SQL Server: listens on 127.0.0.1:<port>, serves each TDS client on its own thread and SQLite connection, ends on Ctrl+C / SIGTERM.
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Mono.Unix;
using Mono.Unix.Native;

namespace MSSQLServer
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: mono MSSQLServer.exe <port> <sqlite-file>");
                return 2;
            }
            // Binds to loopback only, so only local clients can connect, whereas SQL Server can
            // listen on any network address it is configured for.
            var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
            listener.Start();
            var acceptor = new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        var client = listener.AcceptTcpClient();
                        new Thread(() => new Session(client, args[1]).Run()) { IsBackground = true }.Start();
                    }
                }
                catch (SocketException) { } // listener stopped
                catch (ObjectDisposedException) { }
            }) { IsBackground = true };
            acceptor.Start();
            Console.WriteLine("listening on 127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port);
            Console.Out.Flush();
            UnixSignal.WaitAny(new[] { new UnixSignal(Signum.SIGINT), new UnixSignal(Signum.SIGTERM) });
            listener.Stop();
            Console.WriteLine("stopped");
            return 0;
        }
    }
}
