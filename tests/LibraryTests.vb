Imports System.IO
Imports Xunit

<Collection("Servers")>
Public Class SqlTests
    <Fact>
    Public Sub StatementsQueriesAndProceduresRunOnTheServer()
        Dim sql As New Library._Sql
        sql.ExecuteSql("CREATE TABLE Dealers (DealerCode VARCHAR(10), Name VARCHAR(50), Rank INT)")
        Servers.Query("INSERT INTO Dealers VALUES (@p0, @p1, @p2), (@p3, @p4, @p5)", "D1", "North", 1, "D2", "South", 2)
        Assert.Equal(2L, sql.ExecuteSql("UPDATE Dealers SET Rank = Rank + 10"))

        Dim ds As DataSet = sql.ReturnDataset("SELECT DealerCode, Name, Rank FROM Dealers ORDER BY DealerCode")
        Assert.Equal(2L, sql.RecordCount)
        Assert.Equal("DealerCode,Name,Rank", sql.GetColumns(ds))
        Dim rows() As String = Nothing
        Assert.True(sql.FillArrayWithDataset(ds, rows, "|"))
        Assert.Equal({"D1|North|11", "D2|South|12"}, rows)
        Assert.True(sql.FillArrayWithDataset(sql.ReturnDataset("SELECT 'D3', NULL"), rows, "|"))
        Assert.Equal({"D3|"}, rows)

        sql.ExecuteSql("CREATE PROCEDURE stp_test_RankDealer @DealerCode VARCHAR(10), @Rank INT AS UPDATE Dealers SET Rank = @Rank WHERE DealerCode = @DealerCode; RETURN 7")
        Dim parameters() As Library._Sql.StoredProcedureParameters = {
            New Library._Sql.StoredProcedureParameters With {.spName = "@DealerCode", .spType = SqlDbType.VarChar, .spValue = "D2"},
            New Library._Sql.StoredProcedureParameters With {.spName = "@Rank", .spType = SqlDbType.Int, .spValue = 30}}
        Assert.Equal(7, sql.ExecuteSqlWithReturn("stp_test_RankDealer", parameters))
        Assert.Equal("30", sql.GetField("Dealers", "Rank", "DealerCode = 'D2'"))
        sql.ExecuteSql("CREATE PROCEDURE stp_test_Answer AS RETURN 42")
        Assert.Equal(42, sql.ExecuteSqlWithReturn("stp_test_Answer", Nothing, CommandType.StoredProcedure))

        Assert.Equal(1L, sql.UpdateField("Dealers", "Name", "East", "DealerCode = 'D2'"))
        Assert.Equal(1L, sql.UpdateRecords("Dealers", "Name,Rank", "West,40", "DealerCode = 'D1'"))
        Assert.Equal({"D1|West|40", "D2|East|30"}.ToList(),
                     sql.ReturnDataset("SELECT DealerCode || '|' || Name || '|' || Rank FROM Dealers ORDER BY DealerCode").Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToList())
        Assert.Equal(1L, sql.DeleteRecords("Dealers", "Rank > 35"))
        Assert.Equal(1, Servers.Query("SELECT COUNT(*) FROM Dealers")(0))
        Servers.Query("UPDATE Dealers SET Name = NULL")
        Assert.Equal("", sql.GetField("Dealers", "Name", "DealerCode = 'D2'"))
        Assert.True(sql.IsSqlServerAvailable("127.0.0.1"))
        Assert.False(sql.IsError)
    End Sub

    <Fact>
    Public Sub ReturnDatasetFromSPPassesItsParameters()
        Servers.Query("DELETE FROM Leads")
        Servers.Query("INSERT INTO Leads VALUES (@p0, @p1, @p2, NULL, 3), (@p3, @p1, @p4, @p5, 4)", "s1", Now, "a@example.com", "s2", "b@example.com", "D9")
        Dim sql As New Library._Sql
        Dim ds As DataSet = sql.ReturnDatasetFromSP("stp_echk_FindRecsForBadEmail", {New Library._Sql.StoredProcedureParameters With {.spName = "@Status", .spType = SqlDbType.Int, .spValue = 4}})
        Assert.Equal(1L, sql.RecordCount)
        Assert.Equal({"s2", "b@example.com", "D9"}, {ds.Tables(0).Rows(0)(0), ds.Tables(0).Rows(0)(2), ds.Tables(0).Rows(0)(3)})
    End Sub

    <Fact>
    Public Sub ABadStatementSetsTheServersError()
        Dim sql As New Library._Sql
        Assert.Equal(-1L, sql.ExecuteSql("UPDATE NoSuchTable SET x = 1"))
        Assert.True(sql.IsError)
        Assert.Contains("no such table: NoSuchTable", sql.ErrorMessage)
        Assert.Null(sql.ReturnDataset("SELECT FROM"))
        Assert.Equal(-1L, sql.RecordCount)
        Assert.Contains("syntax error", sql.ErrorMessage)
    End Sub
