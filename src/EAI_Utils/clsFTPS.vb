' Talks to an FTP server, optionally over TLS, to read a file's size and to download, upload, list
' and delete files. Each public operation builds a fresh FtpWebRequest whose address comes from
' FtpUri, using the host and port held in fields. Each request gets a NetworkCredential from the
' stored user and password, turns SSL on when the SslEnabled app setting reads 1, and bypasses any
' proxy. Before each request, the process-wide ServicePointManager certificate callback is pointed
' at MyCertValidationCb. Host, path, user and password come from the constructor or the
' properties, but the port comes only from the five-argument constructor. Errors are rethrown to
' the caller after any open response has been closed.
Imports System.IO
Imports System.Net
Imports System.Configuration
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Namespace EAI_Utils
Public Class clsFTPS

    ''' <summary>
    ''' Replaced with a new instance at the start of every operation.
    ''' </summary>
    Dim log As clsLog4Net
#Region " Declarations "
    Dim m_sRemoteHost As String
    Dim m_sRemotePath As String
    Dim m_sRemoteUser As String
    Dim m_sRemotePassword As String
    Dim m_sMess As String
    ''' <summary>
    ''' Left at zero by the parameterless constructor, and zero or a negative value makes FtpUri
    ''' keep the ftp scheme's default port.
    ''' </summary>
    Dim m_iRemotePort As Integer
#End Region

#Region " Constructor "
    Sub New()
    End Sub

    ''' <summary>
    ''' Stores the connection settings. Nothing is validated or contacted until an operation runs.
    ''' </summary>
    Sub New(ByVal sRemoteHost As String, ByVal sRemotePath As String, ByVal sRemoteUser As String, ByVal sRemotePassword As String, ByVal iRemotePort As Integer)
        m_sRemoteHost = sRemoteHost
        m_sRemotePath = sRemotePath
        m_sRemoteUser = sRemoteUser
        m_sRemotePassword = sRemotePassword
        m_iRemotePort = iRemotePort
    End Sub
#End Region

