' Runs SQL Server queries, stored procedures and non-query commands through SqlClient, and tries
' them again after timeouts. Each query method opens its own connection with OpenDB, runs one
' command, and closes the connection in a Finally block through CloseDB. OpenDB and the query
' methods both loop on CheckDBTimeout, which gets its code from ErrorNumber, so a timeout earns
' another attempt and any other failure ends the loop. Failures inside these loops are logged, not
' thrown, so callers get an empty or default result instead.
Imports System.Data.SqlClient
Imports System.Configuration

Namespace EAI_Utils
Public Class clsDBcalls

    ''' <summary>
    ''' Every method here uses this for error logging, and each failed attempt writes one entry.
    ''' </summary>
    Public log As New clsLog4Net


    ''' <summary>
    ''' The caller gets the open connection through conn and must close it. The function returns
    ''' False once CheckDBTimeout refuses another try, and conn may then still hold the unopened
    ''' connection from the last attempt.
    ''' </summary>
    Public Function OpenDB(ByVal connstring As String, ByRef conn As SqlConnection, ByRef sMethod As String) As Boolean
        Dim iRetries As Integer = 0
        Dim iErrNum As Integer = 0

        ' The number of the last failure feeds CheckDBTimeout, which decides whether a failed open
        ' is tried again.
        Do While CheckDBTimeout(iRetries, iErrNum)
            Try
                conn = New SqlConnection(connstring)
                conn.Open()

                Return True
            Catch ex As Exception
                iErrNum = ErrorNumber(ex)
                log.LogError("Open DB Error: " & ex.Message & " " & ex.StackTrace)
            End Try
        Loop

        Return False
    End Function


    Private Sub CloseDB(ByRef con As SqlConnection, Optional ByRef reader As SqlDataReader = Nothing)
        ' Errors while closing are ignored, so cleanup in a Finally block cannot replace the
        ' outcome of the Try. A reader or connection that is Nothing is skipped.
        On Error Resume Next

        If Not IsNothing(reader) Then reader.Close()
        If Not IsNothing(con) Then con.Close()
    End Sub

    ''' <summary>
    ''' The first call always allows an attempt. Later calls retry only while ErrNum equals the
    ''' checked code, the timeout that ErrorNumber reports, up to 9 attempts in all, and stop on
    ''' any other code.
    ''' </summary>
    Private Function CheckDBTimeout(ByRef iRetries As Integer, ByRef ErrNum As Integer) As Boolean
        If iRetries = 0 Then
            ' The first attempt is counted, so iRetries is already 1 when the first failure comes
            ' back.
            iRetries = iRetries + 1
            CheckDBTimeout = True
        ElseIf ErrNum = -2147217871 Then
            iRetries = iRetries + 1
            If iRetries < 10 Then
                CheckDBTimeout = True
            Else
                CheckDBTimeout = False
            End If
        Else
            CheckDBTimeout = False
        End If
    End Function

    ''' <summary>
    ''' The OLE DB timeout code for a SqlClient timeout (error number -2), else Err's number.
    ''' </summary>
    Private Function ErrorNumber(ByVal ex As Exception) As Integer
        If TypeOf ex Is SqlException AndAlso CType(ex, SqlException).Number = -2 Then Return -2147217871
        Return Err.Number
    End Function


    Public Function funReturnDataSet(ByVal sql As String) As System.Data.DataSet
        Dim connString As String
        ' Reads the ConDB_APS connection string from configuration. A missing entry throws here,
        ' outside any retry loop.
        connString = ConfigurationManager.ConnectionStrings("ConDB_APS").ConnectionString
        funReturnDataSet = funReturnDataSet(connString, sql)
    End Function

    Public Function funReturnDataSet(ByVal connString As String, ByVal sql As String) As System.Data.DataSet
        Dim oConn As SqlConnection
        Dim iRetries As Integer = 0
        Dim iErrNum As Integer = 0
        Dim ds As New DataSet

        ' This loop retries only failures of the command itself. A failed OpenDB has already used
        ' up its own retries, so Exit Do stops here, and the Finally block still closes the
        ' connection on both Return and Exit Do.
        Do While CheckDBTimeout(iRetries, iErrNum)
            Try

                If OpenDB(connString, oConn, "Load") = False Then Exit Do
                ' The optional EAI_Utils_DBTimeout setting is converted to seconds as an Integer.
                ' A missing key reads as Nothing, which VB compares equal to "", so the command
                ' keeps its default timeout.
                Dim oCmd As New SqlCommand(sql, oConn)
                'check if cmd has web.config CommandTimeout value
                If Not ConfigurationManager.AppSettings("EAI_Utils_DBTimeout") = "" Then oCmd.CommandTimeout = ConfigurationManager.AppSettings("EAI_Utils_DBTimeout")
                Dim da As New SqlDataAdapter(oCmd)
                da.Fill(ds)
                Return ds
            Catch ex As Exception
                iErrNum = ErrorNumber(ex)
                log.LogError("funreturn Dataset Error: " & ex.Message & " " & ex.StackTrace & ", sql =  " & sql)
            Finally
                CloseDB(oConn)
            End Try
        Loop

        ' Reached only when every attempt fails or OpenDB gives up. The caller still gets a
        ' DataSet and sees the failure only in the log.
        Return ds
    End Function

    Public Function funReturnDataSetWithSP(ByVal connString As String, ByVal storedProcName As String, ByVal sqlParams As List(Of SqlParameter)) As System.Data.DataSet
        Dim oConn As SqlConnection
        Dim iRetries As Integer = 0
        Dim iErrNum As Integer = 0
        Dim ds As New DataSet

        ' Same retry pattern as funReturnDataSet, except that the command runs storedProcName as a
        ' stored procedure with the supplied parameters.
        Do While CheckDBTimeout(iRetries, iErrNum)
            Try

                If OpenDB(connString, oConn, "Load") = False Then Exit Do
                Dim oCmd As New SqlCommand(storedProcName, oConn)
                oCmd.CommandType = CommandType.StoredProcedure

                ' Parameters are added in list order; an empty list runs the procedure with none.
                For Each sqlParam In sqlParams
                    oCmd.Parameters.Add(sqlParam)
                Next

                Dim logger As String = ConfigurationManager.AppSettings("logger")

                'check if cmd has web.config CommandTimeout value
                If Not ConfigurationManager.AppSettings("EAI_Utils_DBTimeout") = "" Then oCmd.CommandTimeout = ConfigurationManager.AppSettings("EAI_Utils_DBTimeout")
                Dim da As New SqlDataAdapter(oCmd)
                da.Fill(ds)

                Return ds

            Catch ex As Exception
                iErrNum = ErrorNumber(ex)
                log.LogError("funreturn Dataset Error: " & ex.Message & " " & ex.StackTrace & ", sql =  " & storedProcName)
            Finally
                CloseDB(oConn)
            End Try
        Loop
        Return ds
    End Function


    Public Function funReturnScalar(ByVal sql As String) As String
        Dim connString As String
        connString = ConfigurationManager.ConnectionStrings("ConDB_APS").ConnectionString
        Return funReturnScalar(connString, sql)
    End Function

    Public Function funReturnScalar(ByVal connString As String, ByVal sql As String) As String
        Dim oConn As SqlConnection
        Dim iRetries As Integer = 0
        Dim iErrNum As Integer = 0

        Do While CheckDBTimeout(iRetries, iErrNum)
            Try

                If OpenDB(connString, oConn, "Load") = False Then Exit Do
                Dim oCmd As New SqlCommand(sql, oConn)
                ' The reset is needed because this loop has no Return. After a success,
                ' CheckDBTimeout sees 0 instead of the timeout code and ends the loop. Example:
                ' the first try times out and sets -2147217871, the second try succeeds, the code
                ' goes back to 0, and the loop stops.
                iErrNum = 0
                ' The Object result is converted to String. A query with no rows gives Nothing,
                ' and Nothing is also returned when every attempt fails.
                funReturnScalar = oCmd.ExecuteScalar()
            Catch ex As Exception
                iErrNum = ErrorNumber(ex)
                log.LogError("funreturn Scalar Error: " & ex.Message & " " & ex.StackTrace & ", sql =  " & sql)
            Finally
                CloseDB(oConn)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' Returns the row count from the Integer overload, converted to text.
    ''' </summary>
    Public Function funRunUSP(ByVal sql As String) As String
        Dim connString As String
        connString = ConfigurationManager.ConnectionStrings("ConDB_APS").ConnectionString
        Return funRunUSP(connString, sql)
    End Function

    Public Function funRunUSP(ByVal connString As String, ByVal sql As String) As Integer
        Dim oConn As SqlConnection
        Dim iRetries As Integer = 0
        Dim iErrNum As Integer = 0

        Do While CheckDBTimeout(iRetries, iErrNum)
            Try

                If OpenDB(connString, oConn, "Load") = False Then Exit Do
                Dim oCmd As New SqlCommand(sql, oConn)
                ' ExecuteNonQuery gives the number of rows affected, or -1 when the statement
                ' reports none.
                Dim result As Integer = oCmd.ExecuteNonQuery()

                Return result
            Catch ex As Exception
                iErrNum = ErrorNumber(ex)
                log.LogError("funreturn Scalar Error: " & ex.Message & " " & ex.StackTrace)
            Finally
                CloseDB(oConn)
            End Try
        Loop
        ' 0 also comes back when every attempt fails, the same value as a command that changed no
        ' rows.
        Return 0
    End Function


End Class
End Namespace
