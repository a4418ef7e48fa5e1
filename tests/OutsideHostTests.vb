' ODBC through unixODBC's SQLite3 driver, the INI stand-in for kernel32,
' a text file and mail through the aiosmtpd server that tests/run starts.
Public Class OdbcTests
    <Fact>
    Public Sub QueryAndChangeThroughOdbc()
        Dim db As New odbcAccess
        ' Each run uses a new temp file as the SQLite database.
        db.subOpenConn("Driver=SQLite3;Database=" & Path.GetTempFileName())
        Assert.True(db.execSQLCmd("CREATE TABLE t (name TEXT, qty INTEGER)"))
        Assert.True(db.execSQLCmd("INSERT INTO t VALUES ('茶', 12), ('咖啡', NULL)"))
        ReadTable(db)
        Dim dt As New DataTable

        ' A blank statement gives False or Nothing, and so does a closed connection.
        Assert.False(db.execSQLCmd(" "))
        Assert.False(db.getDataReader(""))
        Assert.Null(db.getDataTable(" "))
        ' The table is passed ByRef and set to Nothing when the statement is blank, as it is again
        ' after the connection closes.
        db.getDataTable(dt, "")
        Assert.Null(dt)
        db.subCloseConn()
        ' Once the connection is closed, these calls report failure rather than opening it again.
        Assert.False(db.execSQLCmd("DELETE FROM t"))
        Assert.False(db.getDataReader("SELECT * FROM t"))
        Assert.Null(db.getDataTable("SELECT * FROM t"))
        dt = New DataTable
        db.getDataTable(dt, "SELECT * FROM t")
        Assert.Null(dt)
        ' Closing the reader when none is open must not throw.
        db.subCloseDataReader()
    End Sub

    ''' <summary>Reads table t, which holds 茶 12 and 咖啡 NULL, through an open data-access object.</summary>
    Friend Shared Sub ReadTable(ByVal db As Object)
        Dim dt As New DataTable
        dt.Columns.Add("name")
        dt.Rows.Add("kept")
        db.getDataTable(dt, "SELECT name FROM t ORDER BY qty")
        ' The row with the null quantity is expected before 12, after the pre-existing "kept" row.
        Assert.Equal({"kept", "咖啡", "茶"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.Equal(2, db.getDataTable("SELECT * FROM t").Rows.Count)
        Assert.True(db.getDataReader("SELECT qty FROM t WHERE name = '茶'"))
        Assert.True(db.dr.Read())
        ' CInt makes the check independent of which numeric type the driver returns for the
        ' column.
        Assert.Equal(12, CInt(db.dr(0)))
        db.subCloseDataReader()
        Assert.Equal(12, CInt(db.getScaler("SELECT qty FROM t WHERE name = '茶'")))
    End Sub
End Class

Public Class FileTests
    Private ReadOnly txt As New txtFileIO

    <Fact>
    Public Sub IniValues()
        Dim file As String = Path.GetTempFileName()
        ' setIniFile returns a nonzero Long when the write succeeds.
        Assert.NotEqual(0L, txt.setIniFile("db", "host", "srv1", file))
        txt.setIniFile("mail", "host", "smtp1", file)
        txt.setIniFile("db", "port", "1433", file)
        ' Writing an existing key replaces its value in place rather than adding a second line.
        txt.setIniFile("db", "host", "srv2", file)
        Assert.Equal("srv2", txt.getIniFile("db", "host", file))
        ' The section is found even though it is written "DB", so section names are matched
        ' without regard to case.
        Assert.Equal("1433", txt.getIniFile("DB", "port", file))
        Assert.Equal("smtp1", txt.getIniFile("mail", "host", file))
        ' A missing key, or a missing file, gives the text "NULL" rather than an empty string.
        Assert.Equal("NULL", txt.getIniFile("mail", "port", file))
        Assert.Equal("NULL", txt.getIniFile("db", "host", file & ".missing"))
        ' Sections appear in the order they were first written, and keys stay under their own
        ' section.
        Assert.Equal({"[db]", "host=srv2", "port=1433", "[mail]", "host=smtp1"}, IO.File.ReadAllLines(file))
        txt.setIniFile("db", "host", New String("x"c, 2000), file)
        ' A 2000-character value is read back cut to 1023 characters.
        Assert.Equal(1023, txt.getIniFile("db", "host", file).Length)
    End Sub

    <Fact>
    Public Sub WriteTextFileInTheDefaultEncoding()
        Dim file As String = Path.GetTempFileName()
        txt.WriteTextFile(file, "報表" & vbCrLf)
        ' The file starts with the default encoding's preamble, followed by the text in that
        ' encoding.
        Assert.Equal(Encoding.Default.GetPreamble().Concat(Encoding.Default.GetBytes("報表" & vbCrLf)), IO.File.ReadAllBytes(file))
    End Sub
End Class

Public Class MailTests
    ''' <summary>Waits for the message whose subject is given, and returns its text.</summary>
    Private Shared Function Received(ByVal marker As String, Optional ByVal dir As String = "MAIL_DIR") As String
        ' The mail directory's root is taken from the named environment variable, and messages are
        ' looked for in its "new" folder.
        Dim maildir As String = Path.Combine(Environment.GetEnvironmentVariable(dir), "new")
        ' The folder is polled 50 times at 100 ms, about five seconds, before giving up.
        For i As Integer = 1 To 50
            If Directory.Exists(maildir) Then
                For Each f As String In Directory.GetFiles(maildir)
                    Dim text As String = IO.File.ReadAllText(f)
                    If text.Contains(marker) Then Return text
                Next
            End If
            Threading.Thread.Sleep(100)
        Next
        Throw New Exception("no message " & marker)
    End Function

    <Fact>
    Public Sub SendToTwoWithAttachment()
        Dim attach As String = Path.GetTempFileName()
        IO.File.WriteAllText(attach, "attached text")
        Dim marker As String = Guid.NewGuid().ToString("N")
        Dim mail As New Smtp
        mail.setSmtp("127.0.0.1")
        ' The sender is given as name<address>. Recipients are separated by semicolons, and a
        ' trailing semicolon adds no empty address.
        mail.subMailTo("Boss<boss@mail.example>", "a@mail.example;b@mail.example;", "測試報表", "<b>" & marker & "</b>", attach)
        Dim text As String = Received(marker)
        Assert.Matches("(?m)^From: ""?Boss""? <boss@mail.example>", text)
        Assert.Matches("(?m)^To: a@mail.example, b@mail.example", text)
        ' The subject is encoded as Big5 in Q form. Each =XX becomes one byte and any other
        ' character its own byte, so the bytes can be decoded back to the original.
        Dim subject As String = Regex.Match(text, "(?m)^Subject: =\?big5\?Q\?(.*?)\?=", RegexOptions.IgnoreCase).Groups(1).Value
        Dim bytes As New List(Of Byte)
        For Each m As Match In Regex.Matches(subject, "=([0-9A-F]{2})|(.)")
            bytes.Add(If(m.Groups(1).Success, Convert.ToByte(m.Groups(1).Value, 16), CByte(AscW(m.Value))))
        Next
        Assert.Equal("測試報表", Encoding.GetEncoding("Big5").GetString(bytes.ToArray()))
        ' The attachment's bytes appear base64-encoded in the message, and the body is sent as
        ' HTML.
        Assert.Contains(Convert.ToBase64String(Encoding.ASCII.GetBytes("attached text")), text)
        Assert.Contains("text/html", text)
    End Sub

    <Fact>
    Public Sub EmptySenderBecomesTheFixedSender()
        Dim marker As String = Guid.NewGuid().ToString("N")
        Dim mail As New Smtp
        mail.setSmtp("127.0.0.1")
        ' An empty sender is replaced by a fixed sender address.
        mail.subMailTo("", "a@mail.example", marker, "body")
        Assert.Matches("(?m)^From: ""?Sender""? <sender@mail.example>", Received(marker))
    End Sub

    <Fact>
    Public Sub PlainSendGoesToTheGivenPort()
        Dim marker As String = Guid.NewGuid().ToString("N")
        Dim mail As New Smtp
        ' The port comes from MAIL_PORT2, and the message must arrive in that server's own mail
        ' directory.
        mail.setSmtp("127.0.0.1", intPort:=CInt(Environment.GetEnvironmentVariable("MAIL_PORT2")))
        mail.subMailTo("", "a@mail.example", marker, "body")
        Received(marker, "MAIL_DIR2")
    End Sub
End Class
