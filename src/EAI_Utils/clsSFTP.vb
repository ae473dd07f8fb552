' Builds and runs command-line SFTP transfers. Each upload, download or listing method writes a
' script of client commands into a Scripts folder beside the client executable, wraps the client
' call in a batch file, and hands that batch to ShellRun, which waits for it and reads its output.
' The connection string comes from SetServerConnection and the Scripts and Logs folders from
' SetWinSCPPaths, so both must have run before any transfer; the two full constructors call them
' after storing the credentials. GetFileInfo asks the client for a remote listing written as an
' XML log, and GetFileSize, GetFileTimeStamp, GetFileList and GetRecentFilesList take the path it
' returns as logName. Several methods catch their errors and log them through clsLog4Net, while
' those without a Try pass them to the caller.
Imports System.IO
Imports System.Diagnostics
Imports System.Configuration
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports EAI_Utils

Namespace EAI_Utils
''' <summary>
''' One instance holds one server's credentials and one pair of remote and local folders. Every
''' transfer method reads those folders from the fields, so changing RemotePath or LocalPath between
''' calls redirects later transfers.
''' </summary>
Public Class clsSFTP

#Region "Declarations"
    Private _host As String
    Private _username As String
    Private _password As String
    Private _remotePath As String
    Private _localPath As String
    Private _winscpFilePath As String
    Private _winscpScriptPath As String
    Private _winscpLogPath As String
    ''' <summary>
    ''' These three fields are filled only by SetWinSCPPaths. They hold the drive with its colon,
    ''' the executable's file name, and its folder with a leading and a trailing backslash.
    ''' </summary>
    Private _winscpDrive As String
    Private _winscpFile As String
    Private _winscpFolder As String
    ''' <summary>
    ''' This is the session argument that every script puts after "open", and it holds the
    ''' percent-encoded user name and password.
    ''' </summary>
    Private _serverConnection As String
    Private _hostKey As String
    Private _archiveIndicator As Integer
    ''' <summary>
    ''' The value is kept as an Integer but exposed through a String property.
    ''' </summary>
    Private _autoResume As Integer
    ''' <summary>
    ''' Each instance gets its own logger; the Shared WriteLog does not use it and writes straight
    ''' to a file.
    ''' </summary>
    Private log As New clsLog4Net()

#End Region


#Region "Constructor"
    ''' <summary>
    ''' Sets no fields. The caller must set the properties and then call SetWinSCPPaths and
    ''' SetServerConnection before any transfer; otherwise script and batch names are joined to
    ''' Nothing and land relative to the working folder.
    ''' </summary>
    Public Sub New()
        'default constructor
    End Sub
    ''' <summary>
    ''' The credentials are stored before SetServerConnection runs, because that method reads them
    ''' through the properties. This overload never sets the host key, so the SFTPWithHostKey or
    ''' SFTPWithPrivatekey formats here yield an empty quoted key, as in -hostkey="".
    ''' </summary>
    Public Sub New(ByVal protocolConnFormat As ProtocolConnectionFormat, ByVal host As String, ByVal username As String, ByVal password As String, ByVal remotepath As String, ByVal localpath As String, ByVal winscpfilepath As String, ByVal archiveindicator As Integer, ByVal autoResume As Integer)
        _host = host
        _username = username
        _password = password
        _remotePath = remotepath
        _localPath = localpath
        ' Expects a full path containing at least one backslash.
        SetWinSCPPaths(winscpfilepath)
        SetServerConnection(protocolConnFormat)
        _archiveIndicator = archiveindicator
        _autoResume = autoResume
    End Sub

    ''' <summary>
    ''' Follows the same steps as the other full constructor. The host key is stored before
    ''' SetServerConnection, so the key formats can embed it.
    ''' </summary>
    Public Sub New(ByVal protocolConnFormat As ProtocolConnectionFormat, ByVal host As String, ByVal hostkey As String, ByVal username As String, ByVal password As String, ByVal remotepath As String, ByVal localpath As String, ByVal winscpfilepath As String, ByVal archiveindicator As Integer, ByVal autoResume As Integer)
        _host = host
        _hostKey = hostkey
        _username = username
        _password = password
        _remotePath = remotepath
        _localPath = localpath
        SetWinSCPPaths(winscpfilepath)
        SetServerConnection(protocolConnFormat)
        _archiveIndicator = archiveindicator
        _autoResume = autoResume
    End Sub
