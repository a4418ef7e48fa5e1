' Stand-in for System.Data.OracleClient, compiled into ADONet off Windows: Mono's needs Oracle's
' native client, and neither it nor an Oracle server can be had here. The database is a SQLite
' file: Data Source names it, User ID and Password are taken and not checked, and the SQL is handed
' on to Mono.Data.Sqlite as it comes. Only what oracleAccess calls is here; the rest is the part
' shared with the OLE DB stand-in (stubs/OleDb/StandIn.vb).
Namespace Global.System.Data.OracleClient

    Public Class OracleConnection
        Inherits StandIn.Connection

        Friend Overrides Function Connect(ByVal builder As Common.DbConnectionStringBuilder) As StandIn.ILink
            Return New StandIn.DbLink(New Global.Mono.Data.Sqlite.SqliteConnection("Data Source=" & CStr(builder("Data Source"))))
        End Function
    End Class

    Public Class OracleCommand
        Inherits StandIn.Command(Of OracleDataReader)
    End Class

    Public Class OracleDataReader
        Inherits StandIn.DataReader
    End Class

    Public Class OracleDataAdapter
        Inherits StandIn.Adapter
    End Class

End Namespace
