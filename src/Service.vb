' Runs as a Windows service that, on a timer, matches database records against bounce messages
' saved in a folder. Each Elapsed event runs sub_CheckForBadEmails. It queries the pending records
' and reads every file in the folder through fnc_RetrieveTransIDFromEmail. A record is marked bad
' when a bounce other than a full mailbox carries its trans ID, and marked good once TimeInQueue
' minutes pass with no such bounce. sub_CleanBadEmailFolder then prunes the folder. Settings are
' read from appSettings on every run, errors go to the event log and are mailed to developers, and
' bln_Stopped links OnStop to the timer handler.
Imports System
Imports System.Data

Public Class Service
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Hosts a single service instance; ServiceBase.Run blocks until the service control
        ' manager stops it.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    Friend WithEvents obj_Timer As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.obj_Timer = New System.Timers.Timer
        CType(Me.obj_Timer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'obj_Timer
        '
        Me.obj_Timer.AutoReset = False
        Me.obj_Timer.Enabled = True
        Me.obj_Timer.Interval = 10
        '
        'Service
        '
        Me.ServiceName = "ZendeTec"
        CType(Me.obj_Timer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    ''' <summary>
    ''' Set by OnStop and read in the Elapsed handler's Finally, so a run that is still in progress
    ''' when the service stops does not switch the timer back on.
    ''' </summary>
    Private bln_Stopped As Boolean

    Protected Overrides Sub OnStart(ByVal args() As String)

        Try
            Call sub_WriteEventLog("EmailChecker has started", EventLogEntryType.SuccessAudit)
            ' TimerInMinutes is a whole number of minutes, so for example 5 gives an interval of
            ' 300000 ms. If reading or converting the setting throws, the Catch only logs the
            ' message, and the service still reports as started because OnStart does not rethrow.
            Dim TimerInMinutes As Long = System.Configuration.ConfigurationManager.AppSettings("TimerInMinutes")
            'Service timer execution in minutes
            obj_Timer.Interval = (TimerInMinutes * 60000)
            obj_Timer.Start()
        Catch ex As Exception
            Call sub_WriteEventLog(ex.Message, EventLogEntryType.Error)
        Finally
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        ' The flag is set before the timer is stopped, so that a handler finishing afterwards sees
        ' it and leaves the timer disabled.
        bln_Stopped = True
        obj_Timer.Stop()
        Call sub_WriteEventLog("EmailChecker has stopped", EventLogEntryType.SuccessAudit)
    End Sub

    Private Sub obj_Timer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles obj_Timer.Elapsed
        Try
            ' Disabling the timer while working stops a slow run from overlapping the next Elapsed
            ' event. Finally turns it back on even if the work throws, unless the service has stopped.
            obj_Timer.Enabled = False  ' Disable subsequent events.
            ' AutoReset is False, so each Elapsed event fires once. Re-enabling the timer in
            ' Finally restarts the full interval, so runs are spaced one interval after the
            ' previous run ends rather than on a fixed clock.
            Call sub_WriteEventLog("EmailChecker awoke...", EventLogEntryType.SuccessAudit)
            sub_CheckForBadEmails()
        Finally
            obj_Timer.Enabled = Not bln_Stopped   ' Re-enable subsequent events
        End Try
    End Sub

    Private Sub sub_CheckForBadEmails()
        Dim obj_Sql As New Library._Sql
        Dim obj_Email As New Library._Email
        Dim objDS As New DataSet()
        Dim strMessage(), strRowValues() As String
        Dim i As Integer
        Dim MW_TransID As String
        Dim EmailAddress As String
        Dim DealerCode As String
        Dim Comments As String
        Dim bln_MailboxFull As Boolean
        Dim NumMinutes As Integer
        Dim TimeInQueue As Long = System.Configuration.ConfigurationManager.AppSettings("TimeInQueue")
        Dim Time As String
        Dim EmailFromAddress As String = System.Configuration.ConfigurationManager.AppSettings("EmailFrom")
        Dim EmailToDevelopers As String = System.Configuration.ConfigurationManager.AppSettings("EmailTo")
        Dim EmailBCCAddress As String = System.Configuration.ConfigurationManager.AppSettings("EmailBCC")
        Dim BadEmailFolder As String = System.Configuration.ConfigurationManager.AppSettings("BadEmailFolder")
        Dim str_ValidatedTransIDs As String
        ' Collects each trans ID marked good as "-ID", for example "-101-102", for one summary log
        ' entry at the end of the run.
        str_ValidatedTransIDs = ""

        Try
            Dim SQL As String
            Dim file As IO.FileInfo

            If System.Configuration.ConfigurationManager.AppSettings("Debug") = "Y" Then
                Call sub_WriteEventLog("sub_CheckForBadEmails -> Start", EventLogEntryType.Information)
            End If

            Dim DirInfo As New IO.DirectoryInfo(BadEmailFolder)
            ' The folder listing is taken once, before the query, so bounces that arrive during
            ' the run are only seen on the next run.
            Dim FileList As IO.FileInfo() = DirInfo.GetFiles()

            '------------------------------------------
            'Execute the SQL statement to Check for Bad Email Adresses
            '------------------------------------------
            SQL = "stp_echk_FindRecsForBadEmail" & " 3"
            objDS = obj_Sql.ReturnDataset(SQL, 120)

            ' With no rows the sub leaves early, and the folder cleanup is skipped for this run;
            ' Finally still runs.
            If obj_Sql.RecordCount < 1 Then
                Call sub_WriteEventLog("EmailChecker ends execution: no records found.", EventLogEntryType.SuccessAudit)
                Exit Sub
            Else
                If System.Configuration.ConfigurationManager.AppSettings("Debug") = "Y" Then
                    Call sub_WriteEventLog("sub_CheckForBadEmails -> Retrieved records - " & obj_Sql.RecordCount.ToString, EventLogEntryType.Information)
                End If
                obj_Sql.FillArrayWithDataset(objDS, strMessage, _
                   "|")
                If obj_Sql.IsError Then
                    Throw New Exception(obj_Sql.ErrorMessage)
                End If

                '----------------------------------------------------------------
                'Loop through all the responses in the array (strMessage)
                '----------------------------------------------------------------
                For i = LBound(strMessage) To UBound(strMessage)

                    'Retrieve the returned record values
                    strRowValues = Split(strMessage(i), "|")
                    ' Fields are taken by position: trans ID, failure time, email address, dealer
                    ' code. If a row has fewer than four fields, the exception goes to the outer
                    ' Catch, which marks the current trans ID bad and abandons the remaining rows
                    ' and the cleanup.
                    MW_TransID = strRowValues(0)
                    Time = strRowValues(1)
                    EmailAddress = strRowValues(2)
                    DealerCode = strRowValues(3)


                    ' Throwing here sends the current record through the outer Catch, where it is
                    ' marked bad and the developers are mailed.
                    If EmailAddress = "" Then
                        Throw New Exception("Customer email address is empty or null")
                    End If

                    Dim bln_BouncedEmail As Boolean = False
                    For Each file In FileList
                        ' Every file in the snapshot is parsed again for each record. The Comments
                        ' and bln_MailboxFull values are filled in again on every call.
                        Dim str_FileTransID As String = fnc_RetrieveTransIDFromEmail(file.FullName, Comments, bln_MailboxFull)
                        If str_FileTransID = "*" Then
                            file.Delete()
                        End If
                        ' A mailbox-full bounce does not count as a bad address, and its file is
                        ' kept. sub_CleanBadEmailFolder deletes it later by age.
                        If str_FileTransID = MW_TransID And Not bln_MailboxFull Then
                            bln_BouncedEmail = True
                            file.Delete()
                            Exit For
                        End If
                    Next

                    If bln_BouncedEmail = True Then
                        If System.Configuration.ConfigurationManager.AppSettings("Debug") = "Y" Then
                            Call sub_WriteEventLog("sub_CheckForBadEmails -> Bad Email", EventLogEntryType.Information)
                        End If

                        Try
                            ' Single quotes are doubled so the ID stays inside the SQL string
                            ' literal; for example, A'1 becomes 'A''1'.
                            SQL = "stp_echk_UpdateRecsForBadEmail '" & MW_TransID.Replace("'", "''") & "'"
                            obj_Sql.ExecuteSql(SQL, Nothing, CommandType.Text, 120)

                            Call sub_WriteEventLog(EmailAddress & " bad e-mail Address" & Chr(13) & Chr(10) & "TransID=" & MW_TransID & "  DealerCode=" & DealerCode, EventLogEntryType.Warning)

                        Catch ex As Exception
                            Call sub_WriteEventLog("sub_CheckForBadEmails() Error [BAD EMAIL UPDATE]" & Chr(13) & Chr(10) & ex.Message, EventLogEntryType.Error)
                        End Try

                    Else
                        'Get the difference between the Date & Time recorded when lead 
                        'failed and time now
                        NumMinutes = DateDiff(DateInterval.Minute, _
                                        CDate(Time), Now())

                        'Check to see if it has been over "TimeInQueue" Minutes since lead 
                        'failed - If it has, mark the record as good
                        'If it hasn't then ignore and try again next time service wakes up
                        If NumMinutes >= TimeInQueue Then

                            If System.Configuration.ConfigurationManager.AppSettings("Debug") = "Y" Then
                                Call sub_WriteEventLog("sub_CheckForBadEmails -> Good Record", EventLogEntryType.Information)
                            End If

                            Try
                                ' Reached only when no bounce matched and at least TimeInQueue
                                ' minutes have passed. For example, a failure at 10:00 checked at
                                ' 10:45 gives 45, so with TimeInQueue 30 the record is marked
                                ' good, and with 60 it waits for a later run.
                                SQL = "stp_echk_UpdateRecsForGoodEmail '" & MW_TransID.Replace("'", "''") & "'"
                                obj_Sql.ExecuteSql(SQL, Nothing, CommandType.Text, 120)

                                str_ValidatedTransIDs &= "-" & MW_TransID

                            Catch ex As Exception
                                Call sub_WriteEventLog("sub_CheckForBadEmails() Error [GOOD EMAIL UPDATE]" & Chr(13) & Chr(10) & ex.Message, EventLogEntryType.Error)
                            End Try

                       End If

                    End If

                Next

            End If

            ' Runs only after every row has been handled without an exception reaching the outer
            ' Catch.
            sub_CleanBadEmailFolder()

            If str_ValidatedTransIDs <> "" Then
                sub_WriteEventLog("Good Email Address " & Chr(13) & Chr(10) & "TransIDs: " & str_ValidatedTransIDs, EventLogEntryType.Information)
            End If

        Catch ex As Exception
            ' MW_TransID is still Nothing when the failure happens before the first row, for
            ' example an unreadable folder or a failed query. In that case no record is marked.
            If Not String.IsNullOrEmpty(MW_TransID) Then
                Dim SQL As String = "stp_echk_UpdateRecsForBadEmail '" & MW_TransID.Replace("'", "''") & "'"
                obj_Sql.ExecuteSql(SQL, Nothing, CommandType.Text, 120)

            End If

            sub_WriteEventLog("sub_CheckForBadEmails(): " & Chr(13) & Chr(10) & _
                "Transid=" & MW_TransID & Chr(13) & Chr(10) & ex.Message, EventLogEntryType.Error)
            obj_Email.SendEmail(EmailFromAddress, EmailToDevelopers, "EmailChecker Error", _
                "sub_CheckForBadEmails() Error!" & Chr(13) & Chr(10) & "Transid=" & MW_TransID & Chr(13) & Chr(10) & _
                ex.Message & Chr(13) & Chr(10) & "Lead has been marked as invalid. Please check", EmailBCCAddress, Library._Email.__Format.Text, "", "")
        Finally
            obj_Sql = Nothing
            obj_Email = Nothing
            objDS = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Prunes the bounce folder in three ways. It removes files that are not .bad or .eml, files
    ''' more than 60 minutes old, and files whose parse returns "*". Recent bounces that carry a
    ''' trans ID are kept for matching on later runs.
    ''' </summary>
    Private Sub sub_CleanBadEmailFolder()
        Dim obj_Email As New Library._Email
        Dim BadEmailFolder As String = System.Configuration.ConfigurationManager.AppSettings("BadEmailFolder")
        Dim EmailFromAddress As String = System.Configuration.ConfigurationManager.AppSettings("EmailFrom")
        Dim EmailToDevelopers As String = System.Configuration.ConfigurationManager.AppSettings("EmailTo")
        Dim EmailBCCAddress As String = System.Configuration.ConfigurationManager.AppSettings("EmailBCC")
        Dim str_Status As String
        Dim dte_CreatedDate As DateTime
        Try
            If System.Configuration.ConfigurationManager.AppSettings("Debug") = "Y" Then
                Call sub_WriteEventLog("sub_CleanBadEmailFolder -> Start", EventLogEntryType.Information)
            End If


            Dim DirInfo As New IO.DirectoryInfo(BadEmailFolder)
            Dim FileList As IO.FileInfo() = DirInfo.GetFiles()

            If FileList.Length > 0 Then
                For Each file As IO.FileInfo In FileList
                    dte_CreatedDate = file.CreationTime()
                    ' Extensions are compared in upper case, so ".Eml" is kept and ".txt" is
                    ' deleted whatever its age.
                    If file.Extension.ToUpper <> ".BAD" And file.Extension.ToUpper <> ".EML" Then
                        file.Delete()
                    ElseIf DateDiff(DateInterval.Minute, dte_CreatedDate, Now()) > 60 Then
                        file.Delete()
                    Else
                        ' The literal False fills the ByRef mailbox-full argument, so that result
                        ' is discarded here.
                        Dim str_FileTransID As String = fnc_RetrieveTransIDFromEmail(file.FullName, str_Status, False)
                        If str_FileTransID = "*" Then
                            file.Delete()
                        End If
                    End If

                Next
            End If

            If System.Configuration.ConfigurationManager.AppSettings("Debug") = "Y" Then
                Call sub_WriteEventLog("sub_CleanBadEmailFolder -> End", EventLogEntryType.Information)
            End If
        Catch ex As Exception
            sub_WriteEventLog("sub_CleanBadEmailFolder() Error" & Chr(13) & Chr(10) & ex.Message, EventLogEntryType.Error)
            ' Any exception ends the loop, so the files after the failing one are left for the
            ' next run.
            obj_Email.SendEmail(EmailFromAddress, EmailToDevelopers, "Email Checker Service Error", "sub_CleanBadEmailFolder() Error" & Chr(13) & Chr(10) & ex.Message, EmailBCCAddress, Library._Email.__Format.Text, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the trans ID found in a bounce file, or "*" when the file should be discarded. It
    ''' also writes a readable reason into str_Comments and sets bln_MailboxFull for quota-type
    ''' bounces.
    ''' </summary>
    Private Function fnc_RetrieveTransIDFromEmail(ByVal str_FileName As String, ByRef str_Comments As String, Optional ByRef bln_MailboxFull As Boolean = False) As String
        Dim obj_File As New Library._Files
        Dim obj_Email As New Library._Email
        Dim EmailFromAddress As String = System.Configuration.ConfigurationManager.AppSettings("EmailFrom")
        Dim EmailToDevelopers As String = System.Configuration.ConfigurationManager.AppSettings("EmailTo")
        Dim EmailBCCAddress As String = System.Configuration.ConfigurationManager.AppSettings("EmailBCC")
        ' Reset on entry so a value from a previously parsed file never carries over.
        bln_MailboxFull = False
        Dim int_Index, int_IndexEnd, ctr As Integer
        Dim strArray() As String
        Dim EndString As String
        Dim strContents, strContentsOrg, str_ErrorMessage, str_Temp, str_ReturnTransID, str_DiagnosticCode As String
        Dim int_Start, int_End As Integer

        Try
            If System.Configuration.ConfigurationManager.AppSettings("Debug") = "Y" Then
                Call sub_WriteEventLog("fnc_RetrieveTransIDFromEmail -> Start", EventLogEntryType.Information)
            End If


            strContentsOrg = obj_File.ReadFile(str_FileName)
            ' The text is upper-cased here and lowered again before each search, so every phrase
            ' test is case-insensitive.
            strContents = UCase(strContentsOrg)

            ' FindTransIDString is a comma-separated list of markers. They are tried in order, and
            ' the first marker that yields an ID wins.
            strArray = System.Configuration.ConfigurationManager.AppSettings("FindTransIDString").Split(",")
            EndString = System.Configuration.ConfigurationManager.AppSettings("FindEndString")

            'Do not continue processing if the bounce was sent to the repository address
            If strContents.ToLower.IndexOf("repository@store.example") > 0 Then
                Return "*"
            End If


            str_ErrorMessage = ""
            str_DiagnosticCode = ""
            If InStr(1, strContents.ToLower, "diagnostic-code:", CompareMethod.Binary) > 0 Then
                ' 16 is the length of "diagnostic-code:", so extraction starts just past it and
                ' runs to the end of its line (LF or CRLF), or to the end of the text.
                int_Start = InStr(1, strContents.ToLower, "diagnostic-code:", CompareMethod.Binary) + 16
                int_End = InStr(int_Start, strContents & vbLf, vbLf)
                ' The slice comes from the upper-cased text, so the code is upper case and keeps
                ' the space after the colon. For example, if the label starts at position 10,
                ' int_Start is 26, and a line feed at 40 gives 14 characters.
                str_DiagnosticCode = Mid(strContents, int_Start, int_End - int_Start).TrimEnd(Chr(13))
            End If

            ' Only the first phrase found counts, so a bounce that mentions both "mailbox full"
            ' and "spam" is treated as mailbox full.
            If InStr(1, strContents.ToLower, "mailbox_full", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Mailbox full"
                bln_MailboxFull = True
            ElseIf InStr(1, strContents.ToLower, "mailbox full", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Mailbox Full"
                bln_MailboxFull = True
            ElseIf InStr(1, strContents.ToLower, "exceeded storage", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Exceeded storage"
                bln_MailboxFull = True
            ElseIf InStr(1, strContents.ToLower, "quota exceeded", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Quota exceeded"
                bln_MailboxFull = True
            ElseIf InStr(1, strContents.ToLower, " is full. please try", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Mailbox full"
                bln_MailboxFull = True
            ElseIf InStr(1, strContents.ToLower, "this mailbox is full", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Mailbox full"
                bln_MailboxFull = True
            ElseIf InStr(1, strContents.ToLower, "mailbox not found", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Mailbox not found"
            ElseIf InStr(1, strContents.ToLower, "spam", CompareMethod.Binary) > 0 Then
                ' Any occurrence of "spam" anywhere in the file, headers included, selects this
                ' case.
                str_ErrorMessage = "Blocked for spam"
            ElseIf InStr(1, strContents.ToLower, "due to being unable to connect successfully to the destination mail server", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Unable to connect to destination mail server"
            ElseIf InStr(1, strContents.ToLower, "does not allow attachments", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Destination mail server does not allow attachments"
            ElseIf InStr(1, strContents.ToLower, "has been delayed", CompareMethod.Binary) > 0 Then
                str_ErrorMessage = "Delivery to the recipient has been delayed"
                ' A delay notice returns "*" before str_Comments is assigned, so the caller's
                ' value is left unchanged and the caller deletes the file.
                Return "*"
            Else
                ' In this default case bln_MailboxFull stays False, so the caller treats a
                ' matching ID as a bad address.
                str_ErrorMessage = "Delivery to the recipient failed"
            End If

            str_Comments = str_ErrorMessage
            If str_DiagnosticCode.Length > 0 Then
                ' The reason and the code are joined, for example "Mailbox full [ SMTP; 552
                ' QUOTA]".
                str_Comments &= " [" & str_DiagnosticCode & "]"
            End If

            ' Line breaks and tabs are removed so an ID wrapped across lines in the bounce joins
            ' into one run of text before the markers are searched.
            str_Temp = strContents.Replace(Chr(13) & Chr(10), "")
            str_Temp = str_Temp.Replace(Chr(9), "")
            str_Temp = str_Temp.Replace(Chr(13), "")
            str_Temp = str_Temp.Replace(Chr(10), "")
            strContents = str_Temp.ToLower


            'Loop through the possible search strings to find the beginning location of the transID
            For ctr = LBound(strArray) To UBound(strArray)
                int_Index = strContents.IndexOf(strArray(ctr).ToLower)

                ' IndexOf returns -1 when the marker is absent, so the test skips to the next
                ' marker.
                If int_Index > 0 Then
                    'Found the beginning location of the search string
                    'Now locate where the transID ends
                    int_IndexEnd = strContents.IndexOf(EndString, int_Index)
                    If int_IndexEnd > int_Index Then
                        ' IndexOf is zero-based and Mid is one-based, hence the +1. For example, a
                        ' marker at 100 and an end at 120 take 20 characters, the marker plus the
                        ' ID, and the marker is then stripped out.
                        str_ReturnTransID = Mid(strContents.ToLower, int_Index + 1, int_IndexEnd - int_Index)
                        str_ReturnTransID = Replace(str_ReturnTransID, strArray(ctr).ToLower, "").Trim
                        Return str_ReturnTransID
                    End If
                End If
            Next

            ' When no marker and end pair matches, the file carries no usable ID and the callers
            ' delete it.
            Return "*"


        Catch ex As Exception
            ' After an exception the function ends without Return, so it yields Nothing rather
            ' than "*", and the callers do not delete the file for being "*".
            Call sub_WriteEventLog(ex.Message, EventLogEntryType.Error)
            obj_Email.SendEmail(EmailFromAddress, EmailToDevelopers, "Email Checker Service Error", "fnc_RetrieveTransIDFromEmail() Error" & Chr(13) & Chr(10) & ex.Message, EmailBCCAddress, Library._Email.__Format.Text, "", "")
        Finally
            If System.Configuration.ConfigurationManager.AppSettings("Debug") = "Y" Then
                Call sub_WriteEventLog("fnc_RetrieveTransIDFromEmail -> End", EventLogEntryType.Information)
            End If
            obj_File = Nothing
            obj_Email = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Writes the message to the event log that EventLogName names in config.
    ''' </summary>
    Private Sub sub_WriteEventLog(ByVal message As String, ByVal entryType As EventLogEntryType)
        ' A new wrapper is created for each message, and the log name is read from config every
        ' time.
        Dim obj_EventLog As New Library._EventLog
        obj_EventLog.WriteEventLog(System.Configuration.ConfigurationManager.AppSettings("EventLogName"), message, entryType)
        obj_EventLog = Nothing

    End Sub

End Class
