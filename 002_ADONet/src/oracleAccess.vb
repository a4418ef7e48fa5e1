Imports System.Data
Imports System.Data.OracleClient
''' <summary>
''' One connection, command and adapter are shared by every call on an instance, so each call
''' overwrites the command text left by the last one.
''' </summary>
Public Class oracleAccess
    Dim conn As New OracleConnection
    Dim cmd As New OracleCommand
    Dim da As New OracleDataAdapter
    ''' <summary>
    ''' Set only by getDataReader; callers read it directly and release it with subCloseDataReader.
    ''' </summary>
    Public dr As OracleDataReader

    '#####################################################################
    '> Purpose: Open connection
    '> Date 08/28/08: initial process
    '#####################################################################
    Public Sub subOpenConn(ByVal strConn As String)
        Try
            ' An open connection cannot take a new connection string, so it is closed first; this
            ' also lets one instance be pointed at another source.
            subCloseConn()
            conn.ConnectionString = strConn
            conn.Open()
            ' The command is bound only here, so every other method needs subOpenConn to have run
            ' first.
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
    '> Date 10/21/08: initial process
    '########################
    '## Parameters
    '########################
    ' strCmd : SQL Statement
    '#####################################################################
    Public Function getDataReader(ByVal strCmd As String, Optional ByVal blnColseConnection As Boolean = False) As Boolean
        Try
            ' A blank statement gives False without touching the connection; Nothing raises
            ' instead.
            If strCmd.Trim = "" Then Return False
            If conn.State = ConnectionState.Open Then
                cmd.CommandText = strCmd
                ' With CloseConnection, closing the reader also closes the shared connection, so
                ' later calls need subOpenConn again.
                If blnColseConnection = True Then
                    dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
                Else
                    dr = cmd.ExecuteReader
                End If
            Else
                ' False here means no reader was made and dr still holds the previous one.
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
            ' dr is Nothing until getDataReader has made a reader; then there is nothing to close.
            If Not dr Is Nothing AndAlso Not dr.IsClosed Then
                dr.Close()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '#####################################################################
    '> Purpose: Build Oracle data table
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
            If dtReturn Is Nothing Then
                dtReturn = New DataTable
            End If
            cmd.CommandText = strCmd
            ' The adapter uses the shared command, so it reads from whatever connection
            ' subOpenConn bound.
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
    '> Date 08/28/08: initial process
    '########################
    '## Parameters
    '########################
    ' strCmd : SQL Statement
    '#####################################################################
    Public Function getScaler(ByVal strCmd As String) As Object
        Try
            cmd.CommandText = strCmd
            ' Gives the first column of the first row, Nothing when no row comes back, and DBNull
            ' for a null value.
            Return cmd.ExecuteScalar
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '#####################################################################
    '> Purpose: Execute SQL statement for Insert, Update, Delete
    '> Date 07/22/08: initial setup
    '########################
    '## Parameters
    '########################
    ' strCmd: SQL Statement
    '#####################################################################  
    Public Function execSQLCmd(ByVal strCmd As String) As Boolean
        Try
            cmd.CommandText = strCmd
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