#Region " Properties "
    Public Property RemoteHost() As String
        Get
            Return m_sRemoteHost
        End Get
        Set(ByVal Value As String)
            m_sRemoteHost = Value
        End Set
    End Property

    Public Property RemotePath() As String
        Get
            Return m_sRemotePath
        End Get
        Set(ByVal Value As String)
            m_sRemotePath = Value
        End Set
    End Property

    Public Property RemotePassword() As String
        Get
            Return m_sRemotePassword
        End Get
        Set(ByVal Value As String)
            m_sRemotePassword = Value
        End Set
    End Property

    Public Property RemoteUser() As String
        Get
            Return m_sRemoteUser
        End Get
        Set(ByVal Value As String)
            m_sRemoteUser = Value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Get the file size of a file to be downloaded
    ''' </summary>
    Public Function GetFileSize(ByVal fileUrl As String) As Integer

        Dim stRemote As Stream = Nothing
        Dim inStream As FileStream = Nothing
        Dim ftpResp As FtpWebResponse = Nothing
        Try
            Me.log = New clsLog4Net()
            ' ServerCertificateValidationCallback is shared, so this assignment governs
            ' certificate checks for every TLS connection the process makes, not just this
            ' request.
            ServicePointManager.ServerCertificateValidationCallback = AddressOf MyCertValidationCb
            Dim ftpRequest As FtpWebRequest
            ftpRequest = FtpWebRequest.Create(FtpUri(fileUrl))
            ftpRequest.Credentials = New NetworkCredential(m_sRemoteUser, m_sRemotePassword)
            ftpRequest.Method = WebRequestMethods.Ftp.GetFileSize
            ftpRequest.KeepAlive = True
            ' The string setting is converted implicitly to Integer, so any value other than 1
            ' leaves SSL off, and a non-numeric value makes the conversion fail before any
            ' connection is made.
            Dim isSslEnabled As Integer = ConfigurationManager.AppSettings("SslEnabled")
            If isSslEnabled = 1 Then ftpRequest.EnableSsl = True
            ftpRequest.Proxy = Nothing
            ' The SIZE command runs here, and a missing file or a refused login surfaces as a
            ' WebException.
            ftpResp = ftpRequest.GetResponse
            ' ContentLength is a Long, so CInt overflows for files of 2,147,483,648 bytes or more,
            ' for example a 3,000,000,000-byte file.
            Return CInt(ftpResp.ContentLength)
        Catch ex As Exception
            Dim sMessage As String = ex.Message & " - " & ex.StackTrace
            Throw
        Finally
            ' Closing the response releases the control connection, even when the size lookup
            ' failed.
            If Not (ftpResp Is Nothing) Then ftpResp.Close()
        End Try
    End Function

    ''' <summary>
    ''' Download a file from the FTP server.
    ''' </summary>
    Public Function DownloadFile(ByVal fileUrl As String, ByVal local_filename As String) As Integer
        Dim iResult As Integer
        Dim ftpRes As FtpWebResponse = Nothing
        Try
            Me.log = New clsLog4Net()
            ServicePointManager.ServerCertificateValidationCallback = AddressOf MyCertValidationCb

            Dim ftp As FtpWebRequest
            Dim ftpStream As System.IO.Stream


            ftp = FtpWebRequest.Create(FtpUri(fileUrl))

            Dim isSslEnabled As Integer = ConfigurationManager.AppSettings("SslEnabled")
            If isSslEnabled = 1 Then ftp.EnableSsl = True

            ftp.Credentials = New NetworkCredential(m_sRemoteUser, m_sRemotePassword)
            ftp.Method = WebRequestMethods.Ftp.DownloadFile
            ftp.Proxy = Nothing
            ' The download starts here, so a failure at the server side throws before the local
            ' file is created or touched.
            ftpRes = CType(ftp.GetResponse, FtpWebResponse)

            ftpStream = ftpRes.GetResponseStream
            ' File.Create overwrites an existing local file. The bytes are copied unchanged.
            Using writer As FileStream = File.Create(local_filename)
                Call New clsStream().CopyData(ftpStream, writer)
            End Using
            ' Runs only after the Using block has flushed and closed the local file.
            ftpStream.Close()
        Catch ex As Exception
            Dim sMessage As String = ex.Message & " - " & ex.StackTrace
            Throw
        Finally
            If Not (ftpRes Is Nothing) Then ftpRes.Close()
        End Try

        Return iResult
    End Function

    ''' <summary>
    ''' Upload a file to the FTP server
    ''' </summary>
    Public Function UploadFile(ByVal local_path As String, ByVal local_fileName As String) As Boolean

        Dim stRemote As Stream = Nothing
        Dim inStream As FileStream = Nothing
        Dim ftpResp As FtpWebResponse = Nothing
        Dim ftpReq As FtpWebRequest
        Try
            Me.log = New clsLog4Net()
            ServicePointManager.ServerCertificateValidationCallback = AddressOf MyCertValidationCb

            ' The remote name is the bare local file name, placed directly under the host root.
            ftpReq = FtpWebRequest.Create(FtpUri(local_fileName))
            ftpReq.Method = WebRequestMethods.Ftp.UploadFile
            Dim mynetworkCredentials As New NetworkCredential(m_sRemoteUser, m_sRemotePassword)
            ftpReq.Credentials = mynetworkCredentials

            Dim isSslEnabled As Integer = ConfigurationManager.AppSettings("SslEnabled")
            If isSslEnabled = 1 Then ftpReq.EnableSsl = True

            ftpReq.Proxy = Nothing

            ' The remote data connection is opened before the local file, so a missing local file
            ' fails only after the server has been contacted. The Finally block then closes that
            ' stream.
            stRemote = ftpReq.GetRequestStream()

            'here you specify the path of the file to be uploaded
            inStream = File.Open(local_path + local_fileName, FileMode.Open)

            Dim iReadLen As Integer
            ' A VB array bound is the upper index, so this buffer holds 1025 bytes.
            Dim buffer(1024) As Byte

            While (True)
                ' Read returns 0 only at end of file, which ends the loop, and a short read writes
                ' just the bytes received.
                iReadLen = inStream.Read(buffer, 0, buffer.Length)
                If (iReadLen = 0) Then
                    Exit While
                End If

                stRemote.Write(buffer, 0, iReadLen)

            End While

            ' Closing the request stream completes the upload, and GetResponse then collects the
            ' server's final status, so the two must stay in this order.
            stRemote.Close()
            ftpResp = ftpReq.GetResponse

            Return True

        Catch ex As UriFormatException
            Throw
        Catch ex As Exception
            Dim sMessage As String = ex.Message & " - " & ex.StackTrace
            Throw
        Finally
            If Not (ftpResp Is Nothing) Then ftpResp.Close()
            If Not (inStream Is Nothing) Then inStream.Close()
            If Not (stRemote Is Nothing) Then stRemote.Close()
        End Try
    End Function

    ''' <summary>
    ''' Retrieve the list of files with the given extension from the FTP server
    ''' </summary>
    Public Function GetFileList(ByVal Extension As String) As String()
        ' Stays Nothing when the server lists no names, so callers receive Nothing rather than an
        ' empty array.
        Dim strData As String()
        Dim fsLocal As FileStream = Nothing
        Dim stRemote As Stream = Nothing
        Dim ftpResp As FtpWebResponse = Nothing

        Try
            Me.log = New clsLog4Net()
            ServicePointManager.ServerCertificateValidationCallback = AddressOf MyCertValidationCb

            Dim ftpReq As FtpWebRequest

            ftpReq = FtpWebRequest.Create(FtpUri("*" & Extension))

            ftpReq.Credentials = New NetworkCredential(m_sRemoteUser, m_sRemotePassword)
            ftpReq.Method = WebRequestMethods.Ftp.ListDirectory
            ftpReq.KeepAlive = True
            Dim isSslEnabled As Integer = ConfigurationManager.AppSettings("SslEnabled")
            If isSslEnabled = 1 Then ftpReq.EnableSsl = True
            ftpReq.Proxy = Nothing
            ftpResp = ftpReq.GetResponse
            Dim reader As StreamReader = New StreamReader(ftpResp.GetResponseStream)
            Dim sLine As String = reader.ReadLine
            Dim iPos As Integer = 0

            While (Not (sLine Is Nothing))
                iPos = iPos + 1
                ' The array grows by exactly one slot per line read, copying the existing names
                ' each time.
                ReDim Preserve strData(iPos - 1)
                strData(iPos - 1) = sLine
                ' Also echoes each name to the console.
                Console.WriteLine(sLine)
                sLine = reader.ReadLine
            End While
            reader.Close()
            reader = Nothing
            ftpReq = Nothing
            Return strData
        Catch ex As Exception
            Dim sMessage As String = ex.Message & " - " & ex.StackTrace
            Throw
        Finally
            If Not (ftpResp Is Nothing) Then ftpResp.Close()
        End Try
    End Function
    Public Function DeleteFile(ByVal fileUrl As String) As Boolean
        Try
            Me.log = New clsLog4Net()
            ServicePointManager.ServerCertificateValidationCallback = AddressOf MyCertValidationCb

            Dim ftpRequest As FtpWebRequest
            ftpRequest = FtpWebRequest.Create(FtpUri(fileUrl))
            Dim isSslEnabled As Integer = ConfigurationManager.AppSettings("SslEnabled")
            If isSslEnabled = 1 Then ftpRequest.EnableSsl = True
            ftpRequest.Credentials = New NetworkCredential(m_sRemoteUser, m_sRemotePassword)
            ftpRequest.Method = WebRequestMethods.Ftp.DeleteFile
            ftpRequest.Proxy = Nothing
            ' The response is closed immediately because only success matters, and a refused
            ' delete throws instead of returning False.
            ftpRequest.GetResponse().Close()

            Return True
        Catch ex As Exception
            Dim sMessage As String = ex.Message & " - " & ex.StackTrace
            Throw
        Finally
        End Try
    End Function

    ''' <summary>
    ''' The address of a path on the host, on the constructor's port when one was given.
    ''' </summary>
    Private Function FtpUri(ByVal path As String) As Uri
        Dim builder As New UriBuilder("ftp://" & m_sRemoteHost & "/" & path)
        If m_iRemotePort > 0 Then builder.Port = m_iRemotePort
        Return builder.Uri
    End Function

    Public Function MyCertValidationCb(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        ' A certificate is accepted only when the platform reports no chain, name or availability
        ' errors.
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
#End Region

End Class
End Namespace
