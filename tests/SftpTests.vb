Imports System.IO
Imports EAI_Utils
Imports Xunit

Public Class SftpTests

    Private Const Listing As String = "<?xml version=""1.0""?><session xmlns=""http://winscp.net/schema/session/1.0""><ls><files>" &
        "<file><filename value=""."" /><type value=""d"" /><modification value=""2026-01-01T10:00:00"" /></file>" &
        "<file><filename value=""Old.csv"" /><type value=""-"" /><size value=""120"" /><modification value=""2026-01-01T10:00:00"" /></file>" &
        "<file><filename value=""new.csv"" /><type value=""-"" /><size value=""4096"" /><modification value=""2026-03-01T10:00:00"" /></file>" &
        "</files></ls></session>"

    <Fact>
    Public Sub BuildsTheConnectionForEachFormat()
        Dim sftp As New clsSFTP(ProtocolConnectionFormat.SFTPNoHostKey, "host", "user", "pw", "/in/", "C:\out\", "C:\Tools\WinSCP\winscp.com", 0, 1)
        Assert.Equal("sftp://user:pw@host", sftp.ServerConnection)
        Assert.Equal("C:\Tools\WinSCP\Scripts\", sftp.ScriptPath)
        Assert.Equal("C:\Tools\WinSCP\Logs\", sftp.LogPath)
        sftp = New clsSFTP(ProtocolConnectionFormat.SFTPWithHostKey, "host", "ssh-rsa 2048 aa:bb", "user", "pw", "/in/", "C:\out\", "C:\Tools\WinSCP\winscp.com", 0, 1)
        Assert.Equal("sftp://user:pw@host  -hostkey=""ssh-rsa 2048 aa:bb""", sftp.ServerConnection)
        sftp.SetServerConnection(ProtocolConnectionFormat.SFTPNoPasswordNoHostkey)
        Assert.Equal("sftp://user@host", sftp.ServerConnection)
        sftp.HostKey = "C:\keys\id.ppk"
        sftp.SetServerConnection(ProtocolConnectionFormat.SFTPWithPrivatekey)
        Assert.Equal("sftp://user@host  -privatekey=""C:\keys\id.ppk""", sftp.ServerConnection)
        sftp.Username = "dom/user@corp"
        sftp.Password = "p@ss:w/rd"
        sftp.SetServerConnection(ProtocolConnectionFormat.SFTPNoHostKey)
        Assert.Equal("sftp://dom%2Fuser%40corp:p%40ss%3Aw%2Frd@host", sftp.ServerConnection)
    End Sub

    <Fact>
    Public Sub ReadsTheListingLog()
        Dim logName As String = Path.GetTempFileName()
        File.WriteAllText(logName, Listing)
        Dim sftp As New clsSFTP()
        Assert.Equal(120, sftp.GetFileSize("old.CSV", logName))
        Assert.Equal(0, sftp.GetFileSize("none.csv", logName))
        Assert.Equal("2026-03-01T10:00:00", sftp.GetFileTimeStamp("new.csv", logName))
        Assert.Equal({"Old.csv", "new.csv"}, sftp.GetFileList(logName))
        Assert.Equal({"new.csv"}, sftp.GetRecentFilesList(logName, "2026-02-01 00:00:00"))
        Assert.Null(sftp.GetRecentFilesList(logName, "2026-04-01 00:00:00"))
    End Sub

    <Fact>
    Public Sub WritesTheClientScriptAndTheLog()
        Directory.CreateDirectory("sftp/client/Scripts")
        Dim sftp As New clsSFTP(ProtocolConnectionFormat.SFTPNoHostKey, "host", "user", "pw", "", "", "sftp\client\winscp.com", 0, 0)
        Dim name As String = sftp.GenerateWinScpScript("Upload", "open " & sftp.ServerConnection, {"option batch abort"}, {"put a.txt"})
        Assert.Matches("^Upload[0-9a-f-]{36}\.txt$", name)
        Assert.Equal({"open sftp://user:pw@host", "option batch abort", "put a.txt", "exit"}, File.ReadAllLines("sftp/client/Scripts/" & name))
        Directory.CreateDirectory("C:/eai/logs")
        clsSFTP.WriteLog("sftp_test.log", "sent a.txt")
        Assert.Contains("sent a.txt", File.ReadAllText("C:/eai/logs/sftp_test.log"))
    End Sub
    <Fact>
    Public Sub TransfersCheckTheirPathsAndStartTheBatch()
        If Directory.Exists("sftp/transfer") Then Directory.Delete("sftp/transfer", True)
        Directory.CreateDirectory("sftp/transfer/Scripts")
        Dim sftp As New clsSFTP(ProtocolConnectionFormat.SFTPNoHostKey, "host", "user", "pw", "/in/", "C:\out\", "sftp\transfer\winscp.com", 0, 0)
        sftp.UploadFile("C:\out\my file.txt")
        sftp.UploadFile("C:\out\a" & vbLf & "b.txt")
        sftp.DownloadFiles({"a.txt", "..\b.txt"}, True, True)
        Dim log As String = LogFileText()
        ' The batch file needs Windows; here its start fails and is logged.
        Assert.Matches("~SFTP ShellRun .*Upload[0-9a-f-]{36}\.bat", log)
        Assert.Contains("~ClsSFTP UploadFilePath contains control characters: C:\out\a b.txt", log)
        Assert.Contains("~ClsSFTP DownloadFiles skipped file name: ..\b.txt", log)
        sftp.UploadFile("C:\in dir\a.txt")
        Assert.Contains(Directory.GetFiles("sftp/transfer/Scripts", "Upload*.txt").SelectMany(Function(f) File.ReadAllLines(f)), Function(line) line.StartsWith("put ""C:\in dir\a.txt"""))
    End Sub
End Class
