Imports System.Configuration
Imports System.Data.SqlClient
Imports EAI_Utils
Imports Xunit

''' <summary>
''' xUnit runs classes in the same named collection one after another, not in parallel, so tests
''' that clear and fill the shared tables do not interfere with each other.
''' </summary>
<Collection("Database")>
Public Class DatabaseTests

    ''' <summary>
    ''' This is the connection string passed explicitly to the overloads that take one; the
    ''' one-argument overloads are exercised alongside it.
    ''' </summary>
    Private ReadOnly _aps As String = ConfigurationManager.ConnectionStrings("ConDB_APS").ConnectionString

    <Fact>
    Public Sub QueriesThroughEachCall()
        Sql("CREATE TABLE IF NOT EXISTS yard (code TEXT, name TEXT, lanes INTEGER)")
        ' The apostrophe in "O'Hare" checks that a value holding a quote survives the round trip
        ' through the database unchanged.
        Sql("INSERT INTO yard VALUES (@p0, @p1, @p2)", "AE", "O'Hare", 12)
        Sql("INSERT INTO communication_info VALUES (@p0, @p1, @p2, @p3)", "SYS", "Yard", "in", "yard@example.com")
        Dim db As New clsDBcalls
        Dim ds As DataSet = db.funReturnDataSet("SELECT code, name, lanes FROM yard WHERE code = 'AE'")
        Assert.Equal("O'Hare", ds.Tables(0).Rows(0)("name"))
        ' The lanes value comes back as a Long (12L), not an Integer, so this assertion depends on
        ' the column being returned as a 64-bit integer.
        Assert.Equal(12L, ds.Tables(0).Rows(0)("lanes"))
        Assert.Equal(1, db.funReturnDataSet(_aps, "SELECT * FROM yard").Tables(0).Rows.Count)
        ds = db.funReturnDataSetWithSP(_aps, "usp_EAI_Get_Communication_Info", New List(Of SqlParameter) From {
            New SqlParameter("@system", "SYS"), New SqlParameter("@message_type", "Yard"), New SqlParameter("@direction", "in")})
        Assert.Equal("yard@example.com", ds.Tables(0).Rows(0)(0))
        ' The scalar is asserted as the string "12", so funReturnScalar evidently hands back its
        ' result as text.
        Assert.Equal("12", db.funReturnScalar("SELECT lanes FROM yard"))
        Assert.Equal("AE", db.funReturnScalar(_aps, "SELECT code FROM yard"))
        ' The one-argument funRunUSP is expected to return the text "1" and the two-argument
        ' overload the number 1, so the two overloads give different result types for the same
        ' affected-row count.
        Assert.Equal("1", db.funRunUSP("UPDATE yard SET lanes = 13"))
        Assert.Equal(1, db.funRunUSP(_aps, "DELETE FROM yard"))
    End Sub

    <Fact>
    Public Sub FailingStatementGivesDefaultsAndLogsError()
        Dim db As New clsDBcalls
        Sql("DELETE FROM eai_log")
        ' Each failing call must fall back to a default (a DataSet with no tables, Nothing, 0)
        ' rather than throw. The final count expects exactly three ERROR rows that mention the
        ' table, one per call.
        Assert.Equal(0, db.funReturnDataSet("SELECT * FROM no_such_table").Tables.Count)
        Assert.Null(db.funReturnScalar("SELECT * FROM no_such_table"))
        Assert.Equal(0, db.funRunUSP(_aps, "DELETE FROM no_such_table"))
        Assert.Equal(3L, CLng(Sql("SELECT COUNT(*) FROM eai_log WHERE mode = 'ERROR' AND message LIKE '%no_such_table%'")))
    End Sub

    <Fact>
    Public Sub LogsByLogMode()
        Dim log As New clsLog4Net
        Sql("DELETE FROM eai_log")
        Try
            ' In Info mode the debug message must be dropped: the expected log has no "debug in
            ' info mode". The Finally block puts Debug back even if an assertion or call fails, so
            ' later tests still log everything.
            SetAppSetting("Log_Mode", "Info")
            log.LogDebug("debug in info mode")
            log.LogInfo("info in info mode")
            log.LogError("error's text")
            SetAppSetting("Log_Mode", "Debug")
            log.LogDebug("debug in debug mode")
        Finally
            SetAppSetting("Log_Mode", "Debug")
        End Try
        Assert.Equal("EAI_Tests|INFO|info in info mode;EAI_Tests|ERROR|error's text;EAI_Tests|DEBUG|debug in debug mode",
                     Sql("SELECT group_concat(logger || '|' || mode || '|' || message, ';') FROM (SELECT * FROM eai_log ORDER BY id)"))
    End Sub

    <Fact>
    Public Sub QueuesCancelMailToTheBranchOrTheFallbackAddress()
        ' B1 has an address and B2 an empty one, so the two calls below cover the branch address
        ' and the fallback to communication_info.
        Sql("INSERT INTO email_address VALUES ('NORREZA', 'Assignment_Cancel_alert', 'out', @p0, @p1, @p2)", "B1", "Branch 1", "b1@example.com")
        Sql("INSERT INTO email_address VALUES ('NORREZA', 'Assignment_Cancel_alert', 'out', @p0, @p1, @p2)", "B2", "Branch 2", "")
        Sql("INSERT INTO communication_info VALUES ('NORREZA', 'Assignment_Cancel_alert', 'out', @p0)", "alerts@example.com")
        Dim mail As New clsSendMail
        Assert.Equal("0|", mail.sendCancelEmail("Cancel 1", "Body's 1", 1, " B1 "))
        Assert.Equal("b1@example.com|EAI_Support|Cancel 1|Body's 1", Sql("SELECT mail_to || '|' || mail_from || '|' || subject || '|' || message FROM mail_out ORDER BY id DESC LIMIT 1"))
        Assert.Equal("0|", mail.sendCancelEmail("Cancel 2", "Body 2", 1, "B2"))
        Assert.Equal("alerts@example.com", Sql("SELECT mail_to FROM mail_out ORDER BY id DESC LIMIT 1"))
        ' For the fallback case the stored message is expected to start with the body followed
        ' directly by "<html>".
        Assert.StartsWith("Body 2<html>", CStr(Sql("SELECT message FROM mail_out ORDER BY id DESC LIMIT 1")))
    End Sub

    <Fact>
    Public Sub QueuesMailThroughTheDatabase()
        Dim mail As New clsSendMail
        Assert.Equal("0", mail.SendMailByDB(_aps, "to@example.com", "from@example.com", "It's queued", "Text", "a.txt"))
        Assert.Equal("to@example.com|from@example.com|It's queued|Text|a.txt", Sql("SELECT mail_to || '|' || mail_from || '|' || subject || '|' || message || '|' || attachment FROM mail_out ORDER BY id DESC LIMIT 1"))
        ' Port 1 on the local machine accepts no connection, and Connect Timeout=2 keeps the
        ' failure quick; the failure must give "-1", not an exception.
        Assert.Equal("-1", mail.SendMailByDB("Data Source=127.0.0.1,1;Connect Timeout=2;User ID=x;Password=x", "to@example.com", "f", "s", "m", ""))
    End Sub
End Class
