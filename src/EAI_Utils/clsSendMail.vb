' Sends notification emails in two ways: by queueing a row through the usp_EAI_Insert_MailOut
' stored procedure, or by sending directly to the configured Mail_Server through a mail component.
' Status comes back as a string, "0|" on success and "-1|" plus a message on failure. SendMailByDB
' is the exception, returning the procedure's return value as text or "-1".
Imports System.Configuration
Imports System.Data
Imports System.Data.SqlClient

Namespace EAI_Utils
Public Class clsSendMail

    Public log As New clsLog4Net

    Public Function sendCancelEmail(ByVal subject As String, ByVal body As String, ByVal body_format As Integer, ByVal branch As String) As String

        Dim fromEmailAddress As String = "EAI_Support"
        Dim strErrorNote As String = String.Empty
        Dim strMailTo As String
        Dim lIndex As Integer
        Dim db As clsDBcalls
        Dim strSQL As String


        ' The branch text is trimmed and quote-doubled so it sits inside the SQL literal.
        strSQL = "usp_EAI_Get_email_address 'NORREZA', 'Assignment_Cancel_alert', 'out', '" & Replace(Trim(branch), "'", "''") & "'"
        Try

            db = New clsDBcalls
            strMailTo = db.funReturnScalar(strSQL)

            If strMailTo.Contains(",") Then
                lIndex = strMailTo.IndexOf(",")
                strMailTo = strMailTo.Substring(lIndex + 1)

                ' A remainder of two characters or fewer, or one without "@", triggers the
                ' fallback lookup and adds an HTML note asking Support to investigate.
                If (Len(strMailTo) > 2 And strMailTo.Contains("@")) Then
                Else

                    strSQL = "usp_EAI_Get_Communication_Info 'NORREZA', 'Assignment_Cancel_alert', 'out'"
                    strMailTo = db.funReturnScalar(strSQL)
                    strErrorNote = "<html><head></head><body><font size=""-1"" face=""ARIAL""><br>There was an error occured when retrieving an email address for the following cancellation request."
                    strErrorNote = strErrorNote & "<br>Please forward this to Support and investigate the cause of the error.<br></font> </body> </html>"

                End If
            End If
            ' strErrorNote is still empty unless the fallback branch ran, so the body normally goes
            ' out unchanged.
            body = body & strErrorNote
            ' The recipient goes first and the sender second, in the order SendMailByDB uses.
            db.funRunUSP("usp_EAI_Insert_MailOut '" & Replace(strMailTo, "'", "''") & "','" & fromEmailAddress & "','" & Replace(subject, "'", "''") & "','" & Replace(body, "'", "''") & "',''")
            sendCancelEmail = "0|"
            If Not db Is Nothing Then
                db = Nothing
            End If
        Catch ex As Exception
            sendCancelEmail = "-1|Error Sending Mail - " & ex.Message
        End Try

    End Function

    Public Function sendEAISupportEmail(ByVal subject As String, ByVal body As String, ByVal body_format As Integer) As String

        Dim obEmail As New ASPEMAILLib.MailSender
        Dim toEmailAddress As String

        Try

            toEmailAddress = ConfigurationManager.AppSettings("NORREZA_EAI_Support")

            obEmail.Body = ""
            obEmail.AddAddress(toEmailAddress)
            obEmail.From = "EAI_Support"
            obEmail.Body = obEmail.Body & body
            obEmail.Subject = subject
            ' IsHTML is set from body_format, so any nonzero value marks the body as HTML.
            obEmail.IsHTML = body_format
            obEmail.Host = ConfigurationManager.AppSettings("Mail_Server")
            obEmail.Send()
            sendEAISupportEmail = "0|"
        Catch ex As Exception
            ' Host is included so the failure message shows which server was tried.
            sendEAISupportEmail = "-1|Error Sending Mail - " & obEmail.Host & " - " & ex.Message
        End Try

    End Function

    Public Function SendMailByDB(ByVal sqlcon As String, ByVal mailTo As String, ByVal mailFrom As String, ByVal subject As String, ByVal message As String, ByVal attachment As String) As String

        Dim sqlSendMail As String = "[usp_EAI_Insert_MailOut] '{0}','{1}','{2}','{3}','{4}'"

        ' Every argument, including attachment, is quote-doubled before it is placed between the
        ' literal quotes of the format string.
        Dim strSQL As String = String.Format(sqlSendMail, Replace(mailTo, "'", "''"), Replace(mailFrom, "'", "''"), Replace(subject, "'", "''"), Replace(message, "'", "''"), Replace(attachment, "'", "''"))
        Dim conSQL As SqlClient.SqlConnection = New SqlClient.SqlConnection(sqlcon)
        Try
            Dim returnValue As SqlParameter
            Dim command As SqlCommand

            conSQL.Open()

            returnValue = New SqlParameter("@retValue", SqlDbType.Int, 4)
            returnValue.Direction = ParameterDirection.ReturnValue

            command = New SqlCommand(strSQL, conSQL)
            command.Parameters.Add(returnValue)
            ' After execution, the ReturnValue parameter's value is returned as text. Finally
            ' closes the connection on both success and failure.
            command.ExecuteScalar()

            Return returnValue.Value.ToString

        Catch ex As Exception
            With log
                .LogError("funreturn Scalar Error: " & ex.Message & " " & ex.StackTrace & ", sql =  " & strSQL)
            End With
        Finally
            conSQL.Close()
        End Try

        ' Reached only after the Catch has logged the error, so the caller gets "-1".
        Return "-1"

    End Function

End Class
End Namespace
