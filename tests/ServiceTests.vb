Imports System.Configuration
Imports System.IO
Imports Xunit

''' <summary>The built ZendeTec.exe run as users run it: under mono-service, with its own config.</summary>
<Collection("Servers")>
Public Class ServiceTests
    Private ReadOnly Servers As Servers
    Private ReadOnly Folder As String
    Private ReadOnly BadEmail As String
    Private ReadOnly Events As String

    ''' <summary>
    ''' xUnit passes the shared fixture in. Each test gets its own GUID folder beneath it for the
    ''' service's working directory, lock file, bounce folder and event log. Emptying Leads keeps
    ''' one test's rows from affecting another's statuses.
    ''' </summary>
    Public Sub New(servers As Servers)
        Me.Servers = servers
        Folder = Path.Combine(servers.Folder, Guid.NewGuid().ToString("N"))
        ' Path.Combine returns BadEmailFolder unchanged if it is absolute. Only a relative setting
        ' lands under this test's folder.
        BadEmail = Path.Combine(Folder, ConfigurationManager.AppSettings("BadEmailFolder"))
        Events = Path.Combine(Folder, "EventLog")
        Directory.CreateDirectory(BadEmail)
        Servers.Query("DELETE FROM Leads")
    End Sub

    Private Sub Queue(transID As String, minutesAgo As Integer, email As String)
        ' Columns are filled by position: TransID, a time minutesAgo in the past, address, dealer
        ' code "D" plus the TransID, and status 3. For example, Queue("2003", 45, ...) stamps the
        ' row 45 minutes earlier with dealer code D2003.
        Servers.Query("INSERT INTO Leads VALUES (@p0, @p1, @p2, @p3, 3)", transID, Now.AddMinutes(-minutesAgo), email, "D" & transID)
    End Sub

    Private Function Status(transID As String) As Integer
        ' Indexing (0) throws if no row matches. The Object result is converted to Integer on
        ' return.
        Return Servers.Query("SELECT Status FROM Leads WHERE MW_TransID = @p0", transID)(0)
    End Function

    Private Sub Bounce(name As String, text As String)
        ' The blank line separates the header from the body, as in a mail message.
        File.WriteAllText(Path.Combine(BadEmail, name), "From: MAILER-DAEMON@mail.example" & vbCrLf & vbCrLf & text & vbCrLf)
    End Sub

    ''' <summary>The event log's entries, oldest first, each as its file's text.</summary>
    Private Function Entries() As List(Of String)
        Dim log As String = Path.Combine(Events, ConfigurationManager.AppSettings("EventLogName"))
        If Not Directory.Exists(log) Then Return New List(Of String)
        ' Names are sorted as numbers, because text order would put "10.log" before "2.log".
        Return Directory.GetFiles(log, "*.log").OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f))).Select(Function(f) File.ReadAllText(f)).ToList()
    End Function

    ''' <summary>Starts the service, waits until its first tick is over, then stops it with SIGTERM.</summary>
    Private Sub RunService(tickIsOver As Func(Of Boolean))
        Dim exe As String = Path.Combine(Servers.Root, "src", "bin", Servers.Configuration, "net48", "ZendeTec.exe")
        ' With --no-daemon, the started process is the service itself, so its Id is the one that
        ' receives the signal. -d makes Folder its working directory.
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Path.Combine(Folder, "lock") & " -d:" & Folder & " " & exe) With {.UseShellExecute = False}
        ' MONO_EVENTLOG_TYPE=local makes Mono write event log entries as numbered files under
        ' Events, one folder per log name, which Entries reads.
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Events
        Using service As Process = Process.Start(info)
            Dim waited As Integer = 0
            ' The loop waits at most 600 × 100 ms, about 60 seconds. It stops the service even if
            ' the tick never finished, leaving the later assertions to fail.
            While Not tickIsOver() AndAlso waited < 600
                Threading.Thread.Sleep(100)
                waited += 1
            End While
            ' SIGTERM is sent through the kill command because Process.Kill on Unix sends SIGKILL,
            ' which would prevent the "has stopped" entry checked below.
            Process.Start("kill", "-TERM " & service.Id).WaitForExit()
            Assert.True(service.WaitForExit(30000))
        End Using
        Assert.Contains("EntryType: 8", Entries().First(Function(e) e.Contains("EmailChecker has started")))
        Assert.Contains("EmailChecker has stopped", Entries().Last())
    End Sub

    <Fact>
    Public Sub ATickMarksBouncedLeadsBadAndLongQueuedLeadsGoodAndCleansTheFolder()
        Queue("2001", 5, "bounced@example.com")
        Queue("2002", 5, "full@example.com")
        Queue("2003", 45, "good@example.com")
        Queue("2004", 1, "young@example.com")
        Queue("2005", 5, "unix@example.com")
        Bounce("bounced.eml", "Your message [END] was not delivered." & vbCrLf & "Diagnostic-Code: smtp; 550 mailbox not found" & vbCrLf & "TransID: 2001 [END]")
        ' Written without Bounce, with bare LF line endings and no header, so parsing is tested on
        ' text without CRLF.
        File.WriteAllText(Path.Combine(BadEmail, "unix.eml"), "Diagnostic-Code: smtp; 550 user unknown" & vbLf & "TransID: 2005 [END]" & vbLf)
        Bounce("full.eml", "The user's mailbox full." & vbCrLf & "TransID: 2002 [END]")
        Bounce("delayed.eml", "Delivery to this address has been delayed." & vbCrLf & "TransID: 2004 [END]")
        Bounce("repository.bad", "To: repository@store.example" & vbCrLf & "TransID: 2003 [END]")
        Bounce("unknown.eml", "No TransID in here.")
        Bounce("other.txt", "TransID: 2009 [END]")
        Bounce("old.eml", "TransID: 2009 [END]")
        ' Backdated by two hours, this file is old but carries a TransID that matches no row.
        File.SetLastWriteTime(Path.Combine(BadEmail, "old.eml"), Now.AddHours(-2))

        RunService(Function() Entries().Any(Function(e) e.Contains("Good Email Address")))

        ' Traced expectations: 2001 bounced with 550 gives 4; 2002 with mailbox full stays 3;
        ' 2003, queued 45 minutes, gives 5; 2004, delayed and queued 1 minute, stays 3; 2005,
        ' LF-only, gives 4.
        Assert.Equal({4, 3, 5, 3, 4}, {Status("2001"), Status("2002"), Status("2003"), Status("2004"), Status("2005")})
        ' Of the eight files written, only full.eml may survive the tick. That includes the .txt
        ' and .bad names being removed.
        Assert.Equal({"full.eml"}, Directory.GetFiles(BadEmail).Select(Function(f) Path.GetFileName(f)))
        Assert.DoesNotContain(Entries(), Function(e) e.Contains("EntryType: 1"))
        Dim bad As String = Entries().Single(Function(e) e.Contains("bounced@example.com bad e-mail Address"))
        Assert.Contains("EntryType: 2", bad)
        ' The bad-address entry puts CRLF before the TransID line, with two spaces before
        ' DealerCode.
        Assert.Contains("bounced@example.com bad e-mail Address" & vbCr & vbLf & "TransID=2001  DealerCode=D2001", bad)
        Assert.Contains("TransIDs: -2003", Entries().Single(Function(e) e.Contains("Good Email Address")))
    End Sub

    <Fact>
    Public Sub ALeadWithNoEmailAddressIsMarkedBadAndTheDevelopersAreMailed()
        Queue("3001", 5, Nothing)

        ' The tick is considered over once a developer mail naming Transid=3001 reaches the mail
        ' server.
        RunService(Function() Servers.Mails().Any(Function(m) m.Contains("Transid=3001")))

        Assert.Equal(4, Status("3001"))
        Dim failure As String = Entries().Single(Function(e) e.Contains("Customer email address is empty or null"))
        Assert.Contains("EntryType: 1", failure)
        Assert.Contains("Transid=3001", failure)
        Dim mail As String = Servers.Mails().Single(Function(m) m.Contains("Transid=3001"))
        Assert.Contains("Subject: EmailChecker Error", mail)
        ' The mail server's handler adds the X-RcptTo header from the envelope, so this checks
        ' that the recipient equals the EmailTo setting.
        Assert.Contains("X-RcptTo: " & ConfigurationManager.AppSettings("EmailTo"), mail)
        Assert.Contains("Lead has been marked as invalid", mail)
    End Sub

    <Fact>
    Public Sub InstallutilInstallsAndUninstallsTheService()
        Dim folder As String = Path.Combine(Servers.Root, "src", "bin", Servers.Configuration, "net48")
        For Each command As String() In {New String() {"ZendeTec.exe", "OnCommitted"}, New String() {"/u ZendeTec.exe", "OnAfterUninstall"}}
            ' Installing runs first and uninstalling second, each from the build folder. Each must
            ' exit with 0 and print its installer event name.
            Dim info As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe " & command(0)) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = folder}
            Using installutil As Process = Process.Start(info)
                ' Reading all output before WaitForExit keeps a full pipe buffer from blocking
                ' installutil forever.
                Dim output As String = installutil.StandardOutput.ReadToEnd()
                installutil.WaitForExit()
                Assert.Equal(0, installutil.ExitCode)
                Assert.Contains(command(1), output)
            End Using
        Next
    End Sub
End Class
