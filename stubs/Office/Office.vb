' Stand-in for Microsoft Excel and Office Web Components 11, which are COM servers that cannot be
' had here. It keeps each sheet's cells in memory and saves a workbook as an Excel 2003 XML
' spreadsheet. Only the members that ADO_Net calls are here; formats, comments, filters, windows,
' AutoFit and selection are kept or ignored. A formula set through FormulaR1C1 is computed once for
' each cell (IF, ISERR, VALUE and R1C1 references); one set through Value is kept as text.
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    Public Enum XlSaveAsAccessMode
        xlExclusive = 3
        xlNoChange = 1
        xlShared = 2
    End Enum

    Public Enum XlPasteType
        xlPasteAll = -4104
        xlPasteValues = -4163
    End Enum

    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum

    Public Class Application
        Public DisplayAlerts As Boolean = True
        Public Visible As Boolean
        Public ReadOnly Workbooks As New Workbooks
        Public ReadOnly ActiveWindow As New Window

        ''' <summary>
        ''' This stub's Quit does nothing, whereas Excel's Quit closes the Excel application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Window
        Public SplitRow As Integer
        Public FreezePanes As Boolean
    End Class

    Public Class Workbooks
        ''' <summary>
        ''' In this stub the new workbook joins no collection, unlike Excel, where Workbooks.Add
        ''' also adds it to Workbooks.
        ''' </summary>
        Public Function Add() As Workbook
            Return New Workbook
        End Function

        Public Function Open(ByVal Filename As String) As Workbook
            Dim book As New Workbook(False)
            ' This stub reads only an Excel 2003 XML spreadsheet, while Excel's Open also reads
            ' its binary and other formats.
            book.Load(Filename)
            Return book
        End Function
    End Class

    Public Class Workbook
        ''' <summary>
        ''' Here every workbook is named Book1, while Excel numbers new workbooks Book1, Book2 and
        ''' so on.
        ''' </summary>
        Public Name As String = "Book1"
        Public ReadOnly Worksheets As Sheets
        Friend ActiveSheetValue As Worksheet
        Private strPath As String

        Public Sub New()
            Me.New(True)
        End Sub

        Friend Sub New(ByVal blnDefaultSheets As Boolean)
            Worksheets = New Sheets(Me)
            If blnDefaultSheets Then
                For i As Integer = 1 To 3
                    Worksheets.Add()
                Next
                ActiveSheetValue = Worksheets.Item(1)
            End If
        End Sub

        Public ReadOnly Property ActiveSheet() As Worksheet
            Get
                Return ActiveSheetValue
            End Get
        End Property

        Friend Overridable Function NewSheet() As Worksheet
            Return New Worksheet(Me)
        End Function

        Public Sub SaveAs(ByVal Filename As Object, ByVal FileFormat As Object, ByVal Password As Object, _
                          ByVal WriteResPassword As Object, ByVal ReadOnlyRecommended As Object, _
                          ByVal CreateBackup As Object, ByVal AccessMode As XlSaveAsAccessMode, _
                          ByVal ConflictResolution As Object, ByVal AddToMru As Object, _
                          ByVal TextCodepage As Object, ByVal TextVisualLayout As Object, ByVal Local As Object)
            ' This stub ignores FileFormat, the passwords, AccessMode and the other arguments and
            ' always writes an XML spreadsheet, while Excel saves in the format that FileFormat
            ' names.
            strPath = CStr(Filename)
            Name = Path.GetFileName(strPath)
            Save()
        End Sub

        Public Sub Save()
            Dim settings As New XmlWriterSettings
            settings.Indent = True
            Using writer As XmlWriter = XmlWriter.Create(strPath, settings)
                writer.WriteStartDocument()
                writer.WriteProcessingInstruction("mso-application", "progid=""Excel.Sheet""")
                writer.WriteStartElement("Workbook", SpreadsheetNs)
                writer.WriteAttributeString("xmlns", "ss", Nothing, SpreadsheetNs)
                For Each sheet As Worksheet In Worksheets
                    sheet.Write(writer)
                Next
                writer.WriteEndElement()
            End Using
        End Sub

        Friend Sub Load(ByVal strFile As String)
            strPath = strFile
            Name = Path.GetFileName(strFile)
            Dim doc As New XmlDocument
            doc.Load(strFile)
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("ss", SpreadsheetNs)
            For Each node As XmlElement In doc.SelectNodes("/ss:Workbook/ss:Worksheet", ns)
                Dim sheet As Worksheet = Worksheets.Add()
                sheet.Read(node, ns)
            Next
            If Worksheets.Count > 0 Then ActiveSheetValue = Worksheets.Item(1)
        End Sub

        ''' <summary>
        ''' This stub's Close is empty, so nothing is saved and the workbook stays usable, while
        ''' Excel's Close closes the workbook and saves it when SaveChanges is True.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing, Optional ByVal Filename As Object = Nothing, _
                         Optional ByVal RouteWorkbook As Object = Nothing)
        End Sub

        Friend Const SpreadsheetNs As String = "urn:schemas-microsoft-com:office:spreadsheet"
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly book As Workbook
        Friend ReadOnly List As New List(Of Worksheet)

        Friend Sub New(ByVal parent As Workbook)
            book = parent
        End Sub

        ''' <summary>A number counts from 1; a string is the sheet's name.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    Dim found As Worksheet = List.Find(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("No sheet named " & CStr(Index))
                    Return found
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>Adds a sheet named SheetN after the highest N in use and makes it the active one.</summary>
        Public Function Add() As Worksheet
            Dim intNo As Integer = 0
            For Each s As Worksheet In List
                Dim n As Integer
                If s.Name.StartsWith("Sheet") AndAlso Integer.TryParse(s.Name.Substring(5), n) Then intNo = Math.Max(intNo, n)
            Next
            Dim sheet As Worksheet = book.NewSheet()
            sheet.Name = "Sheet" & (intNo + 1)
            ' This stub appends the new sheet after all the others, while Excel's Add with no
            ' Before or After puts it before the active sheet.
            List.Add(sheet)
            book.ActiveSheetValue = sheet
            Return sheet
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToArray().GetEnumerator()
        End Function
    End Class

    Public Class Worksheet
        Public Name As String
        Friend ReadOnly Book As Workbook
        Friend ReadOnly Values As New Dictionary(Of Long, Object)
        Friend Selection As Range

        Friend Const MaxRow As Integer = 65536
        Friend Const MaxCol As Integer = 256

        Friend Sub New(ByVal parent As Workbook)
            Book = parent
        End Sub

        Friend Overridable Function NewRange(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                                             ByVal kind As RangeKind) As Range
            Return New Range(Me, r1, c1, r2, c2, kind)
        End Function

        Public ReadOnly Property Cells() As Range
            Get
                Return NewRange(1, 1, MaxRow, MaxCol, RangeKind.Cells)
            End Get
        End Property

        Public ReadOnly Property Columns() As Range
            Get
                Return NewRange(1, 1, MaxRow, MaxCol, RangeKind.Columns)
            End Get
        End Property

        Public ReadOnly Property Rows() As Range
            Get
                Return NewRange(1, 1, MaxRow, MaxCol, RangeKind.Rows)
            End Get
        End Property

        ''' <summary>Cell1 is an A1 reference or a Range; Cell2, when given, is the opposite corner.</summary>
        Public ReadOnly Property Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            Get
                Dim a As Range = ToRange(Cell1)
                Dim b As Range = If(TypeOf Cell2 Is Range OrElse TypeOf Cell2 Is String, ToRange(Cell2), a)
                Return NewRange(Math.Min(a.Row, b.Row), Math.Min(a.Column, b.Column), Math.Max(a.LastRow, b.LastRow), _
                                Math.Max(a.LastColumn, b.LastColumn), RangeKind.Cells)
            End Get
        End Property

        Private Function ToRange(ByVal cell As Object) As Range
            If TypeOf cell Is Range Then Return CType(cell, Range)
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(CStr(cell).ToUpperInvariant(), "^([A-Z]+)(\d+)$")
            If Not m.Success Then Throw New ArgumentException("Bad reference " & CStr(cell))
            Dim c As Integer = 0
            For Each ch As Char In m.Groups(1).Value
                c = c * 26 + (AscW(ch) - AscW("A"c) + 1)
            Next
            Dim r As Integer = CInt(m.Groups(2).Value)
            Return NewRange(r, c, r, c, RangeKind.Cells)
        End Function

        ' A cell's key in Values: its row times KeyBase plus its column.
        Private Const KeyBase As Long = 100000

        Friend Shared Function Key(ByVal r As Integer, ByVal c As Integer) As Long
            Return r * KeyBase + c
        End Function

        Friend Function GetValue(ByVal r As Integer, ByVal c As Integer) As Object
            Dim v As Object = Nothing
            Values.TryGetValue(Key(r, c), v)
            Return v
        End Function

        Friend Sub SetValue(ByVal r As Integer, ByVal c As Integer, ByVal v As Object)
            If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then
                Values.Remove(Key(r, c))
            Else
                Values(Key(r, c)) = v
            End If
        End Sub

        ''' <summary>
        ''' Writes the clipboard's text, rows by line and cells by tab, from the selected cell. A cell
        ''' that starts with a quote runs to the closing quote, tabs and line breaks included, and a
        ''' doubled quote in it is one quote.
        ''' </summary>
        Public Sub Paste(Optional ByVal Destination As Object = Nothing, Optional ByVal Link As Object = Nothing)
            Dim target As Range = If(TypeOf Destination Is Range, CType(Destination, Range), Selection)
            If target Is Nothing Then target = NewRange(1, 1, 1, 1, RangeKind.Cells)
            Dim strClip As String = Clipboard.GetText().Replace(vbCrLf, vbLf)
            Dim pos As Integer = 0, r As Integer = 0, c As Integer = 0
            Do While pos < strClip.Length
                Dim cell As New Text.StringBuilder
                If strClip(pos) = """"c Then
                    pos += 1
                    Do While pos < strClip.Length
                        If strClip(pos) = """"c Then
                            pos += 1
                            If pos = strClip.Length OrElse strClip(pos) <> """"c Then Exit Do
                        End If
                        cell.Append(strClip(pos))
                        pos += 1
                    Loop
                End If
                Do While pos < strClip.Length AndAlso strClip(pos) <> ControlChars.Tab AndAlso strClip(pos) <> ControlChars.Lf
                    cell.Append(strClip(pos))
                    pos += 1
                Loop
                SetValue(target.Row + r, target.Column + c, cell.ToString())
                If pos < strClip.Length AndAlso strClip(pos) = ControlChars.Tab Then c += 1 Else r += 1 : c = 0
                pos += 1
            Loop
        End Sub

        Public Sub Delete()
            ' This stub removes the sheet with no prompt, even the last one, while Excel asks
            ' first unless DisplayAlerts is off and refuses to delete a workbook's only visible
            ' sheet.
            Book.Worksheets.List.Remove(Me)
            If Book.ActiveSheetValue Is Me AndAlso Book.Worksheets.Count > 0 Then Book.ActiveSheetValue = Book.Worksheets.Item(1)
        End Sub

        Friend Sub Write(ByVal writer As XmlWriter)
            Dim ns As String = Workbook.SpreadsheetNs
            writer.WriteStartElement("Worksheet", ns)
            writer.WriteAttributeString("Name", ns, Name)
            writer.WriteStartElement("Table", ns)
            Dim keys As New List(Of Long)(Values.Keys)
            keys.Sort()
            Dim lastRow As Integer = 0
            For Each k As Long In keys
                Dim r As Integer = CInt(k \ KeyBase)
                Dim c As Integer = CInt(k Mod KeyBase)
                If r <> lastRow Then
                    If lastRow <> 0 Then writer.WriteEndElement()
                    writer.WriteStartElement("Row", ns)
                    writer.WriteAttributeString("Index", ns, r.ToString())
                    lastRow = r
                End If
                Dim v As Object = Values(k)
                writer.WriteStartElement("Cell", ns)
                writer.WriteAttributeString("Index", ns, c.ToString())
                If TypeOf v Is String AndAlso CStr(v).StartsWith("=") Then
                    writer.WriteAttributeString("Formula", ns, CStr(v))
                Else
                    writer.WriteStartElement("Data", ns)
                    ' This stub writes Booleans and dates with Type String, while SpreadsheetML,
                    ' which Excel writes, also has Boolean and DateTime cell types.
                    Dim blnNumber As Boolean = TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Decimal
                    writer.WriteAttributeString("Type", ns, If(blnNumber, "Number", "String"))
                    writer.WriteString(If(blnNumber, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), CStr(v)))
                    writer.WriteEndElement()
                End If
                writer.WriteEndElement()
            Next
            If lastRow <> 0 Then writer.WriteEndElement()
            writer.WriteEndElement()
            writer.WriteEndElement()
        End Sub

        Friend Sub Read(ByVal node As XmlElement, ByVal ns As XmlNamespaceManager)
            Name = node.GetAttribute("Name", Workbook.SpreadsheetNs)
            Dim r As Integer = 0
            For Each rowNode As XmlElement In node.SelectNodes("ss:Table/ss:Row", ns)
                r = If(rowNode.HasAttribute("Index", Workbook.SpreadsheetNs), CInt(rowNode.GetAttribute("Index", Workbook.SpreadsheetNs)), r + 1)
                Dim c As Integer = 0
                For Each cellNode As XmlElement In rowNode.SelectNodes("ss:Cell", ns)
                    c = If(cellNode.HasAttribute("Index", Workbook.SpreadsheetNs), CInt(cellNode.GetAttribute("Index", Workbook.SpreadsheetNs)), c + 1)
                    Dim data As XmlElement = CType(cellNode.SelectSingleNode("ss:Data", ns), XmlElement)
                    If cellNode.HasAttribute("Formula", Workbook.SpreadsheetNs) Then
                        SetValue(r, c, cellNode.GetAttribute("Formula", Workbook.SpreadsheetNs))
                    ElseIf data IsNot Nothing AndAlso data.GetAttribute("Type", Workbook.SpreadsheetNs) = "Number" Then
                        SetValue(r, c, Double.Parse(data.InnerText, Globalization.CultureInfo.InvariantCulture))
                    ElseIf data IsNot Nothing Then
                        SetValue(r, c, data.InnerText)
                    End If
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Computes an R1C1 formula for one cell: IF, ISERR, VALUE and references such as RC, R[-1]C[2]
    ''' and 'name'!RC, relative to that cell.
    ''' </summary>
    Friend NotInheritable Class Formula
        Private Shared ReadOnly CallPattern As New Regex("\G\s*([A-Za-z]+)\(")
        Private Shared ReadOnly RefPattern As New Regex("\G\s*(?:'((?:[^']|'')+)'!)?R(?:\[(-?\d+)\])?C(?:\[(-?\d+)\])?")
        Private Shared ReadOnly Separator As New Regex("\G\s*([,)])")
        ' An error value such as #VALUE!, which ISERR reports.
        Private Shared ReadOnly ErrorValue As New Object

        Private ReadOnly text As String
        Private ReadOnly sheet As Worksheet
        Private ReadOnly row, col As Integer
        Private pos As Integer

        Friend Sub New(ByVal strFormula As String, ByVal parent As Worksheet, ByVal r As Integer, ByVal c As Integer)
            text = strFormula : sheet = parent : row = r : col = c
        End Sub

        Friend Function Result() As Object
            Dim v As Object = Expression()
            Return If(v Is ErrorValue, "#VALUE!", v)
        End Function

        Private Function Expression() As Object
            Dim m As Match = CallPattern.Match(text, pos)
            If m.Success Then
                pos += m.Length
                Dim args As New List(Of Object)
                Dim sep As Match
                Do
                    args.Add(Expression())
                    sep = Separator.Match(text, pos)
                    If Not sep.Success Then Throw New ArgumentException("Bad formula " & text)
                    pos += sep.Length
                Loop Until sep.Groups(1).Value = ")"
                Select Case m.Groups(1).Value.ToUpperInvariant()
                    Case "IF" : Return If(CBool(args(0)), args(1), args(2))
                    Case "ISERR" : Return args(0) Is ErrorValue
                    Case "VALUE" : Return Number(args(0))
                End Select
                Throw New NotSupportedException("Function " & m.Groups(1).Value)
            End If
            m = RefPattern.Match(text, pos)
            If Not m.Success Then Throw New ArgumentException("Bad formula " & text)
            pos += m.Length
            Dim target As Worksheet = If(m.Groups(1).Success, sheet.Book.Worksheets(m.Groups(1).Value.Replace("''", "'")), sheet)
            Return target.GetValue(row + If(m.Groups(2).Success, CInt(m.Groups(2).Value), 0), _
                                   col + If(m.Groups(3).Success, CInt(m.Groups(3).Value), 0))
        End Function

        ''' <summary>VALUE: a blank is 0, a number written as text (thousands separators allowed) that number, other text an error.</summary>
        Private Shared Function Number(ByVal v As Object) As Object
            If v Is ErrorValue Then Return v
            If v Is Nothing Then Return 0.0
            Dim d As Double
            If Double.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Number, _
                               Globalization.CultureInfo.InvariantCulture, d) Then Return d
            Return ErrorValue
        End Function
    End Class

    Friend Enum RangeKind
        Cells
        Rows
        Columns
    End Enum

    Public Class Comment
        Public Visible As Boolean = True
        Private strText As String = ""

        Public Function Text(Optional ByVal NewText As Object = Nothing, Optional ByVal Start As Object = Nothing, _
                             Optional ByVal Overwrite As Object = Nothing) As String
            ' This stub ignores Start and Overwrite, so new text replaces the whole comment, while
            ' Excel's Comment.Text inserts at Start.
            If NewText IsNot Nothing Then strText = CStr(NewText)
            Return strText
        End Function
    End Class

    Public Class Range
        Friend ReadOnly Sheet As Worksheet
        Public ReadOnly Row, Column As Integer
        Friend ReadOnly LastRow, LastColumn As Integer
        Private ReadOnly kind As RangeKind
        Public NumberFormat As Object
        Public NumberFormatLocal As Object
        Public Comment As Comment

        ' Excel's clipboard belongs to the application: the block that Copy took last.
        Private Shared copied As Object(,)

        Friend Sub New(ByVal parent As Worksheet, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                       ByVal rangeKind As RangeKind)
            Sheet = parent : Row = r1 : Column = c1 : LastRow = r2 : LastColumn = c2 : kind = rangeKind
        End Sub

        ''' <summary>On Cells a row and column; on Rows a row; on Columns a column; each counted from 1.</summary>
        Default Public ReadOnly Property Item(ByVal RowIndex As Object, Optional ByVal ColumnIndex As Object = Nothing) As Object
            Get
                Dim i As Integer = CInt(RowIndex)
                Select Case kind
                    Case RangeKind.Rows
                        Return Sheet.NewRange(Row + i - 1, Column, Row + i - 1, LastColumn, RangeKind.Cells)
                    Case RangeKind.Columns
                        Return Sheet.NewRange(Row, Column + i - 1, LastRow, Column + i - 1, RangeKind.Cells)
                    Case Else
                        Dim r As Integer = Row + i - 1
                        ' With no ColumnIndex, CInt of Nothing is 0, so in this stub Cells(5)
                        ' gives column 0 of row 5, while Excel counts a single index across the
                        ' rows.
                        Dim c As Integer = Column + CInt(ColumnIndex) - 1
                        Return Sheet.NewRange(r, c, r, c, RangeKind.Cells)
                End Select
            End Get
        End Property

        ''' <summary>The first cell's value; setting it fills every cell of the range.</summary>
        Public Property Value() As Object
            Get
                ' This stub returns only the first cell's value, while Excel's Value gives a
                ' two-dimensional array for a range of more than one cell.
                Return Sheet.GetValue(Row, Column)
            End Get
            Set(ByVal v As Object)
                For r As Integer = Row To LastRow
                    For c As Integer = Column To LastColumn
                        Sheet.SetValue(r, c, v)
                    Next
                Next
            End Set
        End Property

        ''' <summary>
        ''' Setting a formula gives each cell of the range the formula's value for that cell, computed
        ''' once (there is no recalculation); anything else is set as Value is.
        ''' </summary>
        Public Property FormulaR1C1() As Object
            Get
                ' This stub returns the computed value, while Excel's FormulaR1C1 returns the
                ' formula text.
                Return Value
            End Get
            Set(ByVal v As Object)
                If Not (TypeOf v Is String AndAlso CStr(v).StartsWith("=")) Then
                    Value = v
                    Return
                End If
                For r As Integer = Row To LastRow
                    For c As Integer = Column To LastColumn
                        Sheet.SetValue(r, c, New Formula(CStr(v).Substring(1), Sheet, r, c).Result())
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property Text() As String
            Get
                Dim v As Object = Value
                ' This stub returns the value's plain string and ignores NumberFormat, while
                ' Excel's Text shows the cell as formatted.
                Return If(v Is Nothing, "", CStr(v))
            End Get
        End Property

        Public ReadOnly Property EntireColumn() As Range
            Get
                Return Sheet.NewRange(1, Column, Worksheet.MaxRow, LastColumn, RangeKind.Cells)
            End Get
        End Property

        ''' <summary>
        ''' Moves as Excel does: to the last filled cell of a filled run, else to the next filled cell,
        ''' else to the sheet's edge.
        ''' </summary>
        Public Function [End](ByVal Direction As XlDirection) As Range
            Dim dr, dc As Integer
            Select Case Direction
                Case XlDirection.xlDown : dr = 1
                Case XlDirection.xlUp : dr = -1
                Case XlDirection.xlToRight : dc = 1
                Case XlDirection.xlToLeft : dc = -1
            End Select
            Dim r As Integer = Row, c As Integer = Column
            Dim inside As Func(Of Integer, Integer, Boolean) = Function(y, x) y >= 1 AndAlso x >= 1 AndAlso y <= Worksheet.MaxRow AndAlso x <= Worksheet.MaxCol
            Dim filled As Func(Of Integer, Integer, Boolean) = Function(y, x) inside(y, x) AndAlso Sheet.GetValue(y, x) IsNot Nothing
            If filled(r, c) AndAlso filled(r + dr, c + dc) Then
                Do While filled(r + dr, c + dc)
                    r += dr : c += dc
                Loop
            Else
                Do While inside(r + dr, c + dc)
                    r += dr : c += dc
                    If filled(r, c) Then Exit Do
                Loop
            End If
            Return Sheet.NewRange(r, c, r, c, RangeKind.Cells)
        End Function

        Public Function [Select]() As Object
            Sheet.Selection = Me
            Return True
        End Function

        Public Function AutoFit() As Object
            Return True
        End Function

        Public Function AutoFilter() As Object
            Return True
        End Function

        Public Function AddComment(Optional ByVal Text As Object = Nothing) As Comment
            Comment = New Comment
            Comment.Text(Text)
            Return Comment
        End Function

        ''' <summary>Puts the range's cells on the clipboard as text, rows by line and cells by tab.</summary>
        Public Function Copy(Optional ByVal Destination As Object = Nothing) As Object
            ' This stub ignores Destination and always fills the clipboard, while Excel's Copy
            ' with a Destination copies straight there.
            copied = New Object(LastRow - Row, LastColumn - Column) {}
            Dim sb As New Text.StringBuilder
            For r As Integer = Row To LastRow
                For c As Integer = Column To LastColumn
                    copied(r - Row, c - Column) = Sheet.GetValue(r, c)
                    If c > Column Then sb.Append(vbTab)
                    sb.Append(CStr(If(copied(r - Row, c - Column), "")))
                Next
                sb.Append(vbCrLf)
            Next
            Clipboard.SetText(sb.ToString())
            Return True
        End Function

        ''' <summary>Pastes the values that Copy took, from this range's first cell.</summary>
        Public Function PasteSpecial(Optional ByVal Paste As XlPasteType = XlPasteType.xlPasteAll, _
                                     Optional ByVal Operation As XlPasteSpecialOperation = XlPasteSpecialOperation.xlPasteSpecialOperationNone, _
                                     Optional ByVal SkipBlanks As Object = Nothing, Optional ByVal Transpose As Object = Nothing) As Object
            ' This stub ignores Paste, Operation, SkipBlanks and Transpose and pastes only values
            ' from the last Copy, not the clipboard, while Excel honours each argument.
            If copied Is Nothing Then Return False
            For r As Integer = 0 To copied.GetUpperBound(0)
                For c As Integer = 0 To copied.GetUpperBound(1)
                    Sheet.SetValue(Row + r, Column + c, copied(r, c))
                Next
            Next
            Return True
        End Function
    End Class

End Namespace

Namespace Microsoft.Office.Interop.Owc11

    Public Enum SheetExportActionEnum
        ssExportActionNone = 0
        ssExportActionOpenInExcel = 1
    End Enum

    Public Enum SheetExportFormat
        ssExportAsAppropriate = 0
        ssExportXMLSpreadsheet = 1
    End Enum

    Public Class Spreadsheet
        Inherits Excel.Workbook

        Friend Overrides Function NewSheet() As Excel.Worksheet
            Return New Worksheet(Me)
        End Function

        Public ReadOnly Property Sheets() As Excel.Sheets
            Get
                Return Worksheets
            End Get
        End Property

        Public ReadOnly Property Cells() As Range
            Get
                Return CType(ActiveSheet.Cells, Range)
            End Get
        End Property

        ''' <summary>Writes the whole workbook to the path as an Excel 2003 XML spreadsheet.</summary>
        Public Sub Export(Optional ByVal Filename As String = "", Optional ByVal Action As SheetExportActionEnum = SheetExportActionEnum.ssExportActionNone, _
                          Optional ByVal Format As SheetExportFormat = SheetExportFormat.ssExportAsAppropriate)
            ' This stub ignores Action and Format, so the file is never opened afterwards, while
            ' the Office Web Components honour ssExportActionOpenInExcel.
            SaveAs(Filename, Nothing, Nothing, Nothing, Nothing, Nothing, Excel.XlSaveAsAccessMode.xlNoChange, Nothing, Nothing, Nothing, Nothing, Nothing)
        End Sub
    End Class

    Public Class Worksheet
        Inherits Excel.Worksheet

        Friend Sub New(ByVal parent As Excel.Workbook)
            MyBase.New(parent)
        End Sub

        Friend Overrides Function NewRange(ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                                           ByVal kind As Excel.RangeKind) As Excel.Range
            Return New Range(Me, r1, c1, r2, c2, kind)
        End Function
    End Class

    Public Class Range
        Inherits Excel.Range

        Friend Sub New(ByVal parent As Excel.Worksheet, ByVal r1 As Integer, ByVal c1 As Integer, ByVal r2 As Integer, ByVal c2 As Integer, _
                       ByVal kind As Excel.RangeKind)
            MyBase.New(parent, r1, c1, r2, c2, kind)
        End Sub
    End Class

End Namespace
