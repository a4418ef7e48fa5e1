' Wraps one private OdbcConnection, OdbcCommand and OdbcDataAdapter for plain SQL text with no
' parameters, exposing only the last reader through dr. subOpenConn must run first: getDataReader,
' both getDataTable overloads and execSQLCmd check that the connection is open and report a closed
' one with False or Nothing instead of opening it. getScaler only checks that the command was ever
' bound. subCloseDataReader and subCloseConn release the reader and the connection.
Imports System
Imports System.Data

Imports System.Data.Odbc
Public Class odbcAccess
    Public strDBConn As String = ""

    Dim conn As New OdbcConnection
    Dim cmd As New OdbcCommand
    Dim da As New OdbcDataAdapter
    Public dr As OdbcDataReader

    '#####################################################################
    '> Purpose: Open connection
    '> Date 09/07/08: initial process
    '#####################################################################
    Public Sub subOpenConn(ByVal strConn As String)
        Try
            ' Closing first lets the instance move to a new connection string, which cannot change
            ' while the connection is open.
            If (conn.State = ConnectionState.Open) Then
                conn.Close()
            End If
            conn.ConnectionString = strConn
            conn.Open()
            ' Binding happens only here, so every other method depends on this call having
            ' succeeded at least once.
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
    Public Function getDataReader(ByVal strCmd As String) As Boolean
        Try
            ' Blank or whitespace-only text returns False without touching the command; a Nothing
            ' argument throws at Trim.
            If strCmd.Trim = "" Then Return False
            If conn.State = ConnectionState.Open Then
                cmd.CommandText = strCmd
                ' dr is assigned only on success; True means the reader exists, not that it holds
                ' rows.
                dr = cmd.ExecuteReader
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
    '> Date 10/21/08: initial process
    '#####################################################################
    Public Sub subCloseDataReader()
        Try
            If Not dr Is Nothing Then dr.Close()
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
            If strCmd.Trim = "" Then
                ' Blank text and a closed connection both set the caller's variable to Nothing,
                ' even when a table was passed in, so callers have to check for Nothing.
                dtReturn = Nothing
                Exit Sub
            End If

            If conn.State = ConnectionState.Open Then
                ' A passed-in table is kept, so Fill adds its rows to the existing ones.
                If dtReturn Is Nothing Then dtReturn = New DataTable
                cmd.CommandText = strCmd
                da.SelectCommand = cmd
                da.Fill(dtReturn)
            Else
                dtReturn = Nothing
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for blank text or a closed connection, otherwise a new table filled from the
    ''' query; Exit Function returns the function's own value, which is still Nothing, not dtReturn.
    ''' </summary>
    Public Function getDataTable(ByVal strCmd As String) As DataTable
        Try
            Dim dtReturn As New DataTable
            If strCmd.Trim = "" Then
                dtReturn = Nothing
                Exit Function
            End If

            If conn.State = ConnectionState.Open Then
                cmd.CommandText = strCmd
                da.SelectCommand = cmd
                da.Fill(dtReturn)
            Else
                dtReturn = Nothing
            End If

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
            ' cmd.Connection is set only by subOpenConn and stays set after subCloseConn, so this
            ' returns Nothing only when no open ever succeeded; on a closed connection
            ' ExecuteScalar throws.
            If cmd.Connection Is Nothing Then Return Nothing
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
    ' strCmd: SQL Statement
    '#####################################################################  
    Public Function execSQLCmd(ByVal strCmd As String) As Boolean
        Try
            If strCmd.Trim = "" Then Return False
            If conn.State = ConnectionState.Open Then
                cmd.CommandText = strCmd
                ' The affected row count is dropped; True means the statement ran, and False only
                ' that the text was blank or the connection closed.
                cmd.ExecuteNonQuery()
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
