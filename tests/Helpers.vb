Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Starts the SQL Server stand-in on a new database file for the tests of the "Database" collection;
' outside that collection nothing listens at ConDB_APS, so the database is unreachable there.
Public Class DatabaseFixture
    Implements IDisposable

    Private ReadOnly _server As Process

    Public Sub New()
        Dim dbFile As String = Path.GetTempFileName()
        _server = Process.Start(New ProcessStartInfo("mono", "SqlServer.exe 14331 " & dbFile) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        _server.StandardOutput.ReadLine()
        ' Failed opens from the tests run before leave the pool refusing at once for a while.
        SqlConnection.ClearAllPools()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        _server.WaitForExit()
        SqlConnection.ClearAllPools()
    End Sub
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class

Public Module Helpers

    ' Runs a statement on ConDB_APS with its values bound as @p0, @p1, ... and returns the first value.
    Public Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("ConDB_APS").ConnectionString)
            conn.Open()
            Dim cmd As New SqlCommand(text, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' The daily file that clsLog4Net.LogToFile appends to.
    Public Function LogFileText() As String
        Dim name As String = "EAI_" & Format(Now, "yyMMdd") & ".log"
        Return If(File.Exists(name), File.ReadAllText(name), "")
    End Function

    ' Mono builds ConfigurationManager.AppSettings anew from its loaded configuration at each call and
    ' never reloads the file, so the tests change the loaded configuration itself.
    Public Sub SetAppSetting(ByVal key As String, ByVal value As String)
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", flags).GetValue(Nothing)
        Dim config As Configuration = CType(system.GetType().GetProperty("Configuration", flags).GetValue(system), Configuration)
        config.AppSettings.Settings(key).Value = value
    End Sub
End Module