End Class

Public Class FilesTests
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "zendetec-" & Guid.NewGuid().ToString("N"))).FullName

    <Fact>
    Public Sub FilesAreAppendedReadCopiedAndDeleted()
        Dim files As New Library._Files
        Dim a As String = Path.Combine(Folder, "a.txt")
        Dim b As String = Path.Combine(Folder, "b.log")
        Assert.True(files.AppendToFile("one", a))
        Assert.True(files.AppendToFile("two", a))
        Assert.Equal("one" & Environment.NewLine & "two" & Environment.NewLine, files.ReadFile(a))
        Assert.Equal({"one", "two", ""}, files.ReadFileToArray(a, Environment.NewLine))
        Assert.True(files.CopyFile(a, b))
        Assert.True(files.FileExists(b))
        Assert.Equal(New FileInfo(a).Length, files.GetFileDetails(b))
        Assert.Equal(".log", files.GetFileDetails(b, Library._Files.__FileDetails.Extension))
        Assert.Equal(Folder, files.GetFileDetails(b, Library._Files.__FileDetails.Path))
        Assert.True(files.DeleteFile(a))
        Assert.False(files.FileExists(a))
        File.WriteAllText(Path.Combine(Folder, "c.LOG"), "")
        File.WriteAllText(Path.Combine(Folder, "d.txt"), "")
        Assert.True(files.DeleteFiles(Folder, "log"))
        Assert.Equal({"d.txt"}, Directory.GetFiles(Folder).Select(Function(f) Path.GetFileName(f)))
        Assert.True(files.DeleteFiles(Folder))
        Assert.Empty(Directory.GetFiles(Folder))
        Assert.False(files.IsError)
    End Sub

    <Fact>
    Public Sub AMissingFileSetsIsError()
        Dim files As New Library._Files
        Dim missing As String = Path.Combine(Folder, "missing.txt")
        Assert.Null(files.ReadFile(missing))
        Assert.True(files.IsError)
        Assert.Contains("missing.txt", files.ErrorMessage)
        Assert.False(files.CopyFile(missing, Path.Combine(Folder, "copy.txt")))
        Assert.True(files.IsError)
        Assert.Null(files.ReadFileToArray(missing, vbLf))
        Assert.Contains("missing.txt", files.ErrorMessage)
        Assert.False(files.AppendToFile("one", Path.Combine(Folder, "missing", "a.txt")))
        Assert.True(files.IsError)
    End Sub
End Class

<Collection("Servers")>
Public Class EmailTests
    Private ReadOnly Servers As Servers

    Public Sub New(servers As Servers)
        Me.Servers = servers
    End Sub

    <Fact>
    Public Sub AMessageWithBccAndAttachmentReachesTheServer()
        Dim attachment As String = Path.Combine(Servers.Folder, "leads.csv")
        File.WriteAllText(attachment, "1001,D1")
        Assert.True(New Library._Email().SendEmail("from@example.com", "to@example.com", "Leads report", "See the file.", "bcc@example.com", Library._Email.__Format.Text, attachment))
        Dim mail As String = Servers.Mails().Single(Function(m) m.Contains("Subject: Leads report"))
        Assert.Contains("X-RcptTo: to@example.com, bcc@example.com", mail)
        Assert.Contains("leads.csv", mail)
    End Sub

    <Fact>
    Public Sub AMissingSubjectIsRefused()
        Dim email As New Library._Email
        Assert.False(email.SendEmail("from@example.com", "to@example.com", "", "No subject."))
        Assert.True(email.IsError)
        Assert.Equal("Missing 'subject' field", email.ErrorMessage)
    End Sub
End Class

Public Class EventLogTests
    <Fact>
    Public Sub AnEntryLandsInTheLogWithItsType()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zendetec-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & folder)
        Assert.True(New Library._EventLog().WriteEventLog("ZendeTecTest", "A warning", EventLogEntryType.Warning))
        Dim entry As String = File.ReadAllText(Directory.GetFiles(Path.Combine(folder, "ZendeTecTest"), "*.log").Single())
        Assert.Contains("EntryType: 2", entry)
        Assert.Contains("A warning", entry)
        Directory.Delete(folder, True)
    End Sub
End Class
