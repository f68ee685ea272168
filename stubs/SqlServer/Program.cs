// Stands in for SQL Server: listens on 127.0.0.1 (--port, default 14333), loads the database scripts
// of the db folder (--db, default the repository's db/) into in-memory catalogs, and serves TDS
// clients one request at a time. It stops when the process named by --parent ends, or on SHUTDOWN.
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn;

static class Program
{
    static int Main(string[] args)
    {
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);
        int port = 14333, parent = 0;
        string db = null;
        for (int i = 0; i < args.Length; i++)
        {
            switch (args[i])
            {
                case "--port": port = int.Parse(args[++i]); break;
                case "--db": db = args[++i]; break;
                case "--parent": parent = int.Parse(args[++i]); break;
            }
        }
        db ??= FindDbFolder();
        var engine = new Engine();
        try { if (db != null) engine.LoadScripts(db); }
        catch (Exception ex) { Console.Error.WriteLine("SQL Server stand-in: loading " + db + " failed: " + ex.Message); return 2; }

        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        var stopped = new ManualResetEventSlim();
        void Stop() { stopped.Set(); try { listener.Stop(); } catch { } }
        if (parent > 0)
            new Thread(() =>
            {
                try { Process.GetProcessById(parent).WaitForExit(); } catch (ArgumentException) { }
                Stop();
            }) { IsBackground = true }.Start();
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{port}");
        Console.Out.Flush();
        while (!stopped.IsSet)
        {
            TcpClient client;
            try { client = listener.AcceptTcpClient(); }
            catch (SocketException) { break; }
            catch (ObjectDisposedException) { break; }
            client.NoDelay = true;
            new Thread(() => new TdsSession(client, engine, Stop).Run()) { IsBackground = true }.Start();
        }
        return 0;
    }

    /// <summary>The db folder beside stubs/, found from the program's own folder upwards.</summary>
    static string FindDbFolder()
    {
        for (var d = new DirectoryInfo(AppContext.BaseDirectory); d != null; d = d.Parent)
        {
            string candidate = Path.Combine(d.FullName, "db");
            if (Directory.Exists(candidate) && Directory.Exists(Path.Combine(d.FullName, "stubs"))) return candidate;
        }
        return null;
    }
}
