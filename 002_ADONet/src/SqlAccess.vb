' Wraps a single SqlConnection, SqlCommand and SqlDataAdapter that every method shares, so each
' call overwrites the command text, type and parameters left by the one before. subOpenConn opens
' the connection and binds the command. getDataReader then runs text on that already open
' connection and leaves the reader in dr until subCloseDataReader closes it. The table, scalar and
' non-query methods instead open the connection themselves when it is closed and a connection
' string is set, pass Hashtable entries as named parameters, and leave the connection open for
' subCloseConn. SqlClient allows only one open reader per connection unless multiple active result
' sets are enabled, so dr has to be closed before other commands run.
Imports System.Data.SqlClient
Public Class sqlAccess
    ''' <summary>
    ''' Public so callers can read its state or set a connection string directly; the on-demand
    ''' opens in the methods below rely on ConnectionString staying set after Close.
    ''' </summary>
    Public conn As New SqlConnection
    ''' <summary>
    ''' One command is reused by every method; getDataReader does not clear Parameters, so
    ''' parameters added by an earlier call are still attached when it runs.
    ''' </summary>
    Public cmd As New SqlCommand
    Dim da As New SqlDataAdapter
    ''' <summary>
    ''' Holds the reader from the latest getDataReader call and stays Nothing until one succeeds.
    ''' </summary>
    Public dr As SqlDataReader

    '#####################################################################
    '> Purpose: Open connection
    '> Date 08/28/08: initial process
    '#####################################################################
    Public Sub subOpenConn(ByVal strConn As String)
        Try
            ' Closing first lets the same instance switch to a new connection string, since
            ' SqlConnection refuses a ConnectionString change while open.
            subCloseConn()
            conn.ConnectionString = strConn
            conn.Open()
            ' The command is bound here, and again by each method that opens the connection on demand.
            cmd.Connection = conn
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '#####################################################################
    '> Purpose: Close connection
    '> Date 08/28/08: initial process
    '#####################################################################
    Public Sub subCloseConn()
        Try
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '#####################################################################
    '> Purpose: Build Data Reader
    '> Date 07/23/08: initial setup
    '########################
    '## Parameters
    '########################
    ' strCmd: SQL Statement
    '#####################################################################  
    Public Function getDataReader(ByVal strCmd As String, Optional ByVal blnColseConnection As Boolean = False) As Boolean
        Try
            ' Blank text returns False before anything runs; for example "   " trims to "". A
            ' Nothing argument throws at Trim instead.
            If strCmd.Trim = "" Then Return False
            ' There is no on-demand open here: the connection must already be open through
            ' subOpenConn, otherwise the result is False.
            If conn.State = ConnectionState.Open Then
                cmd.CommandType = CommandType.Text
                cmd.CommandText = strCmd
                If blnColseConnection = True Then
                    ' With CloseConnection, closing dr also closes conn; a later getDataReader
                    ' then returns False until subOpenConn runs again, while the table and execute
                    ' methods reopen it from the kept connection string.
                    dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Else
                    dr = cmd.ExecuteReader
                End If

            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '#####################################################################
    '> Purpose: Close Data Reader
    '> Date 10/23/08: initial process
    '#####################################################################
    Public Sub subCloseDataReader()
        Try
            ' dr is Nothing until getDataReader has made a reader; then there is nothing to close.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '#####################################################################
    '> Purpose: Build data Table
    '> Date 07/22/08: initial process
    '########################
    '## Parameters
    '########################
    ' strCmd : SQL Statement
    ' htValue: Parameter Variant
    '#####################################################################
    Public Sub getDataTable(ByRef dtReturn As DataTable, ByVal strCmd As String, Optional ByVal htValue As Hashtable = Nothing)
        Try
            ' A table passed in is reused, so Fill adds its rows to those it already holds; only
            ' Nothing gets a fresh table.
            If dtReturn Is Nothing Then dtReturn = New DataTable
            If conn.State = ConnectionState.Closed Then
                ' An empty connection string leaves the connection closed, and the call then fails
                ' inside the provider when the command runs.
                If conn.ConnectionString <> "" Then conn.Open()
            End If
            cmd.Connection = conn
            With cmd
                .CommandText = strCmd
                .CommandType = CommandType.Text
                ' Clearing matters because cmd is shared: parameters from the previous call would
                ' otherwise be sent with this statement.
                .Parameters.Clear()
                If Not htValue Is Nothing Then
                    ' Each key becomes a parameter name that must match a marker in the SQL, for
                    ' example key "@id" for "where id = @id"; a key that is not a String fails the
                    ' For Each cast.
                    For Each key As String In htValue.Keys
                        .Parameters.AddWithValue(key, htValue(key))
                    Next
                End If
            End With
            da.SelectCommand = cmd
            da.Fill(dtReturn)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '#####################################################################
    '> Purpose: Build data Table
    '> Date 07/22/08: initial process
    '########################
    '## Parameters
    '########################
    ' strCmd : SQL Statement
    ' htValue: Parameter Variant
    '#####################################################################
    Public Function getDataTable(ByVal strCmd As String, Optional ByVal htValue As Hashtable = Nothing) As DataTable
        Try
            ' Same steps as the ByRef overload, but it always fills a new table, so the result
            ' holds only this query's rows.
            Dim dtReturn As New DataTable
            If conn.State = ConnectionState.Closed Then
                If conn.ConnectionString <> "" Then conn.Open()
            End If
            cmd.Connection = conn
            With cmd
                .CommandText = strCmd
                .CommandType = CommandType.Text
                .Parameters.Clear()
                If Not htValue Is Nothing Then
                    For Each key As String In htValue.Keys
                        .Parameters.AddWithValue(key, htValue(key))
                    Next
                End If
            End With
            da.SelectCommand = cmd
            da.Fill(dtReturn)
            Return dtReturn
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '#####################################################################
    '> Purpose: Build data Table
    '> Date 07/23/08: initial process
    '########################
    '## Parameters
    '########################
    ' strSpName : Stored Procedure Name
    ' htValue: Parameter Variant
    '#####################################################################
    Public Function getSpDt(ByVal strSpName As String, Optional ByVal htValue As Hashtable = Nothing) As DataTable
        Try
            Dim dtReturn As New DataTable
            If conn.State = ConnectionState.Closed Then
                If conn.ConnectionString <> "" Then conn.Open()
            End If
            cmd.Connection = conn
            With cmd
                .CommandText = strSpName
                ' Here the command text is a procedure name and the keys must match the
                ' procedure's parameter names; Fill reads the first result set the procedure
                ' returns.
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                If Not htValue Is Nothing Then
                    For Each key As String In htValue.Keys
                        .Parameters.AddWithValue(key, htValue(key))
                    Next
                End If
            End With
            da.SelectCommand = cmd
            da.Fill(dtReturn)
            Return dtReturn
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    '#####################################################################
    '> Purpose: Get scaler
    '> Date 07/22/08: initial process
    '########################
    '## Parameters
    '########################
    ' strCmd : SQL Statement
    '#####################################################################
    Public Function getScaler(ByVal strCmd As String, Optional ByVal htValue As Hashtable = Nothing) As Object
        Try
            ' 建立cmd
            If conn.State = ConnectionState.Closed Then
                If conn.ConnectionString <> "" Then conn.Open()
            End If
            cmd.Connection = conn
            With cmd
                .CommandText = strCmd
                .CommandType = CommandType.Text
                cmd.Parameters.Clear()
                If Not htValue Is Nothing Then   ' 將所輸入的參數值寫入 SQL 內 Insert Into table1 values('1',@parm);
                    For Each key As String In htValue.Keys
                        .Parameters.AddWithValue(key, htValue(key))
                    Next
                End If
            End With

            ' ExecuteScalar returns the first column of the first row, Nothing when there are no
            ' rows, and DBNull.Value when that value is NULL.
            Return cmd.ExecuteScalar
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '#####################################################################
    '> Purpose: Execute SQL statement (Insert, Update, Delete)
    '> Date 07/22/08: initial setup
    '########################
    '## Parameters
    '########################
    ' strCmd     : SQL Statement
    ' htValue    : Parameter Variant
    '#####################################################################  
    Public Function execSQLCmd(ByVal strCmd As String, Optional ByVal htValue As Hashtable = Nothing) As Integer
        ' Returns the affected row count from ExecuteNonQuery; statements other than INSERT,
        ' UPDATE and DELETE give -1.
        Try
            ' 建立cmd
            If conn.State = ConnectionState.Closed Then
                If conn.ConnectionString <> "" Then conn.Open()
            End If
            cmd.Connection = conn
            With cmd
                .CommandText = strCmd
                .CommandType = CommandType.Text
                .Parameters.Clear()
                If Not htValue Is Nothing Then  ' 將所輸入的參數值寫入 SQL Statment
                    For Each key As String In htValue.Keys
                        .Parameters.AddWithValue(key, htValue(key))
                    Next
                End If
            End With
            ' 執行
            Return cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '#####################################################################
    '> Purpose: Execute Stored Procedure
    '> Date 07/15/09: initial setup
    '########################
    '## Parameters
    '########################
    ' strSpName   : Stored Procedure Name
    ' htValue     : Parameter Variant
    '#####################################################################
    Public Function execStoredProcedure(ByVal strSpName As String, Optional ByVal htValue As Hashtable = Nothing) As Integer
        ' The returned count comes from ExecuteNonQuery and is -1 when the procedure runs with SET
        ' NOCOUNT ON.
        Try
            ' The single-line If nests the checks: the connection opens only when it is closed and
            ' a connection string has been set.
            If conn.State = ConnectionState.Closed Then If conn.ConnectionString <> "" Then conn.Open()
            cmd.Connection = conn

            With cmd
                .CommandText = strSpName
                .CommandType = CommandType.StoredProcedure
                .Parameters.Clear()
                If Not htValue Is Nothing Then
                    For Each key As String In htValue.Keys
                        .Parameters.AddWithValue(key, htValue(key))
                    Next
                End If
            End With
            ' 執行
            Return cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        End Try
    End Function



End Class
