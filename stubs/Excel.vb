' Stand-in for Microsoft Excel's COM automation server, which cannot be had here. It holds only what
' clsExcelReporting calls: an application with workbooks, one worksheet a workbook, cells set by
' (row, column) from 1, and SaveCopyAs, which writes the active sheet as tab-separated text.
Namespace Microsoft.Office.Interop.Excel

Public Class Application
    Private ReadOnly _workbooks As New WorkbookCollection()

    Public Property DisplayAlerts As Boolean = True

    Public ReadOnly Property Workbooks As Workbooks
        Get
            Return _workbooks
        End Get
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return _workbooks.Active.ActiveSheet.Cells
        End Get
    End Property

    ''' <summary>
    ''' ActiveCell gives the whole sheet's cells here, unlike Excel, where it is the single active
    ''' cell.
    ''' </summary>
    Public ReadOnly Property ActiveCell As Range
        Get
            Return _workbooks.Active.ActiveSheet.Cells
        End Get
    End Property

    ''' <summary>
    ''' Quit does nothing here, unlike Excel, which ends the application.
    ''' </summary>
    Public Sub Quit()
    End Sub
End Class

Public Class WorkbookCollection
    Implements Workbooks

    Private ReadOnly _books As New List(Of Workbook)
    Public Active As Workbook

    Public Function Add(Optional ByVal Template As Object = Nothing) As Workbook Implements Workbooks.Add
        Active = New Workbook("Book" & (_books.Count + 1))
        _books.Add(Active)
        Return Active
    End Function

    Default Public ReadOnly Property _Default(ByVal Index As Object) As Workbook Implements Workbooks._Default
        Get
            ' A name that matches no workbook gives Nothing here, unlike Excel, which raises an
            ' error.
            If TypeOf Index Is String Then Return _books.Find(Function(b) b.Name = CStr(Index))
            Return _books(CInt(Index) - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _books.GetEnumerator()
    End Function
End Class

Public Class Workbook
    Implements _Workbook

    Public ReadOnly Name As String
    Private ReadOnly _sheet As New Worksheet()

    Public Sub New(ByVal bookName As String)
        Name = bookName
    End Sub

    Public ReadOnly Property ActiveSheet As Object Implements _Workbook.ActiveSheet
        Get
            Return _sheet
        End Get
    End Property

    Public Sub SaveCopyAs(Optional ByVal Filename As Object = Nothing) Implements _Workbook.SaveCopyAs
        Dim grid As Dictionary(Of Integer, Dictionary(Of Integer, Object)) = _sheet.Cells.Values
        Dim lastColumn As Integer = 0
        For Each row In grid.Values
            lastColumn = Math.Max(lastColumn, row.Keys.Max())
        Next
        Using writer As New IO.StreamWriter(CStr(Filename))
            For r As Integer = 1 To If(grid.Count = 0, 0, grid.Keys.Max())
                Dim fields(lastColumn - 1) As String
                For c As Integer = 1 To lastColumn
                    If grid.ContainsKey(r) AndAlso grid(r).ContainsKey(c) Then fields(c - 1) = Convert.ToString(grid(r)(c))
                Next
                writer.WriteLine(String.Join(vbTab, fields))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Close ignores all its arguments and leaves the workbook in the collection, unlike Excel,
    ''' which closes it and removes it from Workbooks.
    ''' </summary>
    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, Optional ByVal RouteWorkbook As Object = Nothing) Implements _Workbook.Close
    End Sub
End Class

Public Class Worksheet
    Public ReadOnly Cells As New Range()

    Public ReadOnly Property Columns As Range
        Get
            Return Cells
        End Get
    End Property
End Class

Public Class Range
    Public ReadOnly Values As New Dictionary(Of Integer, Dictionary(Of Integer, Object))
    Public ReadOnly Property Font As Font = New CellFont()

    Default Public Property Item(ByVal row As Integer, ByVal column As Integer) As Object
        Get
            If Values.ContainsKey(row) AndAlso Values(row).ContainsKey(column) Then Return Values(row)(column)
            Return Nothing
        End Get
        Set(ByVal value As Object)
            If row < 1 OrElse column < 1 Then Throw New ArgumentOutOfRangeException("row, column", "Cells start at row 1 and column 1.")
            If Not Values.ContainsKey(row) Then Values(row) = New Dictionary(Of Integer, Object)
            Values(row)(column) = value
        End Set
    End Property

    ''' <summary>
    ''' AutoFit changes nothing here, unlike Excel, which resizes the columns to fit their contents.
    ''' </summary>
    Public Sub AutoFit()
    End Sub
End Class

Public Class CellFont
    Implements Font

    Public Property Bold As Object Implements Font.Bold
End Class

End Namespace
