Imports System.IO
Imports EAI_Utils
Imports Xunit

Public Class FileTests

    Private Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Function NewFile(ByVal folder As String, ByVal name As String, ByVal ageMinutes As Integer) As String
        Dim fullName As String = Path.Combine(folder, name)
        File.WriteAllText(fullName, name)
        ' Mono reports the earlier of the change and write times as the creation time.
        File.SetLastWriteTime(fullName, Now.AddMinutes(-ageMinutes))
        Return fullName
    End Function

    <Fact>
    Public Sub GetsTheFileNameFromEitherSeparator()
        Assert.Equal("a.txt", clsFileUtils.GetFilenameFromPath("C:/tmp/a.txt"))
        Assert.Equal("b.xml", clsFileUtils.GetFilenameFromPath("C:\in\b.xml"))
        Assert.Equal("plain.txt", clsFileUtils.GetFilenameFromPath("plain.txt"))
    End Sub

    <Fact>
    Public Sub ClearsFilesByExtensionAgeAndKeyword()
        Dim folder As String = NewFolder()
        Dim oldXls As String = NewFile(folder, "old.xls", 180)
        Dim newXls As String = NewFile(folder, "new.xls", 0)
        Dim keyword As String = NewFile(folder, "new_kw.xls", 0)
        Dim upperXls As String = NewFile(folder, "old.XLS", 180)
        Dim oldTxt As String = NewFile(folder, "old.txt", 180)
        Dim newTxt As String = NewFile(folder, "new.txt", 0)
        clsFileUtils.ClearTempFileByExtension({"xls"}, folder, 60, "M", "_kw")
        Assert.False(File.Exists(oldXls))
        Assert.False(File.Exists(keyword))
        Assert.True(File.Exists(newXls))
        Assert.True(File.Exists(upperXls))
        Assert.True(File.Exists(oldTxt))
        clsFileUtils.ClearTempByTime({"txt"}, folder, 2, "H")
        Assert.False(File.Exists(oldTxt))
        Assert.True(File.Exists(newTxt))
    End Sub

    <Fact>
    Public Sub FileIsUsedWhenMissingOrHeldOpen()
        Dim fileName As String = NewFile(NewFolder(), "held.txt", 0)
        Assert.True(clsFileUtils.FileIsUsed(fileName & ".missing"))
        Using New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.None)
            Assert.True(clsFileUtils.FileIsUsed(fileName))
        End Using
        Assert.False(clsFileUtils.FileIsUsed(fileName))
    End Sub

    <Fact>
    Public Sub CopiesAStreamOfSeveralBuffers()
        Dim data(10000) As Byte
        Call New Random(1).NextBytes(data)
        Dim target As New MemoryStream()
        Call New clsStream().CopyData(New MemoryStream(data), target)
        Assert.Equal(data, target.ToArray())
    End Sub

    <Fact>
    Public Sub ExportsATableToAWorkbook()
        Dim folder As String = NewFolder()
        Dim table As New DataTable()
        table.Columns.Add("ID")
        table.Columns.Add("Stock")
        table.Columns.Add("Yard")
        table.Rows.Add(1, "S-1", "AE")
        table.Rows.Add(2, "S-2", "BX")
        Dim ds As New DataSet()
        ds.Tables.Add(table)
        Dim report As New clsExcelReporting With {.log = New clsLog4Net}
        report.CreateWorkSheetFromDataSetValues(ds, 0, "report", folder)
        Assert.Equal({"Stock" & vbTab & "Yard", "S-1" & vbTab & "AE", "S-2" & vbTab & "BX"}, File.ReadAllLines(Path.Combine(folder, "report.xls")))
        ' Data rows follow the titles wherever startRow puts them.
        report.CreateWorkSheetFromDataSetValues(ds, 0, "third", folder, 3)
        Assert.Equal({vbTab, vbTab, "Stock" & vbTab & "Yard", "S-1" & vbTab & "AE", "S-2" & vbTab & "BX"}, File.ReadAllLines(Path.Combine(folder, "third.xls")))
        ' A file that already has the bare name is deleted and nothing is written.
        File.WriteAllText(Path.Combine(folder, "again"), "")
        report.CreateWorkSheetFromDataSetValues(ds, 0, "again", folder, 1)
        Assert.False(File.Exists(Path.Combine(folder, "again")))
        Assert.False(File.Exists(Path.Combine(folder, "again.xls")))
    End Sub
End Class
