' Stand-in for System.Data.OleDb, compiled into ADONet off Windows: OLE DB is a Windows component,
' and Mono's classes of that name are empty shells. Only what oleDbAccess calls is here (the
' shared part is in StandIn.vb). The connection string's Provider decides where the work goes:
' SQLOLEDB to System.Data.SqlClient with the rest of the connection string, and
' Microsoft.Jet.OLEDB with Excel 8.0 to the workbook file that Data Source names, read and written
' through the Office stand-in. Any other provider cannot be had here.

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits StandIn.Connection

        Friend Overrides Function Connect(ByVal builder As Common.DbConnectionStringBuilder) As StandIn.ILink
            Dim provider As Object = ""
            builder.TryGetValue("Provider", provider)
            builder.Remove("Provider")
            Dim properties As Object = ""
            If CStr(provider).StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase) Then
                Return New StandIn.DbLink(New SqlClient.SqlConnection(builder.ConnectionString))
            ElseIf CStr(provider).StartsWith("Microsoft.Jet.OLEDB", StringComparison.OrdinalIgnoreCase) AndAlso _
                   builder.TryGetValue("Extended Properties", properties) AndAlso _
                   CStr(properties).StartsWith("Excel 8.0", StringComparison.OrdinalIgnoreCase) Then
                Return New JetLink(CStr(builder("Data Source")))
            End If
            Throw New NotSupportedException("The OLE DB provider '" & CStr(provider) & "' cannot be had here.")
        End Function
    End Class

    Public Class OleDbCommand
        Inherits StandIn.Command(Of OleDbDataReader)

        Public ReadOnly Parameters As New OleDbParameterCollection

        Friend Overrides Function Values() As IList
            Return Parameters.Values
        End Function
    End Class

    ''' <summary>OLE DB binds parameters by position, so only the values are kept, in order.</summary>
    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub

        Public Sub Clear()
            Values.Clear()
        End Sub
    End Class

    Public Class OleDbDataReader
        Inherits StandIn.DataReader
    End Class

    Public Class OleDbDataAdapter
        Inherits StandIn.Adapter
    End Class

    ''' <summary>
    ''' Jet over an Excel 8.0 workbook: a sheet is the table [name$], its first row the column names.
    ''' SELECT * gives the rows below, down to the first empty one, as strings; INSERT writes a row
    ''' of double-quoted values into the first empty row and saves the file.
    ''' </summary>
    Friend Class JetLink
        Implements StandIn.ILink

        Private book As Excel.Workbook

        Public Sub New(ByVal strFile As String)
            book = New Excel.Application().Workbooks.Open(strFile)
        End Sub

        Public ReadOnly Property State() As ConnectionState Implements StandIn.ILink.State
            Get
                Return If(book Is Nothing, ConnectionState.Closed, ConnectionState.Open)
            End Get
        End Property

        Public Sub Close() Implements StandIn.ILink.Close
            book = Nothing
        End Sub

        Private Function Cell(ByVal sheet As Excel.Worksheet, ByVal r As Integer, ByVal c As Integer) As Excel.Range
            Return CType(sheet.Cells(r, c), Excel.Range)
        End Function

        ''' <summary>Matches the statement against the pattern, whose first group names the sheet as in [name$].</summary>
        Private Function Parse(ByVal strCmd As String, ByVal pattern As String) As Text.RegularExpressions.Match
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(strCmd, "^\s*" & pattern & "\s*;?\s*$", _
                Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
            If Not m.Success Then Throw New NotSupportedException("Jet stand-in: " & strCmd)
            Return m
        End Function

        ''' <summary>The column names: the sheet's first row, up to its first empty cell.</summary>
        Private Function Header(ByVal target As Excel.Worksheet) As List(Of String)
            Dim columns As New List(Of String)
            Dim name As String = Cell(target, 1, 1).Text
            Do While name <> ""
                columns.Add(name)
                name = Cell(target, 1, columns.Count + 1).Text
            Loop
            Return columns
        End Function

        Private Function IsEmptyRow(ByVal target As Excel.Worksheet, ByVal r As Integer, ByVal intCols As Integer) As Boolean
            For c As Integer = 1 To intCols
                If Cell(target, r, c).Text <> "" Then Return False
            Next
            Return True
        End Function

        Public Function Reader(ByVal strCmd As String, ByVal type As CommandType, ByVal values As IList, ByVal behavior As CommandBehavior) As Common.DbDataReader Implements StandIn.ILink.Reader
            Dim target As Excel.Worksheet = book.Worksheets(Parse(strCmd, "SELECT\s+\*\s+FROM\s+\[(.+)\$\]").Groups(1).Value)
            Dim columns As List(Of String) = Header(target)
            Dim dt As New DataTable(target.Name)
            For Each name As String In columns
                dt.Columns.Add(name)
            Next
            Dim r As Integer = 2
            Do Until IsEmptyRow(target, r, columns.Count)
                Dim row As DataRow = dt.Rows.Add()
                For c As Integer = 1 To columns.Count
                    Dim strText As String = Cell(target, r, c).Text
                    If strText <> "" Then row(c - 1) = strText
                Next
                r += 1
            Loop
            Return dt.CreateDataReader()
        End Function

        Public Function NonQuery(ByVal strCmd As String, ByVal type As CommandType, ByVal values As IList) As Integer Implements StandIn.ILink.NonQuery
            Dim m As Text.RegularExpressions.Match = Parse(strCmd, "INSERT\s+INTO\s+\[(.+)\$\]\s*\((.*?)\)\s*VALUES\s*\((.*)\)")
            Dim target As Excel.Worksheet = book.Worksheets(m.Groups(1).Value)
            Dim columns As List(Of String) = Header(target)
            Dim names As String() = m.Groups(2).Value.Split(","c)
            Dim texts As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(m.Groups(3).Value, """((?:[^""]|"""")*)""")
            If names.Length <> texts.Count Then Throw New ArgumentException("Jet stand-in: the columns and values differ in number: " & strCmd)
            Dim r As Integer = 2
            Do Until IsEmptyRow(target, r, columns.Count)
                r += 1
            Loop
            For i As Integer = 0 To names.Length - 1
                Dim c As Integer = columns.FindIndex(Function(s) String.Equals(s, names(i).Trim(" "c, "["c, "]"c), StringComparison.OrdinalIgnoreCase)) + 1
                If c = 0 Then Throw New ArgumentException("Jet stand-in: no column " & names(i))
                Cell(target, r, c).Value = texts(i).Groups(1).Value.Replace("""""", """")
            Next
            book.Save()
            Return 1
        End Function
    End Class

End Namespace
