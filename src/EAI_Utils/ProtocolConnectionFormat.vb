' Lists SFTP connection modes, numbered from one, by host key and credentials.
Namespace EAI_Utils
Public Enum ProtocolConnectionFormat
    SFTPWithHostKey = 1
    SFTPNoHostKey = 2
    SFTPNoPasswordNoHostkey = 3
    SFTPWithPrivatekey = 4
End Enum

End Namespace
