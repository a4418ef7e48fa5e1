Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Owc11
Imports System.IO
Public Class ExcelIO
    ''' <summary>
    ''' Writes a DataTable to a spreadsheet file through an OWC11 Spreadsheet object: a header row
    ''' at intStRow, the data rows below it, column widths auto-fitted, any existing file deleted,
    ''' and then the export. It returns True only if every step succeeds; on any exception it
    ''' returns False and passes the message back through the ByRef strMsg.
    ''' </summary>
    Function outXlsFile(ByRef dt As DataTable, ByVal strFilePath As String, Optional ByVal intStRow As Integer = 1, Optional ByRef strMsg As String = Nothing, Optional ByVal blnStr As Boolean = True) As Boolean
        '---用Excel顯示資料表的資料---
        Dim blnRtn As Boolean = False
        Dim xls As Spreadsheet
        Dim dc As New DataColumn
        Dim dr As DataRow
        Dim i As Integer
        Dim r As Integer
        Try


            '------
            '建立物件SreadSheet(相當於一個Excel檔案)
            '------
            xls = New Spreadsheet

            '------
            '將欄名一個一個填入第一列
            '------
            i = 0
            ' Headers go in row intStRow and columns start at 1. With intStRow = 1, headers fill
            ' row 1, and because r is reset and then incremented before each row, the data lands
            ' in rows 2, 3 and so on.
            r = intStRow
            For Each dc In dt.Columns
                i += 1
                With xls.Cells(r, i)
                    .Value = dc.ColumnName
                End With
            Next
            '------
            '將資料一筆一筆填入欄位
            '------
            r = intStRow
            For Each dr In dt.Rows
                i = 0
                r += 1
                For Each dc In dt.Columns
                    Dim strCellValue As String
                    i += 1
                    ' A null becomes an empty string; any other value is converted to a String
                    ' when assigned, so every data cell is written as text.
                    If dr.IsNull(dc) Then
                        strCellValue = ""
                    Else
                        strCellValue = dr.Item(dc)
                    End If
                    With xls.Cells(r, i)
                        ' With blnStr set, String-typed columns get the text format "@", except
                        ' the column named 品號, which gets a ten-digit zero-padded number format,
                        ' so a numeric value of 123 would display as 0000000123. Columns of other
                        ' types are left unformatted.
                        If blnStr Then
                            If dc.DataType.ToString() = "System.String" Then
                                If dc.ColumnName = "品號" Then
                                    .NumberFormat = "0000000000"
                                Else
                                    .NumberFormat = "@"
                                End If
                            End If
                        End If
                        .Value = strCellValue
                    End With
                Next
            Next


            ' Selects all cells, then auto-fits each column's width to the longest content written
            ' above.
            xls.Cells.Select()
            xls.Cells.EntireColumn.AutoFit()


            '------
            '檢查檔案是否已存在，若存在則刪除，以保留最新的檔案
            '------
            File.Delete(strFilePath)
            '------
            '將檔案儲存
            '------
            xls.Export(strFilePath, SheetExportActionEnum.ssExportActionNone, SheetExportFormat.ssExportAsAppropriate)
            ' The flag is set only after Export returns, so a failure at any earlier step leaves
            ' the result False.
            blnRtn = True
        Catch objE As Exception
            ' The message reaches the caller only through the ByRef argument, so callers must
            ' check the Boolean result to know whether strMsg is meaningful.
            strMsg = objE.Message
        End Try
        Return blnRtn
    End Function
    ''' <summary>
    ''' DataSet overload that writes one sheet per table, named after its TableName. Here every
    ''' cell, headers included, gets text format "@", and values are converted explicitly with CStr.
    ''' Unlike the DataTable version, it neither deletes an existing file nor auto-fits columns, and
    ''' it has no blnStr option.
    ''' </summary>
    Function outXlsFile(ByRef ds As DataSet, ByVal strFilePath As String, Optional ByVal intStRow As Integer = 1, Optional ByRef strMsg As String = Nothing) As Boolean

        Dim blnRtn As Boolean = False
        Dim xls As Spreadsheet
        Dim dc As New DataColumn
        Dim dr As DataRow
        Dim dt As DataTable
        Dim i As Integer
        Dim r As Integer
        Dim cell As Range
        Try


            '------
            '建立物件SreadSheet(相當於一個Excel檔案)
            '------
            xls = New Spreadsheet
            ' Each table's cells are written through xls.Cells after the new sheet has been added
            ' and renamed through ActiveSheet.
            For Each dt In ds.Tables
                '------
                '建立空白的Sheet
                '------
                xls.Sheets.Add()
                '------
                '將Sheet更名
                '------
                xls.ActiveSheet.Name = dt.TableName
                '------
                '將欄名一個一個填入第一列
                '------
                i = 0
                ' Uses the same layout on each sheet: headers in row intStRow, data starting one
                ' row below.
                r = intStRow
                For Each dc In dt.Columns
                    i += 1
                    cell = xls.Cells(r, i)
                    cell.NumberFormat = "@"
                    cell.Value = dc.ColumnName
                Next
                '------
                '將資料一筆一筆填入欄位
                '------
                r = intStRow
                For Each dr In dt.Rows
                    i = 0
                    r += 1
                    For Each dc In dt.Columns
                        i += 1
                        cell = xls.Cells(r, i)
                        cell.NumberFormat = "@"
                        If dr.IsNull(dc) Then
                            cell.Value = ""
                        Else
                            cell.Value = CStr(dr.Item(dc))
                        End If
                    Next
                Next
            Next
            '------
            '將檔案儲存
            '------
            xls.Export(strFilePath, SheetExportActionEnum.ssExportActionNone, SheetExportFormat.ssExportAsAppropriate)
            blnRtn = True
        Catch objE As Exception
            strMsg = objE.Message
        End Try
        Return blnRtn
    End Function

End Class
