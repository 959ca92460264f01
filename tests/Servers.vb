Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Configuration
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Starts what the service and its library talk to, once for every test in the "Servers"
''' collection: the SQL Server stand-in on a new database made from src/ZendeTec.sql, and Debian's
''' aiosmtpd keeping each message it receives under Mail/new. Both listen where src/App.config points.
''' </summary>
Public Class Servers
    Implements IDisposable

    ''' <summary>
    ''' FindRoot runs once per test run, so the fixture and ServiceTests share the same repository
    ''' root for locating the built stub, the SQL script and the service.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' The build configuration of the test assembly, taken from its AssemblyConfigurationAttribute,
    ''' picks the matching bin subfolder of the other built projects.
    ''' </summary>
    Public Shared ReadOnly Configuration As String = GetType(Servers).Assembly.GetCustomAttributes(GetType(Reflection.AssemblyConfigurationAttribute), False)(0).Configuration
    ''' <summary>
    ''' A GUID in "N" format gives each fixture its own folder, holding the database file and
    ''' received mail; Dispose deletes it with all its contents.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "zendetec-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly MailFolder As String = Path.Combine(Folder, "Mail")
    ''' <summary>
    ''' Every process launched by Start is kept here, so Dispose can end them.
    ''' </summary>
    Private ReadOnly Started As New List(Of Process)

    Public Sub New()
        Directory.CreateDirectory(Folder)
        ' Start returns only once something accepts connections on port 1433, so the database
        ' exists before any test runs Query.
        Start("dotnet", Path.Combine(Root, "stubs", "SqlServer", "bin", Configuration, "net10.0", "SqlServer.dll") & " " &
              Path.Combine(Folder, "zendetec.db") & " " & Path.Combine(Root, "src", "ZendeTec.sql"), 1433)
        ' The mail server takes its port from the same smtp mailSettings section of this
        ' assembly's config, so senders using that section reach it.
        Dim smtp As SmtpSection = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp")
        ' The Mailbox handler stores each message as a maildir file under MailFolder, which is why
        ' Mails reads the "new" subfolder.
        Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & smtp.Network.Port & " -c aiosmtpd.handlers.Mailbox " & MailFolder, smtp.Network.Port)
    End Sub

    Private Shared Function FindRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "src", "ZendeTec.sql"))
            ' BaseDirectory ends with a separator, and GetDirectoryName of "a/b/" returns "a/b".
            ' Trimming first makes each pass climb exactly one level.
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    Private Sub Start(program As String, arguments As String, port As Integer)
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Started.Add(Process.Start(info))
        ' The loop polls up to 300 times with 100 ms sleeps, about 30 seconds plus connect time.
        ' The first successful connection returns at once and leaves the process running.
        For attempt As Integer = 1 To 300
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException(program & " " & arguments & " did not listen on port " & port)
    End Sub

    ''' <summary>Runs SQL of the tests' own, its values as parameters, and returns the first column of each row.</summary>
    Public Shared Function Query(sql As String, ParamArray values() As Object) As List(Of Object)
        ' Each call opens and closes its own connection, using the test config's SQLConnStr
        ' setting.
        Using connection As New SqlConnection(System.Configuration.ConfigurationManager.AppSettings("SQLConnStr"))
            connection.Open()
            Using command As New SqlCommand(sql, connection)
                For i As Integer = 0 To values.Length - 1
                    ' Values are bound by position as @p0, @p1 and so on. For example, Query("...
                    ' WHERE MW_TransID = @p0", "2001") binds "2001" to @p0.
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Dim result As New List(Of Object)
                Using reader As SqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' Only the first column is kept. A statement with no result set, such as
                        ' DELETE, yields an empty list.
                        result.Add(reader(0))
                    End While
                End Using
                Return result
            End Using
        End Using
    End Function

    ''' <summary>The messages aiosmtpd has received, each as its text.</summary>
    Public Function Mails() As List(Of String)
        Dim received As String = Path.Combine(MailFolder, "new")
        ' Before the first message arrives, the maildir may not exist yet, so no messages is
        ' returned as an empty list.
        If Not Directory.Exists(received) Then Return New List(Of String)
        Return Directory.GetFiles(received).Select(Function(f) File.ReadAllText(f)).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In Started
            If Not p.HasExited Then p.Kill()
            ' Waiting after Kill lets each process exit before the recursive delete below removes
            ' the files it used.
            p.WaitForExit()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' xUnit builds one Servers for all test classes marked Collection("Servers") and disposes it after
''' them. Tests in one collection do not run in parallel, so they can share the database.
''' </summary>
<CollectionDefinition("Servers")>
Public Class ServersCollection
    Implements ICollectionFixture(Of Servers)
End Class