#End Region

    ''' <summary>
    ''' Splits the client executable path and derives the Scripts and Logs folders beside it. For
    ''' D:\Tools\Client\client.com, IndexOf finds the first backslash at 2, so the drive is D:.
    ''' LastIndexOf gives 15, and 26 - 15 - 1 = 10 characters make client.com. Removing the file
    ''' name and D: leaves \Tools\Client\, so ScriptPath is D:\Tools\Client\Scripts\. A path with no
    ''' backslash gives IndexOf -1, and Mid then rejects the negative length.
    ''' </summary>
    Public Sub SetWinSCPPaths(ByVal winscpfilepath As String)
        _winscpFilePath = winscpfilepath
        _winscpDrive = Mid(_winscpFilePath, 1, _winscpFilePath.IndexOf("\"))
        _winscpFile = Right(_winscpFilePath, Len(_winscpFilePath) - _winscpFilePath.LastIndexOf("\") - 1)
        ' Replace removes every occurrence of the file name and of the drive text, not only the
        ' ends, so the folder comes out right only when neither string appears elsewhere in the
        ' path.
        _winscpFolder = Replace(_winscpFilePath, _winscpFile, "").Replace(_winscpDrive, "")
        _winscpScriptPath = _winscpDrive & _winscpFolder & "Scripts\"
        _winscpLogPath = _winscpDrive & _winscpFolder & "Logs\"
    End Sub
    ''' <summary>
    ''' Reads the Host, Username, Password and HostKey properties, so those must be set first.
    ''' Changing them later does not rebuild the string until this is called again. A value outside
    ''' these four cases leaves ServerConnection unchanged. The user name and password are
    ''' percent-encoded, as a session URL needs for characters such as @, : and /.
    ''' </summary>
    Public Sub SetServerConnection(ByVal protocolConnFormat As ProtocolConnectionFormat)

        Select Case protocolConnFormat
            Case ProtocolConnectionFormat.SFTPWithHostKey
                _serverConnection = "sftp://" & UrlEncode(Username) & ":" & UrlEncode(Password) & "@" & Host & "  -hostkey=""" & HostKey & """"
            Case ProtocolConnectionFormat.SFTPNoHostKey
                _serverConnection = "sftp://" & UrlEncode(Username) & ":" & UrlEncode(Password) & "@" & Host
            Case ProtocolConnectionFormat.SFTPNoPasswordNoHostkey
                _serverConnection = "sftp://" & UrlEncode(Username) & "@" & Host
            Case ProtocolConnectionFormat.SFTPWithPrivatekey
                ' In this format the HostKey property carries the private key value, which is
                ' passed through the quoted -privatekey switch.
                _serverConnection = "sftp://" & UrlEncode(Username) & "@" & Host & "  -privatekey=""" & HostKey & """"
        End Select

    End Sub

    Private Shared Function UrlEncode(ByVal value As String) As String
        ' Null becomes an empty string before escaping. EscapeDataString encodes characters
        ' outside the unreserved set, so p@ss:1 becomes p%40ss%3A1.
        Return Uri.EscapeDataString(If(value, ""))
    End Function

    Public ReadOnly Property ServerConnection As String
        Get
            Return _serverConnection
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the stored number as CStr text. The setter runs CInt, which throws for
    ''' text that is not numeric, such as "yes".
    ''' </summary>
    Public Property autoResume As String
        Get
            Return CStr(_autoResume)
        End Get
        Set(ByVal value As String)
            _autoResume = CInt(value)
        End Set
    End Property

    Public Property HostKey As String
        Get
            Return _hostKey
        End Get
        Set(ByVal value As String)
            _hostKey = value
        End Set
    End Property
    Public ReadOnly Property ScriptPath As String
        Get
            Return _winscpScriptPath
        End Get
    End Property
    Public ReadOnly Property LogPath As String
        Get
            Return _winscpLogPath
        End Get
    End Property

    Public Property Host As String
        Get
            Return _host
        End Get
        Set(ByVal value As String)
            _host = value
        End Set
    End Property

    Public Property Username As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Public Property RemotePath As String
        Get
            Return _remotePath
        End Get
        Set(ByVal value As String)
            _remotePath = value
        End Set
    End Property

    Public Property LocalPath As String
        Get
            Return _localPath
        End Get
        Set(ByVal value As String)
            _localPath = value
        End Set
    End Property

    Public Property ArchiveIndicator As Integer
        Get
            Return _archiveIndicator
        End Get
        Set(ByVal value As Integer)
            _archiveIndicator = value
        End Set
    End Property

    ''' <summary>
    ''' Appends a time line, the message and a separator line to a file in the fixed C:\eai\logs\
    ''' folder. FileMode.Append creates the file if it is missing but not the folder. There is no
    ''' Try, so an I/O error reaches the caller. Closing the writer flushes it and closes the
    ''' stream.
    ''' </summary>
    Public Shared Sub WriteLog(ByVal LogFile As String, ByVal msg As String)
        Dim stream As FileStream = New FileStream("C:\eai\logs\" & LogFile, FileMode.Append, FileAccess.Write)
        Dim writer As StreamWriter = New StreamWriter(stream)
        writer.WriteLine("Time: " & DateTime.Now)
        writer.WriteLine(msg)
        writer.WriteLine("----------------------------------------------------------------------------------")
        writer.Close()
    End Sub

#Region "Upload"

    ''' <summary>
    ''' Shorthand for a plain put without resume.
    ''' </summary>
    Public Sub UploadFile(ByVal fullpath As String)
        Call UploadFile(fullpath, False)
    End Sub

    ''' <summary>
    ''' Returns only the file name, not the full path. The client command line refers to the script
    ''' as .\Scripts\name, relative to the folder the batch changes into. The GUID in the name keeps
    ''' concurrent runs from overwriting each other's scripts.
    ''' </summary>
    Public Function GenerateWinScpScript(ByVal scriptTitle As String, ByVal connect As String, ByVal options() As String, ByVal commands() As String) As String
        'Evaluates command statements and adds them to the file

        Dim uniqueName As String = scriptTitle & System.Guid.NewGuid.ToString & ".txt"
        Dim fullName As String = _winscpScriptPath & uniqueName
        ' Opened outside the Try, so a missing Scripts folder or a bad path throws to the caller
        ' instead of being logged.
        Dim stream As New FileStream(fullName, FileMode.Create, FileAccess.Write)
        Dim writer As New StreamWriter(stream)

        Try
            writer.WriteLine(connect)
            For Each option1 As String In options
                writer.WriteLine(option1)
            Next
            For Each comnd As String In commands
                writer.WriteLine(comnd)
            Next
            ' The final exit makes the client end after the last command rather than wait for more
            ' input.
            writer.WriteLine("exit")
            writer.Close()
        Catch ex As Exception
            ' A write failure is only logged, and the name is still returned to the caller.
            log.LogError("~ClsSFTP GenerateWinScpScript" & ex.Message & " " & ex.StackTrace)
        End Try

        Return uniqueName
    End Function
    ''' <summary>
    ''' The batch switches to the client's drive and folder first, because the script and log paths
    ''' in execParam are relative (.\Scripts\, .\Logs\). Any exit code of 1 or higher takes the
    ''' error branch, which echoes its message and exits with 1; the other echoes and exits with 0.
    ''' Returns the full path, which Process needs to start it.
    ''' </summary>
    Public Function GenerateBatchFile(ByVal batchTitle As String, ByVal execParam As String, ByVal successMsg As String, ByVal errMsg As String) As String

        Dim uniqueName As String = batchTitle & System.Guid.NewGuid.ToString & ".bat"
        ' Batch files go in the same Scripts folder as the scripts.
        Dim fullName As String = _winscpScriptPath & uniqueName
        Dim stream As New FileStream(fullName, FileMode.Create, FileAccess.Write)
        Dim writer As New StreamWriter(stream)

        Try
            writer.WriteLine(_winscpDrive)
            ' The folder keeps its leading backslash, so this line becomes cd\Tools\Client\, which
            ' cmd accepts without a space after cd.
            writer.WriteLine("cd" & _winscpFolder)
            writer.WriteLine(execParam)
            writer.WriteLine("if errorlevel 1 goto error")
            writer.WriteLine("echo " & successMsg)
            writer.WriteLine("exit")
            writer.WriteLine(":error")
            writer.WriteLine("echo " & errMsg)
            writer.WriteLine("exit 1")
            writer.Close()
        Catch ex As Exception
            log.LogError("~ClsSFTP GenerateBatchFile" & ex.Message & " " & ex.StackTrace)
        End Try

        Return fullName
    End Function

    ''' <summary>
    ''' Rejects control characters, since a CR or LF in a path would split it into extra script
    ''' lines. A space anywhere in the path, or any double quote, wraps the path in
    ''' quotes with inner quotes doubled: C:\in\my file.txt becomes "C:\in\my file.txt".
    ''' </summary>
    Private Function HandleCharsSpaces(ByVal fullpath As String) As String
        For Each c As Char In fullpath
            If Char.IsControl(c) Then
                ' CR and LF are replaced in the message so the reported error stays on one line.
                Throw New ArgumentException("Path contains control characters: " & fullpath.Replace(vbCr, " ").Replace(vbLf, " "))
            End If
        Next
        If fullpath.Contains(" ") OrElse fullpath.Contains("""") Then
            ' For example, C:\in\a"b.txt becomes "C:\in\a""b.txt".
            fullpath = """" & fullpath.Replace("""", """""") & """"
        End If
        Return fullpath
    End Function

    ''' <summary>
    ''' Accepts only a bare name that cannot point outside the folder it is joined to. Null, empty,
    ''' . and .. are refused, as is any name with a control character, backslash, slash or colon.
    ''' report.csv passes, while ..\x.csv and C:x.csv fail.
    ''' </summary>
    Private Function IsPlainFileName(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) OrElse name = "." OrElse name = ".." Then Return False
        For Each c As Char In name
            If Char.IsControl(c) OrElse c = "\"c OrElse c = "/"c OrElse c = ":"c Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Builds one script that first synchronizes the local folder to the remote one and then runs a
    ''' put for each given path, with -resume when blnResume is True. An empty array leaves only the
    ''' synchronize command. Everything runs inside one Try, so a bad path, a script failure or a
    ''' non-zero exit from ShellRun is logged and not passed on.
    ''' </summary>
    Public Sub UploadFiles(ByVal arrFullPaths() As String, ByVal blnResume As Boolean)

        Try
            Dim connect As String = "open " & ServerConnection
            Dim options() As String = {"option batch abort", "option confirm off", "option reconnecttime 120", "option exclude */"}
            Dim commands As New List(Of String)
            If _remotePath <> "" Then
                commands.Add("synchronize remote " & _localPath & " " & _remotePath)
            Else
                commands.Add("synchronize remote " & _localPath)
            End If
            For Each fullpath As String In arrFullPaths
                If blnResume Then
                    ' IIf evaluates both branches eagerly, which does no harm here because both
                    ' are plain string concatenations.
                    commands.Add("put -resume " & HandleCharsSpaces(fullpath) & IIf(_remotePath <> "", " " & _remotePath, ""))
                Else
                    commands.Add("put " & HandleCharsSpaces(fullpath) & IIf(_remotePath <> "", " " & _remotePath, ""))
                End If
            Next

            ' The script name comes back bare; the command line below reaches it through
            ' .\Scripts\.
            Dim scriptFileName As String = GenerateWinScpScript("Upload", connect, options, commands.ToArray())
            Dim cmdParam As String = _winscpFile & " /console /script=.\Scripts\" & scriptFileName
            Dim successMsg As String = "Upload succeeded, moving local file"
            Dim errorMsg As String = "Upload failed, keeping local file"
            Dim batchFilename As String = GenerateBatchFile("Upload", cmdParam, successMsg, errorMsg)
            ShellRun(batchFilename, True)

            Dim extensions() As String = {"txt"}
            ' Runs after ShellRun returns and is given the name of the script just used.
            clsFileUtils.ClearTempFileByExtension(extensions, _winscpScriptPath, 30, "M", scriptFileName)
        Catch ex As Exception
            log.LogError("~ClsSFTP UploadFiles" & ex.Message & " " & ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' The single-file form of UploadFiles, without the synchronize step or the exclude option. A
    ''' non-zero exit thrown by ShellRun is caught here and logged, so callers of this method see no
    ''' failure.
    ''' </summary>
    Public Sub UploadFile(ByVal fullPath As String, ByVal blnResume As Boolean)

        Try
            Dim connect As String = "open " & ServerConnection
            Dim options() As String = {"option batch abort", "option confirm off", "option reconnecttime 120"}
            Dim commands As New List(Of String)


            Dim rPath As String = IIf(_remotePath <> "", " ", "")

            If blnResume Then
                commands.Add("put -resume " & HandleCharsSpaces(fullPath) & IIf(_remotePath <> "", " " & _remotePath, ""))
            Else
                commands.Add("put " & HandleCharsSpaces(fullPath) & rPath & IIf(_remotePath <> "", " " & _remotePath, ""))
            End If


            Dim scriptFileName As String = GenerateWinScpScript("Upload", connect, options, commands.ToArray())
            Dim cmdParam As String = _winscpFile & " /console /script=.\Scripts\" & scriptFileName
            Dim successMsg As String = "Upload succeeded, moving local file"
            Dim errorMsg As String = "Upload failed, keeping local file"
            Dim batchFilename As String = GenerateBatchFile("Upload", cmdParam, successMsg, errorMsg)
            ShellRun(batchFilename, True)

            Dim extensions() As String = {"txt"}
            clsFileUtils.ClearTempFileByExtension(extensions, _winscpScriptPath, 30, "M", scriptFileName)
        Catch ex As Exception
            log.LogError("~ClsSFTP UploadFile" & ex.Message & " " & ex.StackTrace)
        End Try

    End Sub
#End Region

#Region "Download"

    ''' <summary>
    ''' Defaults to a resumed download; the three-argument overload always adds -delete.
    ''' </summary>
    Public Sub DownloadFile(ByVal fileName As String, ByVal fullLocalPath As String)
        Call DownloadFile(fileName, fullLocalPath, True)
    End Sub

    ''' <summary>
    ''' Builds one get per accepted name, joining each name to _remotePath and _localPath with no
    ''' separator added, so both paths must end with their own separator. The resume and delete
    ''' switches come from the Resume_Command and Delete_Command app settings and are pasted
    ''' directly before the path, so each setting must carry its own trailing space. A missing
    ''' setting reads as Nothing and adds nothing. Failures, including a non-zero exit, are logged
    ''' and not rethrown.
    ''' </summary>
    Public Sub DownloadFiles(ByVal arrFiles() As String, ByVal blnResume As Boolean, ByVal blnDelete As Boolean)
        Dim connect As String = "open " & ServerConnection
        Dim options() As String = {"option batch abort", "option confirm off", "option reconnecttime 120"}
        Dim commands As New List(Of String)
        Dim commandString As String = String.Empty
        Dim resumeString As String = String.Empty

        Try
            For Each strFile As String In arrFiles
                ' Skipping a name keeps the rest of the batch. If every name is skipped, the
                ' script still runs with only open and exit.
                If Not IsPlainFileName(strFile) Then
                    log.LogError("~ClsSFTP DownloadFiles skipped file name: " & If(strFile, "").Replace(vbCr, " ").Replace(vbLf, " "))
                    Continue For
                End If
                If blnResume = True Then
                    resumeString = ConfigurationManager.AppSettings("Resume_Command")
                Else
                    resumeString = ""
                End If
                If blnDelete = True Then
                    commandString = ConfigurationManager.AppSettings("Delete_Command")
                Else
                    commandString = ""
                End If
                ' With /out/ and C:\in\ as the paths, the name a.csv, and both settings empty,
                ' this produces: get /out/a.csv C:\in\a.csv.
                commands.Add("get " & resumeString & commandString & HandleCharsSpaces(_remotePath & strFile) & " " & HandleCharsSpaces(_localPath & strFile))
            Next

            Dim scriptFileName As String = GenerateWinScpScript("Download", connect, options, commands.ToArray())
            Dim cmdParam As String = _winscpFile & " /console /script=.\Scripts\" & scriptFileName
            Dim successMsg As String = "Upload succeeded, moving local file"
            Dim errorMsg As String = "Upload failed, keeping local file"
            Dim batchFilename As String = GenerateBatchFile("Download", cmdParam, successMsg, errorMsg)
            ShellRun(batchFilename, True)

            Dim extensions() As String = {"txt"}
            clsFileUtils.ClearTempFileByExtension(extensions, _winscpScriptPath, 30, "M", scriptFileName)
        Catch ex As Exception

            log.LogError("~ClsSFTP DownloadFiles" & ex.Message & " " & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Always passes -delete. There is no Try, so an invalid path from HandleCharsSpaces or a
    ''' non-zero exit from ShellRun reaches the caller. fullLocalPath is used as given and is not
    ''' joined to _localPath.
    ''' </summary>
    Public Sub DownloadFile(ByVal fileName As String, ByVal fullLocalPath As String, ByVal blnResume As Boolean)

        Dim connect As String = "open " & ServerConnection
        Dim options() As String = {"option batch abort", "option confirm off", "option reconnecttime 120"}
        Dim commands As New List(Of String)
        If blnResume Then
            commands.Add("get -resume -delete " & HandleCharsSpaces(_remotePath & fileName) & " " & HandleCharsSpaces(fullLocalPath))
        Else
            commands.Add("get -delete " & HandleCharsSpaces(_remotePath & fileName) & " " & HandleCharsSpaces(fullLocalPath))
        End If


        Dim scriptFileName As String = GenerateWinScpScript("Download", connect, options, commands.ToArray())
        Dim cmdParam As String = _winscpFile & " /console /script=.\Scripts\" & scriptFileName
        Dim successMsg As String = "Download succeeded, moving local file"
        Dim errorMsg As String = "Download failed, keeping local file"
        Dim batchFilename As String = GenerateBatchFile("Download", cmdParam, successMsg, errorMsg)
        ShellRun(batchFilename, True)

        Dim extensions() As String = {"txt"}
        clsFileUtils.ClearTempFileByExtension(extensions, _winscpScriptPath, 30, "M", scriptFileName)
    End Sub
#End Region


#Region "Misc"
    ''' <summary>
    ''' Returns the path of the XML log the client wrote for the ls command; GetFileSize,
    ''' GetFileTimeStamp, GetFileList and GetRecentFilesList read that file. If no log appears, the
    ''' whole listing is run once more and that run's path is returned, whether or not its log
    ''' exists.
    ''' </summary>
    Public Function GetFileInfo(ByVal fileExtMask As String, Optional ByVal retries As Integer = 1) As String

        ' The default of one retry allows at most two runs of the listing.
        Dim connect As String = "open " & ServerConnection
        Dim options() As String = {"option batch abort", "option confirm off", "option reconnecttime 120"}
        Dim commands As New List(Of String)
        Dim uniqueName As String, batchFilename As String, cmdParam As String, logFilePath As String

        If fileExtMask <> "" Then
            ' With the mask csv and the remote path /out/, this builds ls *.csv /out/; an empty
            ' mask lists without a pattern.
            commands.Add("ls *." & fileExtMask & IIf(_remotePath <> "", " " & _remotePath, ""))
        Else
            commands.Add("ls" & IIf(_remotePath <> "", " " & _remotePath, ""))
        End If

        Dim scriptFileName As String = GenerateWinScpScript("ListInfo", connect, options, commands.ToArray())
        uniqueName = "FileList" & System.Guid.NewGuid.ToString & ".xml"
        logFilePath = _winscpLogPath & uniqueName
        ' The /log switch writes the session as XML into .\Logs\, relative to the folder the batch
        ' changes into. That is the same file logFilePath names from here.
        cmdParam = _winscpFile & " /console /script=.\Scripts\" & scriptFileName & " /log=.\Logs\" & uniqueName
        Dim successMsg As String = "List file info succeeded"
        Dim errorMsg As String = "List file info failed"
        batchFilename = GenerateBatchFile("ListFileInfo", cmdParam, successMsg, errorMsg)

        ' A non-zero exit throws out of ShellRun and out of this method. The retry below therefore
        ' covers only runs that ended with code 0 without leaving a log, or whose start failed and
        ' was logged.
        ShellRun(batchFilename, True)

        ' And evaluates both sides. Each recursive call passes retries - 1, so reaching 0 stops
        ' the recursion.
        If Not File.Exists(logFilePath) And retries > 0 Then
            logFilePath = GetFileInfo(fileExtMask, retries - 1)
        End If

        Return logFilePath
    End Function

    ''' <summary>
    ''' Returns the size of the last entry whose name equals fileName, ignoring case, or 0 when none
    ''' matches. The log is loaded outside the Try, so a missing or malformed log throws to the
    ''' caller. The size text is converted implicitly to Integer; a value above Integer.MaxValue
    ''' throws inside the Try, is logged, and the size found so far is returned.
    ''' </summary>
    Public Function GetFileSize(ByVal fileName As String, ByVal logName As String) As Integer

        Dim intSize As Integer = 0
        Dim tmpName As String
        Dim doc As XPathDocument = New XPathDocument(logName)
        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(New NameTable())
        ' The prefix w maps the log's XML namespace, so the XPath queries can select its
        ' namespaced elements.
        nsmgr.AddNamespace("w", "http://winscp.net/schema/session/1.0")
        Dim xmlnav As XPathNavigator = doc.CreateNavigator()
        Dim nodeIter As XPathNodeIterator = xmlnav.Select("//w:file", nsmgr)

        Try


            For Each nav As XPathNavigator In nodeIter

                tmpName = nav.SelectSingleNode("w:filename/@value", nsmgr).Value
                If LCase(tmpName) = LCase(fileName) Then
                    intSize = nav.SelectSingleNode("w:size/@value", nsmgr).Value
                End If

            Next
        Catch ex As Exception

            log.LogError("~ClsSFTP GetFileSize" & ex.Message & " " & ex.StackTrace)

        End Try

        Return intSize

    End Function

    ''' <summary>
    ''' Returns the raw, unparsed modification text of the last entry whose name matches ignoring
    ''' case. It returns an empty string when nothing matches; the log is loaded outside the Try, as
    ''' in GetFileSize.
    ''' </summary>
    Public Function GetFileTimeStamp(ByVal fileName As String, ByVal logName As String) As String
        Dim tmpName As String
        Dim fileModified As String = String.Empty
        Dim doc As XPathDocument = New XPathDocument(logName)
        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(New NameTable())
        nsmgr.AddNamespace("w", "http://winscp.net/schema/session/1.0")
        Dim xmlnav As XPathNavigator = doc.CreateNavigator()
        Dim nodeIter As XPathNodeIterator = xmlnav.Select("//w:file", nsmgr)

        Try


            For Each nav As XPathNavigator In nodeIter

                tmpName = nav.SelectSingleNode("w:filename/@value", nsmgr).Value
                If LCase(tmpName) = LCase(fileName) Then
                    fileModified = nav.SelectSingleNode("w:modification/@value", nsmgr).Value
                End If

            Next
        Catch ex As Exception

            log.LogError("~ClsSFTP GetFileTimeStamp" & ex.Message & " " & ex.StackTrace)

        End Try

        Return fileModified
    End Function

    ''' <summary>
    ''' Returns, in log order, the names of entries whose type value is "-"; entries of any other
    ''' type are left out. When none qualify, or after a caught error, arrFileList is never assigned
    ''' and Nothing is returned, so callers must test for Nothing.
    ''' </summary>
    Public Function GetFileList(ByVal logName As String) As String()


        Dim arrFileList As String()
        Dim fileString As String = ""
        Dim tmpName As String
        Dim doc As XPathDocument = New XPathDocument(logName)
        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(New NameTable())
        nsmgr.AddNamespace("w", "http://winscp.net/schema/session/1.0")
        Dim xmlnav As XPathNavigator = doc.CreateNavigator()
        Dim nodeIter As XPathNodeIterator = xmlnav.Select("//w:file", nsmgr)

        Try


            For Each nav As XPathNavigator In nodeIter

                tmpName = nav.SelectSingleNode("w:type/@value", nsmgr).Value
                If tmpName = "-" Then
                    fileString = fileString & nav.SelectSingleNode("w:filename/@value", nsmgr).Value & ";"
                End If

            Next
            If fileString <> "" Then
                ' Drops the trailing separator so Split yields no empty last item. For example,
                ' a.txt;b.txt; becomes a.txt;b.txt and then {a.txt, b.txt}.
                fileString = fileString.Remove(fileString.LastIndexOf(";"), 1)
                arrFileList = Split(fileString, ";")
            End If

        Catch ex As Exception

            log.LogError("~ClsSFTP GetFileList" & ex.Message & " " & ex.StackTrace)

        End Try

        Return arrFileList
    End Function

    ''' <summary>
    ''' Works like GetFileList but keeps only entries modified after lastRunTime. Both lastRunTime
    ''' and each modification value are converted to DateTime implicitly, under the current culture.
    ''' Returns Nothing when nothing qualifies or after an error.
    ''' </summary>
    Public Function GetRecentFilesList(ByVal logName As String, ByVal lastRunTime As String) As String()

        Dim fileDate As DateTime
        Dim fileString As String = ""
        Dim fileStampString As String
        Dim tmpName As String
        Dim doc As XPathDocument = New XPathDocument(logName)
        Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(New NameTable())
        nsmgr.AddNamespace("w", "http://winscp.net/schema/session/1.0")
        Dim xmlnav As XPathNavigator = doc.CreateNavigator()
        Dim nodeIter As XPathNodeIterator = xmlnav.Select("//w:file", nsmgr)

        Try
            Dim lastRunDate As DateTime
            For Each nav As XPathNavigator In nodeIter

                tmpName = nav.SelectSingleNode("w:type/@value", nsmgr).Value
                ' The date is converted before the type check. An unparseable date on any entry,
                ' even one the type test would skip, ends the loop through the Catch, and the
                ' method then returns Nothing.
                fileDate = nav.SelectSingleNode("w:modification/@value", nsmgr).Value
                lastRunDate = lastRunTime
                fileStampString = nav.SelectSingleNode("w:modification/@value", nsmgr).Value
                If tmpName = "-" Then
                    ' The comparison is strict, so a file stamped exactly at lastRunTime is not
                    ' returned.
                    If fileDate > lastRunDate Then
                        fileString = fileString & nav.SelectSingleNode("w:filename/@value", nsmgr).Value & ";"
                    End If

                End If

            Next
            If fileString <> "" Then
                fileString = fileString.Remove(fileString.LastIndexOf(";"), 1)
                Dim arrFileList As String() = Split(fileString, ";")
                Return arrFileList
            End If
        Catch ex As Exception
            log.LogError("~ClsSFTP GetFileListWithTimestamp" & ex.Message & " " & ex.StackTrace)
        End Try

    End Function

    ''' <summary>
    ''' Waits by reading the client's redirected output to its end. Draining the pipe also keeps
    ''' the child from blocking on a full output buffer. A failed start is logged; a run that ends
    ''' with a non-zero exit code throws with its output, so a failed transfer reaches the caller.
    ''' </summary>
    Private Sub ShellRun(ByVal fileToRun As String, ByVal blnMakeSynchronous As Boolean)
        ' This stays 0 unless the run was synchronous and finished, so asynchronous runs and
        ' failed starts never throw below.
        Dim intExitCode As Integer = 0
        Dim output As New StringBuilder()

        Try

            Dim intCharHolder As Integer
            Dim objBatchProcess As New Process

            objBatchProcess.StartInfo.FileName = fileToRun
            ' Redirecting standard output requires UseShellExecute to be False.
            objBatchProcess.StartInfo.UseShellExecute = False
            objBatchProcess.StartInfo.RedirectStandardOutput = True
            objBatchProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            objBatchProcess.Start()

            If blnMakeSynchronous Then

                With objBatchProcess.StandardOutput
                    ' Reads one character at a time until Read returns -1, which happens once the
                    ' process closes its output; only then is WaitForExit called.
                    intCharHolder = .Read()
                    Do While intCharHolder <> -1
                        output.Append(ChrW(intCharHolder))
                        intCharHolder = .Read()
                    Loop
                End With
                objBatchProcess.WaitForExit()
                intExitCode = objBatchProcess.ExitCode

            End If
            objBatchProcess.Dispose()

        Catch ex As Exception

            log.LogError("~SFTP ShellRun " & ex.Message & " " & ex.StackTrace)

        Finally

            Dim extensions() As String = {"bat"}
            ' Placed in Finally, so batch cleanup runs whether the run succeeded, failed or threw.
            ' This call receives the full batch path, unlike the script cleanup calls, which pass
            ' a bare name.
            clsFileUtils.ClearTempFileByExtension(extensions, _winscpScriptPath, 30, "M", fileToRun)

        End Try
        ' Placed after the Try, so this exception is not caught and logged here, and the Finally
        ' cleanup has already run.
        If intExitCode <> 0 Then Throw New Exception("~SFTP ShellRun " & fileToRun & " exited with code " & intExitCode & ": " & output.ToString())

    End Sub
#End Region

End Class
End Namespace
