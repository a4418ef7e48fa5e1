' Moves DataTable contents into Excel workbooks and reads workbooks back into DataSets, driving
' Excel through COM interop and, in two methods, through the Jet OLE DB provider. The writers
' build a header row with hidden caption notes and per-column number formats. They then fill the
' data by pasting tab-separated text from the clipboard or by SQL INSERT statements, freeze and
' filter the header, and save over the target path. The readers open the workbook to list its
' sheets, then fill one DataTable per sheet from cell text or from a SELECT over the sheet. Each
' method starts its own Excel instance and quits it before returning, and the methods that paste
' or copy replace the clipboard contents.
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Reflection
Imports System.Text

''' <summary>
''' Holds no fields, so each method stands alone and reports failure through its result and the
''' ByRef strMsg text rather than by throwing, except where a workbook is opened before the Try.
''' </summary>
Public Class MsExcel

    ''' <summary>
    ''' Writes dt to a new workbook at strFilePath with the header in row intStRow and data from row
    ''' intStRow + 1. The result is True only after the save and cleanup finish; any exception lands
    ''' in strMsg as ex.ToString and leaves the result False.
    ''' </summary>
    Public Function outXlsFile(ByRef dt As DataTable, ByVal strFilePath As String, Optional ByVal intStRow As Integer = 1, Optional ByRef strMsg As String = "") As Boolean

        outXlsFile = False

        Try
            Dim c_Excel As Microsoft.Office.Interop.Excel.Application
            Dim Book As Microsoft.Office.Interop.Excel.Workbook
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
            Dim r As Microsoft.Office.Interop.Excel.Range
            Dim intCol, intRow As Integer

            Dim col As New DataColumn
            Dim row As DataRow
            Dim strDataType As String

            intRow = intStRow
            Dim strBuffer As New System.Text.StringBuilder '提升連接字串的性能，減少記憶體耗用！

            ' Builds the clipboard text before Excel starts: one line per row, with a tab after
            ' every cell and a bare tab for a null. For two columns holding 5 and null the line is
            ' 5, tab, tab, line break, which Excel splits back into columns A and B.
            For Each row In dt.Rows
                For Each col In dt.Columns
                    If row.IsNull(col) Then
                        strBuffer.Append(vbTab)
                    Else
                        strBuffer.Append(PasteText(row(col)) & vbTab)
                    End If
                Next
                strBuffer.AppendLine()
            Next


            c_Excel = New Microsoft.Office.Interop.Excel.Application
            Book = c_Excel.Workbooks.Add
            sheet = Book.Worksheets(1)
            ' dt is ByRef, so an empty TableName is filled in on the caller's table while the
            ' sheet keeps its default name; a non-empty name renames the sheet, and a name Excel
            ' does not allow ends in the Catch.
            If dt.TableName = "" Then
                dt.TableName = "Sheet1"
            Else
                sheet.Name = dt.TableName
            End If


            intCol = 0
            intRow = intStRow

            ' Column k of dt goes to column k of the sheet, and the caption is kept as a hidden
            ' cell note only when it differs from the column name.
            For Each col In dt.Columns
                intCol = intCol + 1

                r = sheet.Cells(intRow, intCol)
                r.Value = col.ColumnName

                If col.Caption <> col.ColumnName Then
                    r.AddComment()
                    r.Comment.Visible = False
                    r.Comment.Text(col.Caption)
                End If

                '設定儲存格的資料型態
                strDataType = col.DataType.ToString


                ' Formats are set on whole sheet columns before the paste, so the pasted text is
                ' read under them; text format @ keeps values such as 007 with their leading
                ' zeros, and unlisted types stay General.
                Select Case strDataType

                    Case "System.Double"

                        '自動千分號（含小數點兩位，負數時顯紅色的）
                        sheet.Columns(intCol).NumberFormatLocal = "#,##0.00;[紅色]-#,##0.00;_-* "" - ""??_-;_-@_-"

                    Case "System.DateTime"

                        sheet.Columns(intCol).NumberFormatLocal = "yyyy/m/d"

                    Case "System.String"
                        sheet.Columns(intCol).NumberFormatLocal = "@"

                    Case Else

                End Select
            Next

            ' Replaces whatever was on the clipboard; it is cleared again right after the paste.
            My.Computer.Clipboard.SetText(strBuffer.ToString)

            ' & binds looser than +, so intStRow = 1 selects A2; Paste without a destination puts
            ' the text at that selection, directly under the header.
            sheet.Range("A" & intStRow + 1, Missing.Value).Select()
            sheet.Paste(Missing.Value, Missing.Value)
            My.Computer.Clipboard.Clear()

            ' SplitRow = n with FreezePanes keeps the top n rows in view, so with the default
            ' intStRow of 1 only the header stays fixed while scrolling.
            c_Excel.ActiveWindow.SplitRow = intStRow
            c_Excel.ActiveWindow.FreezePanes = True

            sheet.Rows(intStRow, Missing.Value).AutoFilter()

            ' Sizing every column to its content and then selecting A1 makes the saved workbook
            ' open with the cursor at A1.
            sheet.Cells.Select()
            sheet.Cells.EntireColumn.AutoFit()

            sheet.Range("A1", Missing.Value).Select()

            ' File.Delete does nothing when the file is absent; removing an existing file first
            ' keeps SaveAs from meeting a file already at that path.
            File.Delete(strFilePath)
            Book.SaveAs(strFilePath, _
                Missing.Value, _
                Missing.Value, _
                Missing.Value, _
                Missing.Value, _
                Missing.Value, _
                Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange, _
                Missing.Value, _
                Missing.Value, _
                Missing.Value, _
                Missing.Value, _
                Missing.Value)

            ' COM objects are released child first: the sheet, then the closed workbook, then the
            ' application after Quit, so no .NET reference holds them once Excel has quit.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            sheet = Nothing
            Book.Close(False, Missing.Value, Missing.Value)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(Book)
            Book = Nothing

            c_Excel.Quit()
            System.Runtime.InteropServices.Marshal.ReleaseComObject(c_Excel)
            c_Excel = Nothing

            outXlsFile = True
        Catch ex As Exception
            strMsg = ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Writes dt like outXlsFile with the header fixed in row 1. It differs by deleting the extra
    ''' default sheets and by formatting String columns only when the column is named 品號, which gets
    ''' the ten-digit format while other strings stay General.
    ''' </summary>
    Public Function outXlsFileOle2(ByRef dt As DataTable, ByVal strFilePath As String, ByRef strMsg As String) As Boolean

        outXlsFileOle2 = False

        Try
            Dim c_Excel As Microsoft.Office.Interop.Excel.Application
            Dim Book As Microsoft.Office.Interop.Excel.Workbook
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet


            c_Excel = New Microsoft.Office.Interop.Excel.Application
            Book = c_Excel.Workbooks.Add
            sheet = Book.Worksheets(1)

            Dim col As New DataColumn
            Dim row As DataRow
            Dim strDataType As String


            '刪除默認的多餘工作表，防止空格式伴隨出現
            c_Excel.DisplayAlerts = False
            ' Alerts are off so the deletions run without a confirmation prompt; if a sheet with
            ' either name is missing the lookup throws and the method returns False.
            Book.Worksheets("Sheet2").Delete()
            Book.Worksheets("Sheet3").Delete()
            c_Excel.DisplayAlerts = True
            If dt.TableName = "" Then
                dt.TableName = "Sheet1"
            Else
                sheet.Name = dt.TableName
            End If

            Dim intCol As Integer = 0 '每列的儲存格數
            Dim intRow As Integer = 1 '行數：Excel表的行數（第一行為1，第二行為2……）

            Dim r As Microsoft.Office.Interop.Excel.Range

            'Numberformatlocal是對指定儲存格進行設定的過程，最好是用循環儲存格方案的。

            For Each col In dt.Columns

                intCol = intCol + 1

                r = sheet.Cells(intRow, intCol)
                r.Value = col.ColumnName

                If col.Caption <> col.ColumnName Then
                    r.AddComment()
                    r.Comment.Visible = False
                    r.Comment.Text(col.Caption)
                End If

                '設定儲存格的資料型態
                strDataType = col.DataType.ToString

                Select Case strDataType

                    Case "System.Double"

                        '自動千分號（含小數點兩位，負數時顯紅色的）
                        sheet.Columns(intCol).NumberFormatLocal = "#,##0.00;[紅色]-#,##0.00;_-* "" - ""??_-;_-@_-"

                    Case "System.DateTime"

                        sheet.Columns(intCol).NumberFormatLocal = "yyyy/m/d"

                    Case "System.String"

                        ' Format 0000000000 pads a numeric cell to ten digits, so a pasted 12345
                        ' shows as 0000012345; text that is not a number is shown unchanged.
                        If col.ColumnName = "品號" Then
                            sheet.Columns(intCol).NumberFormatLocal = "0000000000"
                        End If

                    Case Else

                End Select
            Next


            Dim strBuffer As New System.Text.StringBuilder '提升連接字串的性能

            For Each row In dt.Rows
                For Each col In dt.Columns
                    If row.IsNull(col) Then
                        strBuffer.Append(vbTab)
                    Else
                        strBuffer.Append(PasteText(row(col)) & vbTab)
                    End If
                Next
                strBuffer.AppendLine()

            Next

            ' Worksheet.Paste without a destination uses the current selection, so selecting A2
            ' places the first data row under the header.
            r = sheet.Cells(2, 1)
            r.Select()

            c_Excel.DisplayAlerts = False

            ' Excel is visible only while the paste runs, with alerts off, and is hidden again
            ' before the layout steps.
            c_Excel.Visible = True

            My.Computer.Clipboard.SetText(strBuffer.ToString)
            sheet.Paste(Missing.Value, Missing.Value)
            My.Computer.Clipboard.Clear()

            c_Excel.Visible = False
            c_Excel.DisplayAlerts = True

            c_Excel.ActiveWindow.SplitRow = 1
            c_Excel.ActiveWindow.FreezePanes = True

            sheet.Rows(1, Missing.Value).AutoFilter()

            sheet.Cells.Select()
            sheet.Cells.EntireColumn.AutoFit()

            sheet.Range("A1", Missing.Value).Select()

            File.Delete(strFilePath)

            Book.SaveAs(strFilePath, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            sheet = Nothing
            Book.Close(False, Missing.Value, Missing.Value)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(Book)
            Book = Nothing

            c_Excel.Quit()

            System.Runtime.InteropServices.Marshal.ReleaseComObject(c_Excel)
            c_Excel = Nothing

            outXlsFileOle2 = True

        Catch ex As Exception
            strMsg = ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Writes dt in two phases. Interop first creates and saves a workbook holding only the header
    ''' row and column formats; then the Jet OLE DB provider opens that file and appends each row
    ''' with an INSERT. The result is True only when every INSERT has run, and a failure in either
    ''' phase goes to strMsg.
    ''' </summary>
    Public Function outXlsFileOle(ByRef dt As DataTable, ByVal strFilePath As String, ByRef strMsg As String) As Boolean

        outXlsFileOle = False

        Try
            Dim c_Excel As Microsoft.Office.Interop.Excel.Application
            Dim Book As Microsoft.Office.Interop.Excel.Workbook
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet

            c_Excel = New Microsoft.Office.Interop.Excel.Application
            Book = c_Excel.Workbooks.Add
            sheet = Book.Worksheets(1)

            Dim col As New DataColumn
            Dim row As DataRow
            Dim strDataType As String

            '刪除默認的多餘工作表，防止空格式伴隨出現
            c_Excel.DisplayAlerts = False
            Book.Worksheets("Sheet2").Delete()
            Book.Worksheets("Sheet3").Delete()
            c_Excel.DisplayAlerts = True
            If dt.TableName = "" Then
                dt.TableName = "Sheet1"
            Else
                sheet.Name = dt.TableName
            End If

            '該方案對指定儲存格進行設定，最好是用循環儲存格的。註：需先輸入資料，再進行設定儲存格格式
            Dim intCol As Integer = 0 '每列的儲存格數
            Dim intRow As Integer = 1 '行數：Excel表的行數（第一行為1，第二行為2……）

            Dim r As Microsoft.Office.Interop.Excel.Range

            'Numberformatlocal是對指定儲存格進行設定的過程，最好是用循環儲存格方案的。

            For Each col In dt.Columns

                intCol = intCol + 1

                r = sheet.Cells(intRow, intCol)
                r.Value = col.ColumnName

                If col.Caption <> col.ColumnName Then
                    r.AddComment()
                    r.Comment.Visible = False
                    r.Comment.Text(col.Caption)
                End If

                '設定儲存格的資料型態
                strDataType = col.DataType.ToString

                Select Case strDataType

                    Case "System.Double"

                        '自動千分號（含小數點兩位，負數時顯紅色的）
                        sheet.Columns(intCol).NumberFormatLocal = "#,##0.00;[紅色]-#,##0.00;_-* "" - ""??_-;_-@_-"

                    Case "System.DateTime"

                        sheet.Columns(intCol).NumberFormatLocal = "yyyy/m/d"

                    Case "System.String"

                        If col.ColumnName = "品號" Then
                            sheet.Columns(intCol).NumberFormatLocal = "0000000000"
                        Else
                            sheet.Columns(intCol).NumberFormatLocal = "@"
                        End If

                    Case Else

                End Select
            Next

            c_Excel.ActiveWindow.SplitRow = 1
            c_Excel.ActiveWindow.FreezePanes = True

            sheet.Rows(1, Missing.Value).AutoFilter()

            sheet.Cells.Select()
            sheet.Cells.EntireColumn.AutoFit()

            sheet.Range("A1", Missing.Value).Select()

            File.Delete(strFilePath)

            Book.SaveAs(strFilePath, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value, _
                        Missing.Value)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
            sheet = Nothing
            Book.Close(False, Missing.Value, Missing.Value)

            System.Runtime.InteropServices.Marshal.ReleaseComObject(Book)
            Book = Nothing

            c_Excel.Quit()

            System.Runtime.InteropServices.Marshal.ReleaseComObject(c_Excel)
            c_Excel = Nothing

            ' The OLE DB phase runs only when the save produced a file; otherwise the result stays
            ' False and strMsg keeps its incoming value.
            If File.Exists(strFilePath) Then

                Dim dhExcel As New oleDbAccess
                Dim strConn As String

                Try

                    strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=FILENAME;Extended Properties=Excel 8.0;" '連接excel檔的連接字串，直接給出檔案完整的路徑

                    ' The path is wrapped in double quotes inside the connection string, so a path
                    ' containing spaces stays one Data Source value.
                    strConn = strConn.Replace("FILENAME", """" & strFilePath & """")

                    dhExcel.subOpenConn(strConn)


                    Dim getSql As New getScript
                    Dim htData As Hashtable


                    ' One Hashtable per row maps each column name to a quoted literal with inner
                    ' quotes doubled, so say "hi" becomes "say ""hi""", and a null becomes an
                    ' empty quoted string.
                    For Each row In dt.Rows

                        htData = New Hashtable

                        For Each col In dt.Columns

                            If row.IsNull(col) Then
                                htData.Add(col.ColumnName, """""")
                            Else
                                htData.Add(col.ColumnName, """" & CStr(row(col)).Replace("""", """""") & """")
                            End If

                        Next

                        ' [TableName$] is how the Jet Excel provider names a worksheet, so rows
                        ' land on the sheet given dt.TableName earlier, below its header row.
                        dhExcel.execSQLCmd(getSql.f_getInsertScript("[" & dt.TableName & "$]", htData), Nothing)

                    Next


                    outXlsFileOle = True

                Catch ex As Exception

                    strMsg = ex.ToString

                End Try

                ' Runs whether or not an INSERT failed, because the inner Catch absorbs the
                ' exception.
                dhExcel.subCloseConn()

            End If

        Catch ex As Exception
            strMsg = ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Opens the workbook, collects each worksheet name as an empty DataTable in workbook order,
    ''' and returns the first name through strSheetName. The result is True only if the open and
    ''' close succeed, and a failure puts ex.Message in strMsg.
    ''' </summary>
    Public Function getSheetName(ByVal strFilePath As String, _
                                        ByRef strSheetName As String, _
                                        Optional ByRef strMsg As String = Nothing) As Boolean

        Dim dsTemp As New DataSet
        Dim dtTemp As DataTable

        getSheetName = False

        Try

            Dim xlObj As New Microsoft.Office.Interop.Excel.Application '應用其api，無密碼打開EXCEL檔

            Dim book As Microsoft.Office.Interop.Excel.Workbook
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet

            book = xlObj.Workbooks.Open(strFilePath)
            dsTemp = New DataSet(book.Name)

            For Each sheet In book.Worksheets
                dtTemp = New DataTable(sheet.Name)
                dsTemp.Tables.Add(dtTemp)
            Next

            strSheetName = dsTemp.Tables(0).TableName

            book.Close(False)
            xlObj.Quit()

            getSheetName = True

        Catch ex As Exception

            strMsg = ex.Message

        End Try

    End Function

    ''' <summary>
    ''' Returns a DataSet named after the workbook with one table per worksheet, filled by the Jet
    ''' OLE DB provider. Interop only supplies the sheet names and is closed before the connection
    ''' opens. On failure the DataSet is returned with whatever tables exist so far, and strMsg
    ''' holds ex.Message.
    ''' </summary>
    Public Function openXlsFileOle(ByVal strFilePath As String, Optional ByRef strMsg As String = Nothing) As DataSet

        Dim dsTemp As New DataSet
        Dim dhExcel As oleDbAccess
        Dim dtTemp As DataTable
        Dim strConn As String
        Dim strSql As String

        Try

            Dim xlObj As New Microsoft.Office.Interop.Excel.Application  '應用其api，無密碼打開EXCEL檔

            Dim book As Microsoft.Office.Interop.Excel.Workbook
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet

            book = xlObj.Workbooks.Open(strFilePath)
            dsTemp = New DataSet(book.Name)

            For Each sheet In book.Worksheets
                dtTemp = New DataTable(sheet.Name)
                dsTemp.Tables.Add(dtTemp)
            Next

            book.Close(False)
            xlObj.Quit()

            strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=FILENAME;Extended Properties=EXCEL 8.0;"
            strConn = strConn.Replace("FILENAME", """" & strFilePath & """")


            ' The placeholder Sheet is swapped per table, so a sheet named Data is read with
            ' SELECT * FROM [Data$].
            strSql = "SELECT * FROM [Sheet$]"

            dhExcel = New oleDbAccess

            dhExcel.subOpenConn(strConn)

            '在相同的數據庫連接中執行循環查詢所有的工作表
            For Each dtTemp In dsTemp.Tables
                ' Every sheet is queried over the single connection opened above, and each query
                ' fills the table named after its sheet.
                dhExcel.getDataTable(dtTemp, strSql.Replace("Sheet", dtTemp.TableName))
            Next

            dhExcel.subCloseConn()

        Catch ex As Exception

            strMsg = ex.Message
            ' dhExcel is still Nothing when the failure came before the connection object was
            ' created, so the close is skipped then.
            If Not dhExcel Is Nothing Then dhExcel.subCloseConn()

        End Try

        Return dsTemp

    End Function

    ''' <summary>
    ''' Reads every worksheet through interop into a DataTable of strings. Row 1 gives the column
    ''' names, and each later row down to the block's last row becomes a data row. The block is
    ''' measured from A1 along row 1 and column A, so anything past the first blank in either is not
    ''' read.
    ''' </summary>
    Public Function openXlsFile(ByVal strFilePath As String, _
                                        Optional ByRef strMsg As String = Nothing) As DataSet

        Dim dsTemp As New DataSet
        Dim dtTemp As DataTable
        Dim colTemp As New DataColumn
        Dim rowTemp As DataRow

        Try

            Dim xlObj As New Microsoft.Office.Interop.Excel.Application

            Dim book As Microsoft.Office.Interop.Excel.Workbook
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
            Dim r As Microsoft.Office.Interop.Excel.Range

            Dim intFCol, intLCol, intFRow, intLRow As Integer '列、行的第一個和最後一個值

            book = xlObj.Workbooks.Open(strFilePath)
            dsTemp = New DataSet(book.Name)

            For Each sheet In book.Worksheets

                dtTemp = New DataTable(sheet.Name)

                r = sheet.Cells(1, 1)

                ' With B1 or A2 empty the block ends at A1, where End would run to the sheet edge.
                '最右一列
                intLCol = If(sheet.Cells(1, 2).Value Is Nothing, 1, r.End(Excel.XlDirection.xlToRight).Column)
                '最後一行
                intLRow = If(sheet.Cells(2, 1).Value Is Nothing, 1, r.End(Excel.XlDirection.xlDown).Row)

                ' With headers in A1:C1 and values in A2:A5, intLCol is 3 and intLRow is 5, giving
                ' three columns and four rows; with A2 empty intLRow is 1 and the row loop 2 To 1
                ' adds nothing.
                For intFCol = 1 To intLCol
                    r = sheet.Cells(1, intFCol)
                    ' Two equal header texts make Columns.Add throw DuplicateNameException, which
                    ' ends the read with strMsg set.
                    colTemp = New DataColumn(r.Text)
                    dtTemp.Columns.Add(colTemp)
                Next

                For intFRow = 2 To intLRow

                    rowTemp = dtTemp.NewRow

                    For intFCol = 1 To intLCol

                        r = sheet.Cells(intFRow, intFCol)

                        ' Item is zero-based while sheet columns start at 1, hence intFCol - 1;
                        ' Text is what the cell displays, so numbers and dates arrive as formatted
                        ' strings.
                        rowTemp.Item(intFCol - 1) = r.Text

                    Next

                    dtTemp.Rows.Add(rowTemp)

                Next

                dsTemp.Tables.Add(dtTemp)

            Next

            book.Close()

            xlObj.Quit()

        Catch ex As Exception

            strMsg = ex.Message

        End Try

        Return dsTemp

    End Function

    ''' <summary>
    ''' Converts numbers stored as text on sheet strSheet into real values in place. A temporary
    ''' sheet gets one formula per cell of the A1 block, and the computed results are pasted back
    ''' over the source as values. The workbook is saved only on success and Excel is closed either
    ''' way. Failing to open the file or find the sheet throws to the caller, since those steps run
    ''' before the Try.
    ''' </summary>
    Public Function 轉換Excel為可計算(ByVal strFilePath As String, _
                                Optional ByRef strMsg As String = Nothing, _
                                Optional ByRef strSheet As String = "Sheet1") As Boolean

        Dim xlObj As New Microsoft.Office.Interop.Excel.Application
        轉換Excel為可計算 = False

        Dim book As Microsoft.Office.Interop.Excel.Workbook
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim strSheetNameNew As String
        Dim strFormula As String

        '將文字格式的數字（文本類型）轉換為公式，該工作表與原始工作表相連，中間帶空白格的表計算，
        '輸出表只到最後數據行，其Excel一次性可處理完的資料（以A1、行數、列數為參數）

        book = xlObj.Workbooks.Open(strFilePath)

        sheet = book.Worksheets(strSheet)

        ' In R1C1 notation a bare RC means the formula's own row and column, so one formula filled
        ' over the whole range makes each temporary cell read its counterpart on the source sheet.
        strFormula = "=IF(ISERR(VALUE('Sheet1'!RC)),'Sheet1'!RC,VALUE('Sheet1'!RC))"

        Dim intLastCol As Integer
        Dim intLastRow As Integer


        Dim r As Microsoft.Office.Interop.Excel.Range


        Try

            ' End stops at the first blank cell, so the range is the block before the first gap in
            ' row 1 and column A. With B1 or A2 empty the block ends at A1, where End would run to
            ' the sheet edge.
            r = sheet.Cells(1, 1)
            'Get column
            intLastCol = If(sheet.Cells(1, 2).Value Is Nothing, 1, r.End(Excel.XlDirection.xlToRight).Column)
            'Get row
            intLastRow = If(sheet.Cells(2, 1).Value Is Nothing, 1, r.End(Excel.XlDirection.xlDown).Row)

            '增加暫時的工作表
            sheet = book.Worksheets.Add
            ' The temporary sheet's name is kept because sheet is pointed back at the source
            ' below, and the temporary one must be found again for deletion.
            strSheetNameNew = sheet.Name

            r = sheet.Range(sheet.Cells(1, 1), sheet.Cells(intLastRow, intLastCol))
            ' With strSheet = Data the formula reads
            ' =IF(ISERR(VALUE('Data'!RC)),'Data'!RC,VALUE('Data'!RC)); a source cell holding the
            ' text 12 yields the number 12, and abc yields abc unchanged.
            r.FormulaR1C1 = strFormula.Replace("Sheet1", strSheet)

            'Copy
            r.Copy()
            '選擇性粘貼（只貼上值）
            sheet = book.Worksheets(strSheet)
            r = sheet.Cells(1, 1)

            ' The copied range has the source block's exact size, so pasting values only at A1
            ' overwrites that same block with the computed results.
            r.PasteSpecial(Excel.XlPasteType.xlPasteValues, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
            sheet.Cells.EntireColumn.AutoFit()

            '刪除暫時的工作表
            xlObj.DisplayAlerts = False
            ' Alerts are off so deleting the temporary sheet does not wait on a confirmation
            ' prompt.
            book.Worksheets(strSheetNameNew).Delete()
            xlObj.DisplayAlerts = True

            轉換Excel為可計算 = True

        Catch ex As Exception

            strMsg = ex.ToString

        End Try

        ' Only a finished conversion is saved; after a failure the file stays as it was.
        If 轉換Excel為可計算 Then book.Save()
        ' Cleanup runs whether or not the Try succeeded; sheet is the source sheet here unless the
        ' failure came between adding the temporary sheet and switching back.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
        sheet = Nothing
        ' Close(False) discards anything not saved, which after a failure includes the partial
        ' conversion.
        book.Close(False)

        System.Runtime.InteropServices.Marshal.ReleaseComObject(book)
        book = Nothing

        xlObj.Quit()

        System.Runtime.InteropServices.Marshal.ReleaseComObject(xlObj)
        xlObj = Nothing

    End Function

    ''' <summary>
    ''' Opens sheet strSheet, measures the block from A1 like the readers above, and copies that
    ''' range to the clipboard. It then closes the workbook without saving and quits Excel. On
    ''' failure strMsg holds ex.ToString and the result is set to an empty string.
    ''' </summary>
    Public Function ExcelToHtml(ByVal strFilePath As String, _
                                Optional ByRef strMsg As String = Nothing, _
                                Optional ByRef strSheet As String = "Sheet1") As String

        Dim xlObj As New Microsoft.Office.Interop.Excel.Application
        Dim book As Microsoft.Office.Interop.Excel.Workbook
        Dim sheet As Microsoft.Office.Interop.Excel.Worksheet

        Dim intLastCol As Integer
        Dim intLastRow As Integer

        Dim r As Microsoft.Office.Interop.Excel.Range


        book = xlObj.Workbooks.Open(strFilePath)
        sheet = book.Worksheets(strSheet)


        Try

            '找到要複製的範圍
            ' With B1 or A2 empty the block ends at A1, where End would run to the sheet edge.
            r = sheet.Cells(1, 1)
            'Get column
            intLastCol = If(sheet.Cells(1, 2).Value Is Nothing, 1, r.End(Excel.XlDirection.xlToRight).Column)
            'Get row
            intLastRow = If(sheet.Cells(2, 1).Value Is Nothing, 1, r.End(Excel.XlDirection.xlDown).Row)

            '將工作範圍複製到剪貼簿
            r = sheet.Range(sheet.Cells(1, 1), sheet.Cells(intLastRow, intLastCol))
            r.Copy()

        Catch ex As Exception

            strMsg = ex.ToString
            ExcelToHtml = ""

        End Try

        '釋放物件 
        System.Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
        sheet = Nothing

        book.Close(False)

        System.Runtime.InteropServices.Marshal.ReleaseComObject(book)
        book = Nothing

        xlObj.Quit()

        System.Runtime.InteropServices.Marshal.ReleaseComObject(xlObj)
        xlObj = Nothing

    End Function

    ''' <summary>
    ''' A value as one cell of the pasted text: one that holds a tab, a line break or a quote is put
    ''' in quotes with its quotes doubled, which Excel reads back as a single cell.
    ''' </summary>
    Private Shared Function PasteText(ByVal value As Object) As String
        ' The Object is converted to text by VB's implicit conversion rules, so dates and numbers
        ' become their current-culture text.
        Dim strValue As String = value
        ' Plain values pass unchanged; only a value holding a tab, line break or quote is wrapped.
        If strValue.IndexOfAny(New Char() {ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, """"c}) < 0 Then Return strValue
        ' The text say "hi" becomes "say ""hi""", so Excel keeps the inner quotes and the whole
        ' value in one cell.
        Return """" & strValue.Replace("""", """""") & """"
    End Function

End Class
