Option Strict Off
Imports System
Imports System.IO

Namespace EAI_Utils
Public Class clsFileUtils
    
    ''' <summary>
    ''' Extract only the file name from a complete path 
    ''' </summary>
    ''' <param name="fullPath"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFilenameFromPath(ByVal fullPath As String) As String

        ' Both separators become backslashes, so one LastIndexOf finds the last one.
        fullPath = Replace(fullPath, "/", "\")

        ' "C:/tmp/a.txt" has length 12 with the last "\" at 6, so Right takes 5 characters and
        ' gives "a.txt". Without any separator the whole string is returned.
        Dim fileName As String = Right(fullPath, Len(fullPath) - fullPath.LastIndexOf("\") - 1)
        Return fileName

    End Function
    ''' <summary>
    ''' Removes all the file that start end with a specific extension in the tmp folder
    ''' </summary>
    ''' <param name="extensions"></param>
    ''' <param name="directoryPath"></param>
    ''' <param name="interval"></param>
    ''' <param name="timerflag"></param>
    ''' <remarks></remarks>
    Public Shared Sub ClearTempByTime(ByVal extensions As String(), ByVal directoryPath As String, ByVal interval As Integer, ByVal timerflag As String)
        ' timerflag is used as the time unit, and no keyword is applied.
        ClearTempFileByExtension(extensions, directoryPath, interval, timerflag)
    End Sub

    ''' <summary>
    ''' Check if a file is in use 
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FileIsUsed(ByVal fileName As String) As Boolean
        ' A missing file returns True, the same as a locked file.
        If Not IO.File.Exists(fileName) Then
            Return True
        End If
        Dim fStream As FileStream
        Try
            ' FileShare.None fails if any other handle is open. Any exception, including access
            ' denied, counts as in use.
            fStream = New System.IO.FileStream(fileName, System.IO.FileMode.Open, _
                      System.IO.FileAccess.Read, System.IO.FileShare.None)
        Catch ex As Exception
            Return True
        End Try
        fStream.Close()
        Return False
    End Function

    ''' <summary>
    ''' Removes all the file that start end with a specific extension in the tmp folder
    ''' </summary>
    ''' <param name="extensions"></param>
    ''' <param name="directoryPath"></param>
    ''' <param name="interval"></param>
    ''' <param name="timeUnit"></param>
    ''' <param name="Keyword"></param>
    ''' <remarks></remarks>
    Public Shared Sub ClearTempFileByExtension(ByVal extensions As String(), ByVal directoryPath As String, ByVal interval As Integer, ByVal timeUnit As String, Optional ByVal Keyword As String = "")
        Dim diffValue As Integer
        Dim extension As String
        Dim fileName As String
        For Each extension In extensions
            ' Only the top level is listed, once per extension.
            For Each fileName In IO.Directory.GetFiles(directoryPath)
                ' The suffix from the last dot is compared case-sensitively, so "a.XLS" does not
                ' match "xls".
                If Right(fileName, Len(fileName) - fileName.LastIndexOf(".")) = "." + extension Then
                    Dim fi As New FileInfo(fileName)
                    Dim fileCreationDate As Date = fi.CreationTime

                    Dim nowDate As Date = Date.Now
                    Dim timeDiff As TimeSpan = nowDate.Subtract(fileCreationDate)
                    ' A unit other than "M" or "H" leaves diffValue from the previous file, or 0
                    ' at first.
                    Select Case timeUnit
                        Case Is = "M"
                            ' CInt rounds half to even, so 2.5 hours gives 2. The age must be
                            ' strictly greater than interval.
                            diffValue = CInt(timeDiff.TotalMinutes)
                        Case Is = "H"
                            diffValue = CInt(timeDiff.TotalHours)
                    End Select
                    'Check if the file is older than the interval
                    If (diffValue > interval) Then
                        'delete the file 
                        IO.File.Delete(fileName)
                    End If
                    ' The keyword is matched case-sensitively against the full path. File.Delete
                    ' does not throw if the file was already removed above.
                    If Keyword <> "" Then
                        'Check if the file contains a keyword to remove it
                        If fileName.Contains(Keyword) Then
                            'delete the file 
                            IO.File.Delete(fileName)
                        End If
                    End If


                End If
            Next
        Next
    End Sub
End Class
End Namespace
