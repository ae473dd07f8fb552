Imports System.IO
Imports EAI_Utils
Imports Xunit

' vsftpd on 127.0.0.1:2121 with anonymous upload and delete in pub/, started for these tests alone.
Public Class FtpServerFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ftp" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _server As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "pub"))
        Process.Start("chown", "ftp " & Path.Combine(Root, "pub")).WaitForExit()
        File.WriteAllText(Path.Combine(Root, "vsftpd.conf"), String.Join(vbLf,
            "listen=YES", "listen_address=127.0.0.1", "listen_port=2121", "background=NO", "anonymous_enable=YES",
            "no_anon_password=YES", "local_enable=NO", "write_enable=YES", "anon_upload_enable=YES",
            "anon_other_write_enable=YES", "anon_world_readable_only=NO", "anon_root=" & Root, "seccomp_sandbox=NO",
            "pasv_address=127.0.0.1", "secure_chroot_dir=/var/run/vsftpd/empty", "") )
        _server = Process.Start("/usr/sbin/vsftpd", Path.Combine(Root, "vsftpd.conf"))
        For attempt As Integer = 1 To 50
            Try
                Call New Net.Sockets.TcpClient("127.0.0.1", 2121).Close()
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        _server.WaitForExit()
    End Sub
End Class

Public Class FtpTests
    Implements IClassFixture(Of FtpServerFixture)

    Private ReadOnly _pub As String
    Private ReadOnly _ftp As New clsFTPS("127.0.0.1/pub", "", "anonymous", "guest", 2121)

    Public Sub New(ByVal server As FtpServerFixture)
        _pub = Path.Combine(server.Root, "pub")
    End Sub

    <Fact>
    Public Sub MovesFilesToAndFromTheServer()
        File.WriteAllText(Path.Combine(_pub, "remote.txt"), "remote text")
        File.WriteAllText(Path.Combine(_pub, "other.csv"), "x")
        Assert.Equal(11, _ftp.GetFileSize("remote.txt"))
        Dim local As String = Path.GetTempFileName()
        _ftp.DownloadFile("remote.txt", local)
        Assert.Equal("remote text", File.ReadAllText(local))
        Dim bytes(255) As Byte
        For i As Integer = 0 To 255
            bytes(i) = CByte(i)
        Next
        File.WriteAllBytes(Path.Combine(_pub, "remote.bin"), bytes)
        _ftp.DownloadFile("remote.bin", local)
        Assert.Equal(bytes, File.ReadAllBytes(local))
        Dim folder As String = Path.GetDirectoryName(local) & "/"
        File.WriteAllText(folder & "upload.txt", "uploaded")
        Assert.True(_ftp.UploadFile(folder, "upload.txt"))
        Assert.Equal("uploaded", File.ReadAllText(Path.Combine(_pub, "upload.txt")))
        Assert.Equal({"remote.txt", "upload.txt"}, _ftp.GetFileList("txt").OrderBy(Function(n) n))
        Assert.True(_ftp.DeleteFile("upload.txt"))
        Assert.False(File.Exists(Path.Combine(_pub, "upload.txt")))
    End Sub

    <Fact>
    Public Sub AMissingFileReachesTheCaller()
        Assert.Throws(Of Net.WebException)(Function() _ftp.GetFileSize("missing.txt"))
        Assert.Throws(Of Net.WebException)(Function() _ftp.DeleteFile("missing.txt"))
    End Sub
End Class
