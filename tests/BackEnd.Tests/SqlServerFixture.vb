Imports System.Configuration
Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on the port of the SqlDbConnStr connection
''' string before the database tests and stops it after them. The stand-in also stops by itself
''' when this test process ends.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Handle of the started server process, checked for exit while waiting and killed in Dispose.
    ''' </summary>
    Private ReadOnly Server As Process

    Public Sub New()
        Dim source As String = New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("SqlDbConnStr").ConnectionString).DataSource
        ' The data source must be "host,port", and the part after the comma is the port. A data
        ' source without a comma throws here.
        Dim port As Integer = CInt(source.Split(","c)(1))
        Dim dll As String = FindServer()
        ' The current process id goes to --parent. Output and errors are redirected so the error
        ' text can be read if the server dies during start-up.
        Server = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ --port " & port & " --parent " & Process.GetCurrentProcess().Id) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim started As Date = Now
        ' Retries a TCP connection to the port every 200 ms until it is accepted. It fails at once
        ' if the process has exited, and otherwise after 60 seconds.
        Do
            Try
                Using c As New TcpClient("127.0.0.1", port)
                    Exit Do
                End Using
            Catch ex As SocketException
                If Server.HasExited Then Throw New InvalidOperationException("The SQL Server stand-in stopped: " & Server.StandardError.ReadToEnd())
                If (Now - started).TotalSeconds > 60 Then Throw New TimeoutException("The SQL Server stand-in did not start.")
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    ''' <summary>The stand-in's program, built beside this repository's stubs/SqlServer project.</summary>
    Private Shared Function FindServer() As String
        Dim d As DirectoryInfo = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test output folder until a folder holding stubs/SqlServer/bin is
        ' found.
        Do While d IsNot Nothing
            Dim bin As String = Path.Combine(d.FullName, "stubs", "SqlServer", "bin")
            If Directory.Exists(bin) Then
                ' Any build configuration may hold the program, so the most recently written
                ' SqlServer.dll anywhere under bin is taken.
                Return Directory.GetFiles(bin, "SqlServer.dll", SearchOption.AllDirectories).OrderByDescending(Function(f) File.GetLastWriteTimeUtc(f)).First()
            End If
            d = d.Parent
        Loop
        Throw New FileNotFoundException("stubs/SqlServer is not built.")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Server.HasExited Then Server.Kill()
    End Sub
End Class

''' <summary>
''' Binds the collection name "Database" to the fixture. xUnit creates one instance before the first
''' test of any class in that collection, disposes it after the last, and runs these tests one at a
''' time.
''' </summary>
<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of SqlServerFixture)
End Class
