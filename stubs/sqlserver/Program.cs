// Stand-in for SQL Server (see README): runs the scripts named on the command line, then serves TDS on
// 127.0.0.1 (port 1433 unless --port says otherwise), one thread a connection, data in memory until stopped.
using System.Net;
using System.Net.Sockets;
using SqlServerStandIn;

int port = 1433;
var engine = new Engine();
for (int i = 0; i < args.Length; i++)
{
    if (args[i] == "--port") { port = int.Parse(args[++i]); continue; }
    try { engine.RunScript(File.ReadAllText(args[i])); }
    catch (Exception e) { Console.Error.WriteLine($"{args[i]}: {e.Message}"); return 1; }
}
var listener = new TcpListener(IPAddress.Loopback, port);
listener.Start();
Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
while (true)
{
    var client = listener.AcceptTcpClient();
    new Thread(() => new TdsConnection(engine, client).Run()) { IsBackground = true }.Start();
}
