' The part that the OLE DB and Oracle stand-ins share (stubs/OleDb, stubs/OracleClient): a
' connection, command, data reader and adapter with only the members that oleDbAccess and
' oracleAccess call, each handing its work on to what the connection string names. Compiled into
' ADONet off Windows, with the two stand-ins.
Namespace Global.System.Data.StandIn

    ''' <summary>What an open connection hands its work on to.</summary>
    Friend Interface ILink
        ReadOnly Property State() As ConnectionState
        Sub Close()
        Function Reader(ByVal strCmd As String, ByVal type As CommandType, ByVal values As IList, ByVal behavior As CommandBehavior) As Common.DbDataReader
        Function NonQuery(ByVal strCmd As String, ByVal type As CommandType, ByVal values As IList) As Integer
    End Interface

    ''' <summary>Hands the work on to a provider's own connection, which it opens.</summary>
    Friend Class DbLink
        Implements ILink

        Private ReadOnly conn As Common.DbConnection

        Public Sub New(ByVal connection As Common.DbConnection)
            conn = connection
            conn.Open()
        End Sub

        Public ReadOnly Property State() As ConnectionState Implements ILink.State
            Get
                Return conn.State
            End Get
        End Property

        Public Sub Close() Implements ILink.Close
            conn.Close()
        End Sub

        ''' <summary>? markers outside quotes take the values by position, in the order they were added.</summary>
        Private Function NewCommand(ByVal strCmd As String, ByVal type As CommandType, ByVal values As IList) As Common.DbCommand
            Dim cmd As Common.DbCommand = conn.CreateCommand()
            cmd.CommandType = type
            Dim i As Integer = 0
            If values IsNot Nothing AndAlso values.Count > 0 Then
                strCmd = Text.RegularExpressions.Regex.Replace(strCmd, "'[^']*'|""[^""]*""|\[[^\]]*\]|\?",
                    Function(m)
                        If m.Value <> "?" Then Return m.Value
                        i += 1
                        Return "@p" & i
                    End Function)
                For n As Integer = 1 To values.Count
                    Dim p As Common.DbParameter = cmd.CreateParameter()
                    p.ParameterName = "@p" & n
                    p.Value = values(n - 1)
                    cmd.Parameters.Add(p)
                Next
            End If
            cmd.CommandText = strCmd
            Return cmd
        End Function

        Public Function Reader(ByVal strCmd As String, ByVal type As CommandType, ByVal values As IList, ByVal behavior As CommandBehavior) As Common.DbDataReader Implements ILink.Reader
            Return NewCommand(strCmd, type, values).ExecuteReader(behavior)
        End Function

        Public Function NonQuery(ByVal strCmd As String, ByVal type As CommandType, ByVal values As IList) As Integer Implements ILink.NonQuery
            Using cmd As Common.DbCommand = NewCommand(strCmd, type, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Public MustInherit Class Connection
        Public ConnectionString As String = ""
        Friend Link As ILink

        Public ReadOnly Property State() As ConnectionState
            Get
                Return If(Link Is Nothing, ConnectionState.Closed, Link.State)
            End Get
        End Property

        Public Sub Open()
            Link = Connect(New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString})
        End Sub

        Public Sub Close()
            If Link IsNot Nothing Then Link.Close()
        End Sub

        ''' <summary>Opens what the connection string names.</summary>
        Friend MustOverride Function Connect(ByVal builder As Common.DbConnectionStringBuilder) As ILink
    End Class

    Public MustInherit Class Command
        Public Connection As Connection
        Public CommandText As String = ""
        Public CommandType As CommandType = CommandType.Text

        ''' <summary>The parameters' values, in the order they were added.</summary>
        Friend Overridable Function Values() As IList
            Return Nothing
        End Function

        Friend Function Reader(ByVal behavior As CommandBehavior) As Common.DbDataReader
            Return Connection.Link.Reader(CommandText, CommandType, Values(), behavior)
        End Function

        ''' <summary>The first column of the first row; Nothing when no row comes back.</summary>
        Public Function ExecuteScalar() As Object
            Using dr As Common.DbDataReader = Reader(CommandBehavior.Default)
                Return If(dr.Read(), dr(0), Nothing)
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return Connection.Link.NonQuery(CommandText, CommandType, Values())
        End Function
    End Class

    Public MustInherit Class Command(Of TReader As {DataReader, New})
        Inherits Command

        Public Function ExecuteReader(Optional ByVal behavior As CommandBehavior = CommandBehavior.Default) As TReader
            Return New TReader With {.Link = Reader(behavior)}
        End Function
    End Class

    Public MustInherit Class DataReader
        Friend Link As Common.DbDataReader

        Public Function Read() As Boolean
            Return Link.Read()
        End Function

        ''' <summary>A column by its name or by its number, counted from 0.</summary>
        Default Public ReadOnly Property Item(ByVal column As Object) As Object
            Get
                Return If(TypeOf column Is String, Link(CStr(column)), Link(CInt(column)))
            End Get
        End Property

        Public ReadOnly Property IsClosed() As Boolean
            Get
                Return Link.IsClosed
            End Get
        End Property

        Public Sub Close()
            Link.Close()
        End Sub
    End Class

    ''' <summary>Fills a table from SelectCommand as a data adapter does: rows are added, missing columns too.</summary>
    Public MustInherit Class Adapter
        Inherits Common.DataAdapter

        Public SelectCommand As Command

        Public Overloads Function Fill(ByVal dataTable As DataTable) As Integer
            Using dr As Common.DbDataReader = SelectCommand.Reader(CommandBehavior.Default)
                Return Fill(dataTable, dr)
            End Using
        End Function
    End Class

End Namespace
