' sqlAccess against the SQL Server stand-in that tests/run starts (stubs/sqlserver).
Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a new instance, so the constructor creates a table of its own with two rows and
''' Dispose closes the connection. Test parallelization is turned off for the whole assembly.
''' </summary>
Public Class SqlAccessTests
    Implements IDisposable

    ''' <summary>
    ''' The port comes from SQLSERVER_PORT when that variable is set; otherwise the built-in default
    ''' port is used.
    ''' </summary>
    Friend Shared ReadOnly ConnStr As String = "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330") & ";User ID=sa;Password=x;Initial Catalog=pos"
    Private ReadOnly db As New sqlAccess
    ''' <summary>
    ''' A GUID in "N" format has no hyphens, so the name works as an unquoted identifier and no two
    ''' test instances share a table.
    ''' </summary>
    Private ReadOnly table As String = "t" & Guid.NewGuid().ToString("N")

    Public Sub New()
        db.subOpenConn(ConnStr)
        ' A CREATE TABLE statement affects no rows, so execSQLCmd is expected to return -1, while
        ' each insert below returns 1.
        Assert.Equal(-1, db.execSQLCmd("CREATE TABLE " & table & " (name NVARCHAR(20), qty INT, price FLOAT, sold DATETIME)"))
        Dim ht As New Hashtable From {{"@name", "茶"}, {"@qty", 12}, {"@price", 1.5}, {"@sold", New DateTime(2024, 3, 5, 10, 30, 0)}}
        Assert.Equal(1, db.execSQLCmd("INSERT INTO " & table & " VALUES (@name, @qty, @price, @sold)", ht))
        ' This row leaves qty, price and sold NULL, which the DBNull checks rely on, and ORDER BY
        ' qty puts it before the row with qty 12.
        Assert.Equal(1, db.execSQLCmd("INSERT INTO " & table & " (name) VALUES ('咖啡')"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        db.subCloseConn()
    End Sub

    <Fact>
    Public Sub QueryTables()
        Dim dt As New DataTable
        dt.Columns.Add("name", GetType(String))
        dt.Rows.Add("kept")
        ' The passed-in table keeps its existing row and the results are appended, giving "kept",
        ' then the NULL-qty row, then the qty-12 row.
        db.getDataTable(dt, "SELECT name FROM " & table & " ORDER BY qty")
        Assert.Equal({"kept", "咖啡", "茶"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0)))

        dt = db.getDataTable("SELECT * FROM " & table & " WHERE qty = @qty", New Hashtable From {{"@qty", 12}})
        ' NVARCHAR, INT, FLOAT and DATETIME come back as String, Integer, Double and DateTime.
        Assert.Equal({GetType(String), GetType(Integer), GetType(Double), GetType(DateTime)}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
        Assert.Equal({"茶", 12, 1.5, New DateTime(2024, 3, 5, 10, 30, 0)}, dt.Rows.Cast(Of DataRow).Single().ItemArray)
        Assert.True(IsDBNull(db.getDataTable("SELECT qty FROM " & table & " WHERE name = '咖啡'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ReaderAndScalar()
        ' Closing the reader by default leaves the connection open, and a blank command string
        ' makes getDataReader return False.
        Assert.True(db.getDataReader("SELECT name FROM " & table))
        Assert.True(db.dr.Read())
        db.subCloseDataReader()
        Assert.True(db.dr.IsClosed)
        Assert.Equal(ConnectionState.Open, db.conn.State)
        Assert.False(db.getDataReader("  "))

        ' Passing True ties the connection to the reader, so closing the reader closes the
        ' connection too, and a later getDataReader fails.
        Assert.True(db.getDataReader("SELECT name FROM " & table, True))
        db.subCloseDataReader()
        Assert.Equal(ConnectionState.Closed, db.conn.State)
        Assert.False(db.getDataReader("SELECT name FROM " & table))

        ' The other calls open the closed connection again.
        Assert.Equal(12, db.getScaler("SELECT qty FROM " & table & " WHERE name = @n", New Hashtable From {{"@n", "茶"}}))
        ' No matching row gives Nothing, while a matching row whose qty is NULL gives
        ' DBNull.Value.
        Assert.Null(db.getScaler("SELECT qty FROM " & table & " WHERE name = 'none'"))
        Assert.Equal(DBNull.Value, db.getScaler("SELECT qty FROM " & table & " WHERE name = '咖啡'"))
    End Sub

    <Fact>
    Public Sub StoredProcedures()
        db.execSQLCmd("CREATE PROCEDURE " & table & "_add @name NVARCHAR(20) AS INSERT INTO " & table & " (name, qty) VALUES (@name, 7)")
        db.execSQLCmd("CREATE PROCEDURE " & table & "_get AS SELECT name FROM " & table & " WHERE qty = 7")
        Assert.Equal(1, db.execStoredProcedure(table & "_add", New Hashtable From {{"@name", "水"}}))
        Assert.Equal("水", db.getSpDt(table & "_get").Rows(0)(0))
        ' A text command after the procedures still runs as text.
        Assert.Equal(1, db.execSQLCmd("DELETE FROM " & table & " WHERE qty = 7"))
        Assert.Equal(0, db.getSpDt(table & "_get").Rows.Count)
        Assert.True(db.getDataReader("SELECT name FROM " & table))
        db.subCloseDataReader()
    End Sub

    <Fact>
    Public Sub ConnectionStringSetDirectlyOpensOnDemand()
        ' Only the connection string is set here, without subOpenConn, so the update succeeding
        ' shows execSQLCmd opens the connection itself.
        Dim direct As New sqlAccess
        direct.conn.ConnectionString = ConnStr
        Assert.Equal(1, direct.execSQLCmd("UPDATE " & table & " SET qty = 13 WHERE name = @n", New Hashtable From {{"@n", "茶"}}))
        direct.subCloseConn()
    End Sub

    <Fact>
    Public Sub FailingStatementRaisesAndTheConnectionStaysUsable()
        ' The exception reaches the caller, and its message names the missing table.
        Dim ex As SqlException = Assert.Throws(Of SqlException)(Sub() db.execSQLCmd("INSERT INTO no_such_table VALUES (@a)", New Hashtable From {{"@a", 1}}))
        Assert.Contains("no_such_table", ex.Message)
        Assert.Throws(Of SqlException)(Sub() db.getDataTable("SELECT nothing FROM " & table))
        ' After two failing statements, the same connection still answers and counts the two rows
        ' the constructor inserted.
        Assert.Equal(2L, db.getScaler("SELECT COUNT(*) FROM " & table))
    End Sub
End Class
