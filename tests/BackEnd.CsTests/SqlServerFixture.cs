using System;
using System.Configuration;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using Xunit;

namespace BackEnd.CsTests
{
    /// <summary>
    /// Starts the SQL Server stand-in (stubs/SqlServer) on the port of the SqlDbConnStr connection
    /// string before the database tests and stops it after them. The stand-in also stops by itself
    /// when this test process ends.
    /// </summary>
    public sealed class SqlServerFixture : IDisposable
    {
        readonly Process _server;

        public SqlServerFixture()
        {
            string source = new SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings["SqlDbConnStr"].ConnectionString).DataSource;
            int port = int.Parse(source.Split(',')[1]);
            _server = Process.Start(new ProcessStartInfo("dotnet", "\"" + FindServer() + "\" --port " + port + " --parent " + Process.GetCurrentProcess().Id)
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
            });
            var started = DateTime.Now;
            while (true)
            {
                try { using (new TcpClient("127.0.0.1", port)) break; }
                catch (SocketException)
                {
                    if (_server.HasExited) throw new InvalidOperationException("The SQL Server stand-in stopped: " + _server.StandardError.ReadToEnd());
                    if ((DateTime.Now - started).TotalSeconds > 60) throw new TimeoutException("The SQL Server stand-in did not start.");
                    System.Threading.Thread.Sleep(200);
                }
            }
        }

        /// <summary>The stand-in's program, built beside this repository's stubs/SqlServer project.</summary>
        static string FindServer()
        {
            for (var d = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); d != null; d = d.Parent)
            {
                string bin = Path.Combine(d.FullName, "stubs", "SqlServer", "bin");
                if (Directory.Exists(bin))
                    return Directory.GetFiles(bin, "SqlServer.dll", SearchOption.AllDirectories).OrderByDescending(File.GetLastWriteTimeUtc).First();
            }
            throw new FileNotFoundException("stubs/SqlServer is not built.");
        }

        public void Dispose()
        {
            if (!_server.HasExited) _server.Kill();
        }
    }

    [CollectionDefinition("Database")]
    public class DatabaseCollection : ICollectionFixture<SqlServerFixture> { }

    /// <summary>Plain SQL on the test database, for the rows a test sets up and the checks it makes.</summary>
    static class Db
    {
        public static SqlConnection Connection() => new SqlConnection(ConfigurationManager.ConnectionStrings["SqlDbConnStr"].ConnectionString);

        public static int Exec(string sql, params object[] values)
        {
            using (var cn = Connection())
            using (var cm = Command(sql, cn, values)) { cn.Open(); return cm.ExecuteNonQuery(); }
        }

        public static object Value(string sql, params object[] values)
        {
            using (var cn = Connection())
            using (var cm = Command(sql, cn, values)) { cn.Open(); return cm.ExecuteScalar(); }
        }

        /// <summary>The values are bound to @p0, @p1, ...</summary>
        static SqlCommand Command(string sql, SqlConnection cn, object[] values)
        {
            var cm = new SqlCommand(sql, cn);
            for (int i = 0; i < values.Length; i++) cm.Parameters.AddWithValue("@p" + i, values[i] ?? DBNull.Value);
            return cm;
        }
    }
}
