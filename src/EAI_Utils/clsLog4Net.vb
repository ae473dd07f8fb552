' Writes log messages through a database stored procedure and falls back to a daily text file when
' that call fails. Log_Mode from app settings filters the levels: Debug passes all three, Info
' passes info and errors, and any other value passes errors only.
Imports System.Configuration
Imports System.IO

Namespace EAI_Utils
Public Class clsLog4Net

    Public Sub LogDebug(ByVal Message As String)

        Dim strLogMode As String = ConfigurationManager.AppSettings("Log_Mode")
        If UCase(strLogMode) = UCase("Debug") Then
            LogIntoDb(Message, UCase("Debug"))
        End If

    End Sub

    Public Sub LogInfo(ByVal Message As String)

        Dim strLogMode As String = ConfigurationManager.AppSettings("Log_Mode")
        If UCase(strLogMode) = UCase("Info") Or UCase(strLogMode) = UCase("Debug") Then
            LogIntoDb(Message, UCase("Info"))
        End If

    End Sub

    Public Sub LogError(ByVal Message As String)

        LogIntoDb(Message, UCase("Error"))

    End Sub

    Private Sub LogIntoDb(ByVal Message As String, ByVal mode As String)

        Dim sqlcon As String = ConfigurationManager.ConnectionStrings("ConDB_APS").ConnectionString
        Dim intReturn As Integer
        Dim sqlstmt As String

        ' Doubling apostrophes keeps the message inside its quoted SQL literal. The fallback file
        ' receives this doubled text, so "it's" appears there as "it''s".
        Message = Replace(Message, "'", "''")
        sqlstmt = "usp_EAI_Logger '" & ConfigurationManager.AppSettings("logger") & "', '" & mode & "', '" & Message & "'"

        Try
            ' Its own connection, not clsDBcalls, whose failures log here again.
            Using conn As New SqlClient.SqlConnection(sqlcon)
                conn.Open()
                intReturn = New SqlClient.SqlCommand(sqlstmt, conn).ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Open or execute failures go to the file, and nothing is rethrown.
            LogToFile(Message, mode)
        Finally


        End Try

    End Sub

    Public Sub LogToFile(ByVal Message As String, ByVal mode As String)

        Dim strLogFolder As String
        Dim strPath As String
        Dim appendLine As String
        Dim fw As TextWriter = Nothing

        Try
            ' Produces <Log_File_Path>\<Log_File_Prefix><yyMMdd>.log, one file per day; the
            ' backslash is added only when the folder does not already end with one.
            strPath = ConfigurationManager.AppSettings("Log_File_Prefix") & Format(Now, "yyMMdd")
            strLogFolder = ConfigurationManager.AppSettings("Log_File_Path")
            If Right(strLogFolder, 1) <> "\" Then
                strLogFolder &= "\"
            End If
            strPath = strLogFolder & strPath & ".log"
            appendLine = Now & " - [" & mode & "] - " & Message
            ' Exceptions while writing the file are swallowed, so a failed log write never reaches
            ' the caller.
            fw = TextWriter.Synchronized(File.AppendText(strPath))
            fw.WriteLine(appendLine)
            fw.Flush()
            fw.Close()
        Catch ex As Exception
        Finally
            If Not IsNothing(fw) Then
                fw = Nothing
            End If
        End Try

    End Sub

End Class
End Namespace
