' Does what the COM client does: creates ShowWeb and calls it against the web service's URL.
' Usage: Example.exe URL SQL PROCEDURE SELECT LOCAL-OLEDB-CONNECTION
Module Program
    Sub Main(ByVal args As String())
        Dim web As New PosCom.ShowWeb
        web.TestLink(args(0))
        Console.WriteLine("RunSQL: " & web.RunSQL(args(1), args(0)))
        Console.WriteLine("RunSP: " & web.RunSP(args(2), args(0)))
        Console.WriteLine("SelectSQL: " & web.SelectSQL(args(3), strConn:=args(4), strWs:=args(0)))
    End Sub
End Module
