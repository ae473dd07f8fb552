Imports System.IO

Namespace EAI_Utils
Public Class clsStream
    'Copy and write one stream to another write stream

    Public Sub CopyData(ByVal FromStream As Stream, ByVal ToStream As Stream)

        Dim Buffer() As Byte = New Byte(4096) {}
        Dim Count As Integer = FromStream.Read(Buffer, 0, 4096)

        ' Loops until Read returns 0, writing only the bytes each read returned.
        While Count > 0
            ToStream.Write(Buffer, 0, Count)
            Count = FromStream.Read(Buffer, 0, 4096)
        End While

    End Sub

End Class
End Namespace
