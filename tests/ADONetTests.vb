' Scripts, settings, text and CSV files, string rotation and the spreadsheet export and read
' through the Office stand-in.
Public Class ScriptTests
    ''' <summary>
    ''' One getScript instance serves every test; each test builds its own Hashtable, so no column
    ''' values carry over between calls.
    ''' </summary>
    Private ReadOnly sc As New getScript

    ''' <summary>
    ''' Builds a single-column map whose value is the text "1". The scripts embed values verbatim,
    ''' so the 1 appears unquoted, and any string value must already carry its own quotes, as the
    ''' insert test's values do.
    ''' </summary>
    Private Shared Function Values() As Hashtable
        Dim ht As New Hashtable
        ht("id") = "1"
        Return ht
    End Function

    <Fact>
    Public Sub FourScriptsWithAndWithoutWhere()
        ' Without a condition the select ends in CrLf, a space, a semicolon and CrLf. With "id=1"
        ' the condition is wrapped as " WHERE(id=1);". The column list comes out as value AS
        ' [key], here 1 AS [id].
        Assert.Equal("Select 1 AS [id] FROM t" & vbCrLf & " ;" & vbCrLf, sc.f_getSelectScript("t", Values()))
        Assert.Equal("Select 1 AS [id] FROM t" & vbCrLf & " WHERE(id=1);" & vbCrLf, sc.f_getSelectScript("t", Values(), "id=1"))
        ' Insert, update and delete scripts end without a newline. When no condition is given,
        ' each ends in a space and semicolon.
        Assert.Equal("INSERT INTO t(id) VALUES (1);", sc.f_getInsertScript("t", Values()))
        Assert.Equal("UPDATE t SET id=1 ;", sc.f_getUpdateScript("t", Values()))
        Assert.Equal("UPDATE t SET id=1 WHERE(x=2);", sc.f_getUpdateScript("t", Values(), "x=2"))
        Assert.Equal("DELETE FROM t ;", sc.f_getDelScript("t"))
        Assert.Equal("DELETE FROM t WHERE(x=2);", sc.f_getDelScript("t", "x=2"))
    End Sub

    <Fact>
    Public Sub InsertScriptKeepsColumnsAndValuesInStep()
        Dim ht As New Hashtable
        ' Twenty keys make the Hashtable's enumeration order unpredictable. The test therefore
        ' checks only that each column sits at the same position as its value, not any fixed
        ' column order.
        For i As Integer = 1 To 20
            ht("c" & i) = "'v" & i & "'"
        Next
        Dim script As String = sc.f_getInsertScript("t", ht)
        ' Group 1 captures the column list and group 2 the value list. Neither list contains
        ' commas of its own, so splitting on commas pairs them by index.
        Dim m As Match = Regex.Match(script, "^INSERT INTO t\((.*)\) VALUES \((.*)\);$")
        Dim cols As String() = m.Groups(1).Value.Split(","c)
        Dim vals As String() = m.Groups(2).Value.Split(","c)
        For i As Integer = 0 To cols.Length - 1
            ' For column "c7", Substring(1) gives "7", so the value at the same index must be
            ' 'v7'.
            Assert.Equal("'v" & cols(i).Substring(1) & "'", vals(i))
        Next
    End Sub

    <Fact>
    Public Sub NamedConnectionString()
        ' The setting name is looked up in the application's connection settings, and only the
        ' start of the string is checked.
        Assert.StartsWith("Data Source=srv-hrdb.example;Initial Catalog=PRIVARIA_RADAR_M;", sc.getConnStr("strConnHR"))
        ' An unknown setting name must raise an exception of some type rather than return an empty
        ' string.
        Assert.ThrowsAny(Of Exception)(Function() sc.getConnStr("noSuchSetting"))
    End Sub
End Class

Public Class TextFileTests
    Private ReadOnly txt As New txtFileIO

    ''' <summary>
    ''' The first column name and one row value contain commas, and the last row has a null
    ''' quantity. Together these exercise the comma handling and the DBNull handling of both
    ''' writers.
    ''' </summary>
    Private Shared Function Table() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("品名,規格")
        dt.Columns.Add("數量", GetType(Integer))
        dt.Rows.Add("茶,大", 12)
        dt.Rows.Add("咖啡", 3)
        dt.Rows.Add("水", DBNull.Value)
        Return dt
    End Function

    <Fact>
    Public Sub TextFileIsBig5AndLinksTheNameAfterTheLastBackslash()
        ' The file sits in a "sub" folder under the temp directory. The returned link keeps only
        ' the name after the last backslash and puts "../Temp/" before it.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "sub\rep.txt")
        ' The fourth argument is a line written before the rows; column names are not written.
        Dim link As String = txt.outTxtFile(Table(), "報表", path, "說明")
        Assert.Equal("<a href=""../Temp/rep.txt"" target=""_blank"">報表</a>", link)
        Dim nl As String = Environment.NewLine
        ' The file is Big5 and each field is written with no separator, so "茶,大" and 12 become
        ' "茶,大12". The null quantity writes nothing, leaving "水". Every line, including the last,
        ' ends in Environment.NewLine.
        Assert.Equal(Encoding.GetEncoding("Big5").GetBytes("說明" & nl & "茶,大12" & nl & "咖啡3" & nl & "水" & nl), File.ReadAllBytes(path))
        ' An empty path writes no file and returns an empty link.
        Assert.Equal("", txt.outTxtFile(Table(), "報表", ""))
    End Sub

    <Fact>
    Public Sub CsvTurnsCommasFullWidthAndMarksText()
        Dim path As String = IO.Path.GetTempFileName()
        ' Passing True asks for each data field to be marked as text.
        Dim link As String = txt.outCsvFile(Table(), "報表", path, True)
        Assert.Contains(IO.Path.GetFileName(path), link)
        ' The file is read back with Encoding.Default, the same encoding the CSV writer is
        ' expected to use.
        Dim lines As String() = File.ReadAllLines(path, Encoding.Default)
        ' Commas inside names and values become full-width commas so they cannot split a field,
        ' and every field, including the last, is followed by an ASCII comma. With marking, each
        ' data field gets a leading apostrophe, the number 12 and the null included, so the null
        ' becomes a lone apostrophe; column names stay unmarked.
        Assert.Equal({"品名，規格,數量,", "'茶，大,'12,", "'咖啡,'3,", "'水,',"}, lines)
        ' This call overwrites the same file. The fifth argument adds a first line, and without
        ' marking the null becomes an empty field.
        txt.outCsvFile(Table(), "r", path, False, "head")
        Assert.Equal({"head", "品名，規格,數量,", "茶，大,12,", "咖啡,3,", "水,,"}, File.ReadAllLines(path, Encoding.Default))
    End Sub

    <Fact>
    Public Sub RotateAndSwap()
        Dim a As String() = {"A", "B", "C"}
        ' This call moves the first element to the end, so A, B, C becomes B, C, A. The next call
        ' moves the last element to the front, which restores the order.
        txt.sub_逆時交換(a)
        Assert.Equal({"B", "C", "A"}, a)
        txt.sub_順時交換(a)
        Assert.Equal({"A", "B", "C"}, a)
        ' A one-element array is left unchanged by both rotations.
        Dim one As String() = {"A"}
        txt.sub_順時交換(one)
        txt.sub_逆時交換(one)
        Assert.Equal({"A"}, one)
        Dim f As String = "f", s As String = "s"
        ' Both strings are passed ByRef and exchanged, so "f" and "s" read "sf" afterwards.
        txt.sub_swp_str(f, s)
        Assert.Equal("sf", f & s)
    End Sub
