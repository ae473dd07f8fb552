' Sends one HTTP request and returns the whole response body as a string, or Nothing after logging
' the error. The five-argument overload sends credentials and hands off to the three-argument
' overload when both user id and password are empty. Both overloads append a GET query after "?",
' send an ASCII body for POST (and, with credentials, for PUT), and then read the response to its
' end.
Imports System.Net

Namespace EAI_Utils
Public Class clsHTTP

    Public log As New clsLog4Net

    Public Function funSendHTTPRequest(ByVal strURL As String, ByVal strRequest As String, ByVal strMethod As String, ByVal strUserId As String, _
                                       ByVal strPassword As String, Optional ByVal strContentType As String = "") As String

        Dim objHttp As HttpWebRequest = Nothing
        Dim objUri As New System.Uri(strURL)
        Dim strFilePath As String

        ' Both must be empty to delegate. strContentType is dropped on that path, because the
        ' other overload always sends form-urlencoded.
        If strUserId = "" And strPassword = "" Then

            funSendHTTPRequest = funSendHTTPRequest(strURL, strRequest, strMethod)

        Else

            Try
                If UCase(strMethod) = UCase("get") And strRequest <> "" Then
                    strURL = strURL & "?" & strRequest
                End If

                If UCase(strMethod) = UCase("put") Then
                    ' The generated name is appended with no separator, so a base ending in "/"
                    ' gives .../NORREZA_Conf_<guid>.xml.
                    strFilePath = "NORREZA_Conf_" & Guid.NewGuid.ToString & ".xml"
                    strURL = strURL & strFilePath
                End If

                objHttp = DirectCast(WebRequest.Create(strURL), HttpWebRequest)
                ' A fresh container on each call keeps cookies for this request only, so none
                ' carry over between calls. Proxy = Nothing sends the request directly.
                objHttp.CookieContainer = New CookieContainer()
                objHttp.Proxy = Nothing
                objHttp.Credentials = New NetworkCredential(strUserId, strPassword)
                objHttp.Method = strMethod

                If UCase(strMethod) = UCase("POST") Or UCase(strMethod) = UCase("PUT") Then
                    If (strContentType = "") Then
                        objHttp.ContentType = "application/x-www-form-urlencoded"
                    Else
                        objHttp.ContentType = strContentType
                    End If
                    Dim arrPostData() As Byte

                    ' ASCII gives one byte per character, so ContentLength matches the bytes
                    ' written; characters outside ASCII are sent as "?".
                    arrPostData = Text.Encoding.ASCII.GetBytes(strRequest)
                    objHttp.ContentLength = arrPostData.Length

                    Dim objPostStream As IO.Stream = objHttp.GetRequestStream()
                    objPostStream.Write(arrPostData, 0, arrPostData.Length)
                    objPostStream.Close()
                End If

                ' GetResponse throws on error status codes as well as on network failures, and
                ' every such exception lands in the Catch below.
                Dim objResp As HttpWebResponse = DirectCast(objHttp.GetResponse(), HttpWebResponse)
                Dim sr As New System.IO.StreamReader(objResp.GetResponseStream())
                funSendHTTPRequest = sr.ReadToEnd()

                objResp.Close()
                objResp = Nothing

                Return funSendHTTPRequest

            Catch ex As Exception

                log.LogError("Error on HTTP request: " & ex.Message & " " & ex.StackTrace)
                Return Nothing

            Finally

                If Not objHttp Is Nothing Then
                    objHttp = Nothing
                End If

            End Try

        End If

        ' Reached only by the delegating branch, because the other branch returns from inside Try
        ' or Catch.
        Return funSendHTTPRequest

    End Function

    Public Function funSendHTTPRequest(ByVal strURL As String, ByVal strRequest As String, ByVal strMethod As String) As String

        Dim objHttp As HttpWebRequest = Nothing
        Dim objResp As HttpWebResponse = Nothing

        Try

            If UCase(strMethod) = UCase("get") And strRequest <> "" Then
                strURL = strURL & "?" & strRequest
            End If

            objHttp = DirectCast(WebRequest.Create(strURL), HttpWebRequest)
            ' With KeepAlive off, the connection closes after each call. Only POST writes a body
            ' here, so a PUT through this overload goes out with none.
            objHttp.Method = strMethod
            objHttp.KeepAlive = False
            objHttp.ContentType = "application/x-www-form-urlencoded"

            If UCase(strMethod) = UCase("post") Then
                Dim encoding As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding()
                Dim data As Byte() = encoding.GetBytes(strRequest)

                objHttp.ContentLength = data.Length
                Dim requestStream As System.IO.Stream = objHttp.GetRequestStream()

                requestStream.Write(data, 0, data.Length)
                requestStream.Close()
            End If

            objResp = DirectCast(objHttp.GetResponse(), HttpWebResponse)
            ' The body is decoded as ASCII here, whereas the credentialed overload lets
            ' StreamReader use its default decoding.
            Dim sr As New System.IO.StreamReader(objResp.GetResponseStream(), System.Text.Encoding.ASCII)
            funSendHTTPRequest = sr.ReadToEnd()

        Catch ex As Exception

            log.LogError("Error on HTTP request: " & ex.Message)
            funSendHTTPRequest = Nothing

        Finally

            If Not objHttp Is Nothing Then
                objHttp = Nothing
            End If
            ' Closing the response in Finally releases the connection whether reading succeeded or
            ' not.
            If Not objResp Is Nothing Then objResp.Close()

        End Try

    End Function

End Class
End Namespace
