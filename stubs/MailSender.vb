' Stand-in for the AspEmail mail component's MailSender COM class, which cannot be had here. Send
' delivers one message over SMTP to Host (port 25, or the port after a colon) and returns True; a
' refused command throws, as the component raises an error. The sender is sent as given.
Imports System.Net.Sockets
Imports System.IO

Namespace ASPEMAILLib

Public Class MailSender
    Implements IMailSender

    Private ReadOnly _recipients As New List(Of String)

    Public Property Host As String Implements IMailSender.Host
    Public Property From As String Implements IMailSender.From
    Public Property Body As String Implements IMailSender.Body
    Public Property Subject As String Implements IMailSender.Subject
    Public Property IsHTML As Integer Implements IMailSender.IsHTML

    Public Sub AddAddress(ByVal Address As String, Optional ByVal Name As Object = Nothing) Implements IMailSender.AddAddress
        _recipients.Add(Address)
    End Sub

    Public Function Send(Optional ByVal Path As Object = Nothing) As Boolean Implements IMailSender.Send
        Dim parts() As String = Host.Split(":"c)
        Using client As New TcpClient(parts(0), If(parts.Length > 1, CInt(parts(1)), 25))
            Dim reader As New StreamReader(client.GetStream())
            Dim writer As New StreamWriter(client.GetStream()) With {.NewLine = vbCrLf, .AutoFlush = True}
            Command(reader, writer, Nothing)
            Command(reader, writer, "HELO " & Environment.MachineName)
            Command(reader, writer, "MAIL FROM:<" & From & ">")
            For Each address As String In _recipients
                Command(reader, writer, "RCPT TO:<" & address & ">")
            Next
            Command(reader, writer, "DATA")
            Dim message As String = "From: " & From & vbCrLf & "To: " & String.Join(", ", _recipients) & vbCrLf &
                "Subject: " & Subject & vbCrLf & "MIME-Version: 1.0" & vbCrLf &
                "Content-Type: " & If(IsHTML = 1, "text/html", "text/plain") & "; charset=utf-8" & vbCrLf & vbCrLf &
                Body.Replace(vbCrLf & ".", vbCrLf & "..") & vbCrLf & "."
            Command(reader, writer, message)
            Command(reader, writer, "QUIT")
        End Using
        Return True
    End Function

    ' Sends one line (none for the greeting) and reads the whole reply; a 4xx or 5xx reply throws.
    Private Shared Sub Command(ByVal reader As StreamReader, ByVal writer As StreamWriter, ByVal line As String)
        If line IsNot Nothing Then writer.WriteLine(line)
        Dim reply As String
        Do
            reply = reader.ReadLine()
            If reply Is Nothing Then Throw New IOException("The mail server closed the connection.")
        Loop While reply.Length > 3 AndAlso reply(3) = "-"c
        If reply(0) <> "2"c AndAlso reply(0) <> "3"c Then Throw New IOException("The mail server refused """ & line & """: " & reply)
    End Sub
End Class

End Namespace
