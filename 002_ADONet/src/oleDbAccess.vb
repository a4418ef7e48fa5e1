Imports System.Data

Imports System.Data.OleDb
''' <summary>
''' The fields are public, so callers can set the connection string or command directly; the read
''' and write methods open the connection on demand.
''' </summary>
Public Class oleDbAccess
    Public strDBConn As String = ""

    Public conn As New OleDbConnection
    Public cmd As New OleDbCommand
    Public da As New OleDbDataAdapter
    Public dr As OleDbDataReader

    '#####################################################################
    '> Purpose: Open connection
    '> Date 09/07/08: initial process
    '#####################################################################
    Public Sub subOpenConn(ByVal strConn As String)
        Try
            ' An open connection cannot take a new connection string, so it is closed first.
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
    '> Date 09/07/08: initial process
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
    '> Date 09/07/08: initial process
    '########################
    '## Parameters
    '########################
    ' strCmd : SQL Statement
    '#####################################################################
    Public Function getDataReader(ByVal strCmd As String, Optional ByVal blnColseConnection As Boolean = False) As Boolean
        Try
            If strCmd.Trim = "" Then Return False
            If conn.State = ConnectionState.Open Then
                cmd.CommandText = strCmd
                If blnColseConnection = True Then
                    ' With CloseConnection, closing the reader also closes the shared connection.
                    dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Else
                    dr = cmd.ExecuteReader()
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
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then dr.Close()

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '#####################################################################
    '> Purpose: Build data table
    '> Date 07/22/08: initial setup
    '########################
    '## Parameters
    '########################
    ' dtReturn: Data Table
    ' strCmd: SQL Statement
    '#####################################################################
    Public Sub getDataTable(ByRef dtReturn As DataTable, ByVal strCmd As String)
        Try
            ' Rows are added to a table passed in; a new table is made only when Nothing is given.
            If dtReturn Is Nothing Then dtReturn = New DataTable
            ' This opens the connection only when it is Closed and has a connection string, and
            ' leaves it open after the call.
            If conn.State = ConnectionState.Closed Then
                If conn.ConnectionString <> "" Then conn.Open()
            End If
            cmd.Connection = conn
            cmd.CommandText = strCmd
            da.SelectCommand = cmd
            da.Fill(dtReturn)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    '#####################################################################
    '> Purpose: Build data table
    '> Date 10/21/08: initial process
    '########################
    '## Parameters
    '########################
    ' strCmd : SQL Statement
    '#####################################################################
    Public Function getDataTable(ByVal strCmd As String) As DataTable
        Try
            Dim dtReturn As New DataTable
            If conn.State = ConnectionState.Closed Then
                If conn.ConnectionString <> "" Then conn.Open()
            End If
            cmd.Connection = conn
            cmd.CommandText = strCmd
            da.SelectCommand = cmd
            da.Fill(dtReturn)
            Return dtReturn
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '#####################################################################
    '> Purpose: Get scaler
    '> Date 09/07/08: initial process
    '########################
    '## Parameters
    '########################
    ' strCmd : SQL Statement
    '#####################################################################
    Public Function getScaler(ByVal strCmd As String) As Object
        Try
            ' Both conditions must hold before Open runs; a connection in any state other than
            ' Closed is used as it is.
            If conn.State = ConnectionState.Closed Then If conn.ConnectionString <> "" Then conn.Open()
            cmd.Connection = conn
            cmd.CommandText = strCmd
            Return cmd.ExecuteScalar
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '#####################################################################
    '> Purpose: Execute SQL statement for Insert, Update, Delete
    '> Date 08/28/08: initial process
    '########################
    '## Parameters
    '########################
    ' strCmd     : SQL Statement
    ' htValue    : Parameter Variant
    '#####################################################################  
    Public Function execSQLCmd(ByVal strCmd As String, Optional ByVal htValue As Hashtable = Nothing) As Boolean
        Try
            With cmd
                .CommandText = strCmd
                .CommandType = CommandType.Text
                ' The parameters are cleared so values from an earlier call on the shared command
                ' are not sent again.
                cmd.Parameters.Clear()
                If Not htValue Is Nothing Then
                    ' OLE DB binds text parameters to ? markers by position, not by name, and a
                    ' Hashtable keeps no insertion order, so the keys are taken in sorted order:
                    ' the first key in ordinal order gets the first marker, for example "@a", "@b", "@c".
                    Dim keys As New ArrayList(htValue.Keys)
                    keys.Sort(StringComparer.Ordinal)
                    For Each key As String In keys
                        .Parameters.AddWithValue(key, htValue(key))
                    Next
                End If
            End With
            ' The connection is opened only after the parameters are set, and it stays open
            ' afterwards.
            If conn.State = ConnectionState.Closed Then If conn.ConnectionString <> "" Then conn.Open()
            cmd.Connection = conn
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
