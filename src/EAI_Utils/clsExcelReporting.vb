Option Strict Off
Imports System

Imports Microsoft.Office.Interop
Imports System.Data
Imports System.IO
Imports EAI_Utils

Namespace EAI_Utils
''' <summary>
''' Exports one table of a DataSet to a new Excel workbook through Interop. Errors are written to
''' log, so log must be set before the call.
''' </summary>
Public Class clsExcelReporting

    Public log As clsLog4Net
    ''' <summary>
    ''' Create the Sheet and fill the data 
    ''' </summary>
    ''' <param name="dsSource"></param>
    ''' <param name="tableNumber"></param>
    ''' <param name="strfileName"></param>
    ''' <param name="strDestinationFolder"></param>
    ''' <param name="startRow"></param>
    ''' <remarks></remarks>
    Public Sub CreateWorkSheetFromDataSetValues(ByVal dsSource As DataSet, ByVal tableNumber As Integer, ByVal strfileName As String, ByVal strDestinationFolder As String, Optional ByVal startRow As Integer = 1)
        Dim firstRowTitle As Boolean = False
        Dim valueTable As DataTable
        Dim valueRow As DataRow
        Dim valueColumn As DataColumn
        Dim iColumn As Integer = 0
        Dim iRow As Integer = 0
        valueTable = dsSource.Tables(tableNumber)

        Dim oExcel As Excel.Application = Nothing
        Dim oBooks As Excel.Workbook = Nothing
        Dim oSheet As Excel.Worksheet = Nothing
        oExcel = New Excel.Application

        Try
            ' An existing file with the bare name is deleted and the call returns with nothing
            ' written. The saved copy gets ".xls" appended, so this check does not see it.
            If IO.File.Exists(strDestinationFolder & "\" & strfileName) Then
                IO.File.Delete(strDestinationFolder & "\" & strfileName)
                Exit Sub
            End If
            oBooks = oExcel.Workbooks.Add
            oSheet = oBooks.ActiveSheet
            For Each valueColumn In valueTable.Columns
                ' Only the columns other than ID are counted, so ID leaves no empty sheet column.
                If valueColumn.ColumnName <> "ID" Then
                    iColumn = iColumn + 1
                    ' Titles go to row startRow and data rows follow it.
                    oExcel.Cells(startRow, iColumn) = valueColumn.ColumnName
                    oExcel.ActiveCell.Font.Bold = True
                End If
            Next
            For Each valueRow In valueTable.Rows

                ' *** this is done for each datarow in the table, to create the Excel output
                iRow = iRow + 1
                iColumn = 0
                For Each valueColumn In valueTable.Columns
                    If valueColumn.ColumnName <> "ID" Then
                        iColumn = iColumn + 1
                        ' DataRow n goes to sheet row startRow + n, so with titles in row 1 the
                        ' third row lands in row 4.
                        oExcel.Cells(startRow + iRow, iColumn) = valueRow(valueColumn.ColumnName)
                    End If
                Next
            Next
            oSheet.Columns.AutoFit()
            ' Stops Excel prompts on save and close, which would otherwise block an unattended
            ' run.
            oExcel.DisplayAlerts = False
            oBooks.SaveCopyAs(strDestinationFolder & "\" & strfileName + ".xls")
            oBooks.Close()
            releaseObject(oSheet)
            releaseObject(oBooks)

        Catch ex As Exception
            ' When an inner exception exists only it is logged, and the outer one is dropped.
            If ex.InnerException IsNot Nothing Then
                log.LogError(ex.InnerException.ToString)
            Else
                log.LogError(ex.ToString)
            End If
        Finally
            ' Excel quits and is released on every path, so no hidden Excel process stays running.
            oExcel.DisplayAlerts = False
            oExcel.Quit()
            releaseObject(oExcel)
        End Try

    End Sub

    ''' <summary>
    ''' Release every resource 
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <remarks></remarks>
    Private Sub releaseObject(ByVal obj As Object)
        ' The Finally block collects garbage even when the release fails.
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            log.LogError(ex.ToString)
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

End Class
End Namespace
