' Reads a table through ODBC, prints the INSERT script for each row and writes the table to a CSV
' file. Usage: Example.exe ODBC-CONNECTION-STRING SELECT CSV-PATH
Module Program
    Sub Main(ByVal args As String())
        Dim db As New odbcAccess
        db.subOpenConn(args(0))
        Dim dt As DataTable = db.getDataTable(args(1))
        db.subCloseConn()

        ' The scripts go to the table that the SELECT reads.
        Dim strTable As String = Text.RegularExpressions.Regex.Match(args(1), "FROM\s+([^\s;]+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
        Dim sc As New getScript
        For Each row As DataRow In dt.Rows
            Dim ht As New Hashtable
            For Each col As DataColumn In dt.Columns
                ht(col.ColumnName) = If(row.IsNull(col), "NULL", "'" & CStr(row(col)).Replace("'", "''") & "'")
            Next
            Console.WriteLine(sc.f_getInsertScript(strTable, ht))
        Next
        Console.WriteLine(New txtFileIO().outCsvFile(dt, "CSV", args(2)))
    End Sub
End Module
