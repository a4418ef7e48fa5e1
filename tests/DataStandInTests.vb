' oleDbAccess and oracleAccess through their stand-ins (stubs/OleDb,
' stubs/OracleClient), and ShowWeb.SelectSQL's local table.
Imports PosCom

Public Class OleDbTests
    ''' <summary>
    ''' A fresh table name per test instance keeps repeated runs from colliding on the shared
    ''' server.
    ''' </summary>
    Private ReadOnly table As String = "t" & Guid.NewGuid().ToString("N")

    <Fact>
    Public Sub SqlServerThroughSqlOleDb()
        Dim db As New oleDbAccess
        ' The same SQL Server connection string the sqlAccess tests use is given the SQLOLEDB
        ' provider here.
        db.subOpenConn("Provider=SQLOLEDB;" & SqlAccessTests.ConnStr)
        Assert.True(db.execSQLCmd("CREATE TABLE " & table & " (name NVARCHAR(20), qty INT)"))
        ' The ? inside quotes is text; the one outside takes the parameter.
        db.execSQLCmd("INSERT INTO " & table & " VALUES ('a?', ?)", New Hashtable From {{"qty", 12}})
        db.execSQLCmd("INSERT INTO " & table & " (name) VALUES ('b')")
        ' The keys in sorted order take the markers in turn.
        db.execSQLCmd("INSERT INTO " & table & " SELECT ?, ? WHERE ? = 'x'", New Hashtable From {{"@a", "c"}, {"@b", 5}, {"@c", "x"}})
        Assert.Equal("c", db.getScaler("SELECT name FROM " & table & " WHERE qty = 5"))
        Dim dt As New DataTable
        dt.Columns.Add("name")
        dt.Rows.Add("kept")
        ' Filling a table that already has rows appends to it, keeping "kept". ORDER BY qty then
        ' gives b (null quantity), c (5) and a? (12).
        db.getDataTable(dt, "SELECT name FROM " & table & " ORDER BY qty")
        Assert.Equal({"kept", "b", "c", "a?"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        ' Without a table passed in, the column types come from the database: NVARCHAR as String
        ' and INT as Integer.
        Assert.Equal({GetType(String), GetType(Integer)}, db.getDataTable("SELECT * FROM " & table).Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))

        ' getDataReader leaves the open reader in the public dr field. subCloseDataReader closes
        ' it while keeping the connection usable for getScaler.
        Assert.True(db.getDataReader("SELECT qty FROM " & table & " WHERE name = 'a?'"))
        Assert.True(db.dr.Read())
        Assert.Equal(12, db.dr("qty"))
        db.subCloseDataReader()
        Assert.True(db.dr.IsClosed)
        Assert.Equal(12, db.getScaler("SELECT qty FROM " & table & " WHERE name = 'a?'"))

        ' With True, closing the reader also closes the connection. getDataReader then fails on
        ' the closed connection, while getScaler opens it again.
        Assert.True(db.getDataReader("SELECT name FROM " & table, True))
        db.subCloseDataReader()
        Assert.Equal(ConnectionState.Closed, db.conn.State)
        Assert.False(db.getDataReader("SELECT name FROM " & table))
        ' The other calls open the closed connection again.
        Assert.Null(db.getScaler("SELECT qty FROM " & table & " WHERE name = 'none'"))
        db.subCloseConn()
        Assert.Equal(ConnectionState.Closed, db.conn.State)

        ' A connection string set directly opens on demand.
        Dim direct As New oleDbAccess
        direct.conn.ConnectionString = "Provider=SQLOLEDB;" & SqlAccessTests.ConnStr
        ' The three rows are a?, b and c.
        Assert.Equal(3, direct.getDataTable("SELECT * FROM " & table).Rows.Count)
        direct.subCloseConn()
    End Sub
End Class

Public Class OracleTests
    <Fact>
    Public Sub QueryAndChange()
        Dim db As New oracleAccess
        ' The Data Source is a new temp file, so every run starts with an empty database.
        db.subOpenConn("Data Source=" & Path.GetTempFileName() & ";User ID=scott;Password=tiger")
        Assert.True(db.execSQLCmd("CREATE TABLE t (name VARCHAR2(20), qty NUMBER)"))
        db.execSQLCmd("INSERT INTO t VALUES ('茶', 12)")
        db.execSQLCmd("INSERT INTO t VALUES ('咖啡', NULL)")
        OdbcTests.ReadTable(db)
        ' A blank statement makes no reader and returns False.
        Assert.False(db.getDataReader(" "))

        ' Closing the reader closes the connection too; then no reader is made.
        Assert.True(db.getDataReader("SELECT name FROM t", True))
        db.subCloseDataReader()
        Assert.True(db.dr.IsClosed)
        Assert.False(db.getDataReader("SELECT name FROM t"))
        db.subCloseConn()
    End Sub
End Class

Public Class SelectSqlTests
    Private ReadOnly web As New ShowWeb
    Private ReadOnly table As String = "t" & Guid.NewGuid().ToString("N")

    <Fact>
    Public Sub CopyRowsIntoTheLocalTable()
        web.RunSQL("CREATE TABLE " & table & " (name NVARCHAR(20), qty FLOAT, sold DATETIME, paid BIT)", ShowWebTests.Url)
        web.RunSQL("INSERT INTO " & table & " VALUES ('茶', 1.5, '2024-03-05 10:30:00', 1), ('O''Neil', NULL, NULL, NULL)", ShowWebTests.Url)
        Dim strConn As String = "Provider=SQLOLEDB;" & SqlAccessTests.ConnStr
        Dim db As New sqlAccess
        db.subOpenConn(SqlAccessTests.ConnStr)
        For Each blnCT As Boolean In {True, False}
            Assert.Equal("OK", web.SelectSQL("SELECT * FROM " & table, 20, blnCT, strConn, ShowWebTests.Url))
            ' SelectSQL writes the date as '2024/03/05 10:30:00.000'; it reads back as that time. A
            ' Boolean is kept as its text.
            Dim dt As DataTable = db.getDataTable("SELECT name, qty, sold, paid FROM getTable ORDER BY name")
            Assert.Equal({"O'Neil", DBNull.Value, DBNull.Value, DBNull.Value, "茶", 1.5, New DateTime(2024, 3, 5, 10, 30, 0), "True"}, dt.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray))
            Assert.Equal({GetType(String), GetType(Double), GetType(DateTime), GetType(String)}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
        Next
        Assert.Contains("no_such_table", web.SelectSQL("SELECT * FROM no_such_table", strConn:=strConn, strWs:=ShowWebTests.Url))
    End Sub
End Class