End Class

Public Class SpreadsheetTests
    ''' <summary>
    ''' This MsExcel instance serves both reads and writes, and each test uses its own temp files.
    ''' </summary>
    Private ReadOnly xl As New MsExcel

    ''' <summary>
    ''' The text column holds "0012" to check that leading zeros survive as text. The second row's
    ''' first cell is null, to check how the writers treat missing values.
    ''' </summary>
    Private Shared Function Table(ByVal name As String) As DataTable
        Dim dt As New DataTable(name)
        dt.Columns.Add("品號")
        dt.Columns.Add("價格", GetType(Double))
        dt.Rows.Add("0012", 1.5)
        dt.Rows.Add(DBNull.Value, 2)
        Return dt
    End Function

    ''' <summary>
    ''' Every SpreadsheetML element and attribute lookup below is qualified with this namespace; an
    ''' unqualified name would match nothing.
    ''' </summary>
    Private Shared ReadOnly ns As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"

    Private Shared Function Sheet(ByVal path As String, ByVal name As String) As XElement
        ' Single throws when no worksheet, or more than one, carries the name, so a missing or
        ' duplicated sheet fails the test here.
        Return XDocument.Load(path).Root.Elements(ns + "Worksheet").Single(Function(w) CStr(w.Attribute(ns + "Name")) = name)
    End Function

    Private Shared Function Cell(ByVal c As Integer, ByVal v As String) As XElement
        ' Each cell carries an explicit column Index, so skipping an index leaves a gap that the
        ' readers must treat as an empty cell.
        Return New XElement(ns + "Cell", New XAttribute(ns + "Index", c), New XElement(ns + "Data", New XAttribute(ns + "Type", "String"), v))
    End Function

    Private Shared Function Row(ByVal r As Integer, ByVal ParamArray cells As XElement()) As XElement
        Return New XElement(ns + "Row", New XAttribute(ns + "Index", r), cells)
    End Function

    Private Shared Function WorkSheet(ByVal name As String, ByVal ParamArray rows As XElement()) As XElement
        Return New XElement(ns + "Worksheet", New XAttribute(ns + "Name", name), New XElement(ns + "Table", rows))
    End Function

    ''' <summary>Saves the sheets as an Excel 2003 XML workbook in a new file and returns its path.</summary>
    Private Shared Function Workbook(ByVal ParamArray sheets As XElement()) As String
        Dim path As String = IO.Path.GetTempFileName()
        Call New XElement(ns + "Workbook", sheets).Save(path)
        Return path
    End Function

    ''' <summary>Each cell of the sheet as row:column=text.</summary>
    Private Shared Function Cells(ByVal sheet As XElement) As String()
        ' The row number comes from the parent Row's Index attribute, so "4:2=2" is column 2 of
        ' row 4. A Row or Cell without an Index attribute would leave that part of the text empty.
        Return sheet.Descendants(ns + "Cell").Select(Function(c) CStr(c.Parent.Attribute(ns + "Index")) & ":" & CStr(c.Attribute(ns + "Index")) & "=" & c.Value).ToArray()
    End Function

    <Fact>
    Public Sub ExportTable()
        Dim path As String = IO.Path.GetTempFileName()
        Dim msg As String = Nothing
        ' A table with an empty name is written to the sheet called Sheet1, and a failure message
        ' is shown if the call returns False.
        Assert.True(New ExcelIO().outXlsFile(Table(""), path, 1, msg), msg)
        Dim cells As XElement = Sheet(path, "Sheet1")
        ' The null cell is omitted entirely, so only five Data elements exist. "0012" keeps its
        ' zeros, and the doubles appear as 1.5 and 2.
        Assert.Equal({"品號", "價格", "0012", "1.5", "2"}, cells.Descendants(ns + "Data").Select(Function(d) d.Value))
        ' The last cell keeps column index 2, so the omitted null shifts no later cell to the
        ' left.
        Assert.Equal({"1", "2", "1", "2", "2"}, cells.Descendants(ns + "Cell").Select(Function(c) CStr(c.Attribute(ns + "Index"))))
        ' A path in a missing directory makes the export return False and fill msg instead of
        ' throwing.
        Assert.False(New ExcelIO().outXlsFile(Table(""), "/no/such/dir/x.xml", 1, msg))
        Assert.NotEmpty(msg)
    End Sub

    <Fact>
    Public Sub ExportDataSetAsOneSheetEach()
        Dim path As String = IO.Path.GetTempFileName()
        Dim ds As New DataSet
        ds.Tables.Add(Table("Orders"))
        ds.Tables.Add(Table("Items"))
        Dim msg As String = Nothing
        ' The third argument is the row where the header is placed: with 2, the Items sheet below
        ' has rows 2, 3 and 4.
        Assert.True(New ExcelIO().outXlsFile(ds, path, 2, msg), msg)
        Dim strSheet As String = Nothing
        ' getSheetName reports the workbook's first sheet.
        Assert.True(xl.getSheetName(path, strSheet, msg))
        Assert.Equal("Sheet1", strSheet)
        ' The table sheets are appended, in DataSet order, after three default sheets.
        Assert.Equal({"Sheet1", "Sheet2", "Sheet3", "Orders", "Items"}, XDocument.Load(path).Root.Elements(ns + "Worksheet").Select(Function(w) CStr(w.Attribute(ns + "Name"))))
        Dim items As XElement = Sheet(path, "Items")
        Assert.Equal({"品號", "價格", "0012", "1.5", "2"}, items.Descendants(ns + "Data").Select(Function(d) d.Value))
        ' The header is on row 2 and the two data rows follow on rows 3 and 4.
        Assert.Equal({"2", "3", "4"}, items.Descendants(ns + "Row").Select(Function(r) CStr(r.Attribute(ns + "Index"))))
    End Sub

    <Fact>
    Public Sub ReadWorkbookStopsAtTheFirstGapAndReportsAMissingFile()
        ' In "Data" the header has cells at columns 1, 2 and 4, so columns stop at the gap at
        ' column 3, leaving a and b. Row 3 is missing, so reading stops there and row 4's "x" is
        ' never read. "Head" has only a header, and "One" is a single column.
        Dim path As String = Workbook(WorkSheet("Data", Row(1, Cell(1, "a"), Cell(2, "b"), Cell(4, "d")), Row(2, Cell(1, "1"), Cell(2, "2")), Row(4, Cell(1, "x"))),
                                      WorkSheet("Head", Row(1, Cell(1, "h1"), Cell(2, "h2"))), WorkSheet("One", Row(1, Cell(1, "a")), Row(2, Cell(1, "1"))))
        ' Each worksheet becomes a table named after the sheet; this overload takes no message
        ' argument.
        Dim ds As DataSet = xl.openXlsFile(path)
        Dim dt As DataTable = ds.Tables("Data")
        Assert.Equal({"a", "b"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal({"1", "2"}, dt.Rows(0).ItemArray)
        ' A header alone, or a single column, ends where its block ends, not at the sheet's edge.
        Assert.Equal({"h1", "h2"}, ds.Tables("Head").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(0, ds.Tables("Head").Rows.Count)
        Assert.Equal({"a"}, ds.Tables("One").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"1"}, ds.Tables("One").Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))

        Dim msg As String = Nothing
        ' A missing file gives an empty DataSet and a message rather than an exception.
        Assert.Equal(0, xl.openXlsFile(path & ".missing", msg).Tables.Count)
        Assert.NotNull(msg)
        Dim strSheet As String = Nothing
        ' getSheetName also reports failure for a missing file, by returning False.
        Assert.False(xl.getSheetName(path & ".missing", strSheet, msg))
    End Sub

    ' MsExcel through Excel's stand-in, ending in the COM release stand-in.
    <Fact>
    Public Sub WorkbookExportThroughExcel()
        Dim path As String = IO.Path.GetTempFileName()
        Dim msg As String = ""
        ' msg starts empty and must stay empty on success. With 2 as the third argument, the
        ' header lands on row 2.
        Assert.True(xl.outXlsFile(Table("Orders"), path, 2, msg), msg)
        Assert.Equal("", msg)
        ' The null in row 4, column 1 is omitted, so that row holds only "4:2=2".
        Assert.Equal({"2:1=品號", "2:2=價格", "3:1=0012", "3:2=1.5", "4:2=2"}, Cells(Sheet(path, "Orders")))

        Dim dt As New DataTable("Items")
        dt.Columns.Add("品名")
        dt.Columns.Add("規格")
        dt.Rows.Add("茶", "大,小")
        dt.Rows.Add("咖啡", DBNull.Value)
        dt.Rows.Add("水" & vbTab & "冰", "一行" & vbLf & """二行""")
        ' This overwrites the same path with a second table whose values contain a comma, a tab, a
        ' line feed and double quotes. Each value must come back unchanged, and the null must come
        ' back as an empty string.
        Assert.True(xl.outXlsFileOle2(dt, path, msg), msg)
        Dim ds As DataSet = xl.openXlsFile(path)
        ' Only one sheet, named after the new table, remains, so the earlier Orders sheet was not
        ' kept.
        Assert.Equal("Items", ds.Tables.Cast(Of DataTable).Single().TableName)
        Assert.Equal({"茶", "大,小", "咖啡", "", "水" & vbTab & "冰", "一行" & vbLf & """二行"""}, ds.Tables(0).Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))
    End Sub

    <Fact>
    Public Sub TextNumbersBecomeNumbers()
        ' The qty column holds a number with a thousands separator, plain text, a missing cell in
        ' row 4 and a decimal.
        Dim path As String = Workbook(WorkSheet("Sheet1", Row(1, Cell(1, "name"), Cell(2, "qty")), Row(2, Cell(1, "a"), Cell(2, "1,234")),
                                                Row(3, Cell(1, "b"), Cell(2, "abc")), Row(4, Cell(1, "c")), Row(5, Cell(1, "d"), Cell(2, "3.5"))))
        Dim msg As String = Nothing
        ' The file is converted in place. "1,234" loses its separator and becomes the Number 1234.
        ' "abc" stays String. The missing cell at row 4, column 2 is created as the Number 0.
        ' Header cells stay String.
        Assert.True(xl.轉換Excel為可計算(path, msg), msg)
        Dim book As XElement = XDocument.Load(path).Root
        Assert.Equal({"Sheet1"}, book.Elements(ns + "Worksheet").Select(Function(w) CStr(w.Attribute(ns + "Name"))))
        Assert.Equal({"1:1=name", "1:2=qty", "2:1=a", "2:2=1234", "3:1=b", "3:2=abc", "4:1=c", "4:2=0", "5:1=d", "5:2=3.5"}, Cells(book.Element(ns + "Worksheet")))
        ' The Data types are listed in document order, row by row, matching the Cells list above.
        Assert.Equal({"String", "String", "String", "Number", "String", "String", "String", "Number", "String", "Number"},
                     book.Descendants(ns + "Data").Select(Function(d) CStr(d.Attribute(ns + "Type"))))

        ' A single column is converted alone.
        path = Workbook(WorkSheet("Sheet1", Row(1, Cell(1, "qty")), Row(2, Cell(1, "1,234"))))
        ' Even a sheet with one column of data must be converted.
        Assert.True(xl.轉換Excel為可計算(path, msg), msg)
        Assert.Equal({"1:1=qty", "2:1=1234"}, Cells(Sheet(path, "Sheet1")))
    End Sub

    <Fact>
    Public Sub BlockGoesToTheClipboard()
        ' The block is a 2×2 square. Row 3 has no first cell, so the block ends at row 2 and the
        ' "x" in column 2 is left out.
        Dim path As String = Workbook(WorkSheet("Sheet1", Row(1, Cell(1, "a"), Cell(2, "b")), Row(2, Cell(1, "1"), Cell(2, "2")), Row(3, Cell(2, "x"))))
        Dim msg As String = Nothing
        ' On success msg is left as Nothing.
        xl.ExcelToHtml(path, msg)
        Assert.Null(msg)
        ' Cells in a row are joined by tabs, and every row, including the last, ends in CrLf.
        Assert.Equal("a" & vbTab & "b" & vbCrLf & "1" & vbTab & "2" & vbCrLf, Windows.Forms.Clipboard.GetText())
        ' With a single column no tabs appear, only one value per line.
        xl.ExcelToHtml(Workbook(WorkSheet("Sheet1", Row(1, Cell(1, "a")), Row(2, Cell(1, "1")))), msg)
        Assert.Equal("a" & vbCrLf & "1" & vbCrLf, Windows.Forms.Clipboard.GetText())
    End Sub

    ' MsExcel's Jet reads and writes through the OLE DB stand-in.
    <Fact>
    Public Sub ReadEachSheetThroughJet()
        ' The first row of each sheet supplies the column names, and each sheet becomes a table
        ' named after it.
        Dim path As String = Workbook(WorkSheet("Sheet1", Row(1, Cell(1, "品名"), Cell(2, "數量")), Row(2, Cell(1, "茶"), Cell(2, "12")), Row(3, Cell(1, "咖啡"), Cell(2, "3"))),
                                      WorkSheet("Data", Row(1, Cell(1, "a")), Row(2, Cell(1, "x"))))
        Dim msg As String = Nothing
        ' msg stays Nothing when every sheet is read.
        Dim ds As DataSet = xl.openXlsFileOle(path, msg)
        Assert.Null(msg)
        Assert.Equal({"品名", "數量"}, ds.Tables("Sheet1").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal({"茶", "12", "咖啡", "3"}, ds.Tables("Sheet1").Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))
        ' The Data sheet's only row is "x", under the column named "a".
        Assert.Equal({"x"}, ds.Tables("Data").Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))
    End Sub

    <Fact>
    Public Sub WriteRowsThroughJet()
        Dim dt As New DataTable("Items")
        dt.Columns.Add("品名")
        dt.Columns.Add("規格")
        ' The value contains double quotes, and the next row has a null. Both must survive a write
        ' through the OLE DB path.
        dt.Rows.Add("茶", "大""小""")
        dt.Rows.Add("咖啡", DBNull.Value)
        Dim path As String = IO.Path.GetTempFileName()
        Dim msg As String = Nothing
        ' The table's name becomes the only sheet's name, and the null is read back as an empty
        ' string.
        Assert.True(xl.outXlsFileOle(dt, path, msg), msg)
        Dim ds As DataSet = xl.openXlsFile(path)
        Assert.Equal("Items", ds.Tables.Cast(Of DataTable).Single().TableName)
        Assert.Equal({"茶", "大""小""", "咖啡", ""}, ds.Tables(0).Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))
    End Sub
End Class
