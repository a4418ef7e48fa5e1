' ShowWeb as a COM client calls it, against the POS web service stand-in
' (stubs/PosWs) over the SQL Server stand-in, both started by tests/run.
Imports System.Reflection
Imports System.Windows.Forms
Imports PosCom

Public Class ShowWebTests
    ''' <summary>
    ''' POSWS_URL overrides the local default address of the web service.
    ''' </summary>
    Friend Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("POSWS_URL"), "http://127.0.0.1:18080/PosWs/")
    Private ReadOnly web As New ShowWeb
    Private ReadOnly table As String = "t" & Guid.NewGuid().ToString("N")

    ''' <summary>Runs the action and returns the text of the message box it shows, closing the box.</summary>
    Private Shared Function BoxText(ByVal action As Action) As String
        Dim text As String = Nothing
        ' A watcher thread polls the open forms, 300 times at 100 ms, for a visible form with a
        ' private msgbox_text field. It reads the text and closes the form through BeginInvoke on
        ' the form's own thread, which lets the blocked action return. If no box appears, Nothing
        ' is returned.
        Dim watcher As New Threading.Thread(
            Sub()
                For i As Integer = 1 To 300
                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                        Dim field As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If field IsNot Nothing AndAlso f.Visible Then
                            text = CStr(field.GetValue(f))
                            f.BeginInvoke(New Action(AddressOf f.Close))
                            Return
                        End If
                    Next
                    Threading.Thread.Sleep(100)
                Next
            End Sub)
        watcher.Start()
        action()
        watcher.Join()
        Return text
    End Function

    <Fact>
    Public Sub RunSqlAndStoredProcedure()
        ' Statements that change no rows give -1, and the insert gives the two rows it added.
        Assert.Equal(-1, web.RunSQL("CREATE TABLE " & table & " (name NVARCHAR(20), qty INT)", url))
        Assert.Equal(2, web.RunSQL("INSERT INTO " & table & " VALUES ('茶', 1), ('咖啡', 2)", url))
        Assert.Equal(-1, web.RunSQL("CREATE PROCEDURE " & table & "_up AS UPDATE " & table & " SET qty = qty + 1", url))
        ' The procedure updates both rows, so RunSP returns 2.
        Assert.Equal(2, web.RunSP(table & "_up", url))
    End Sub

    <Fact>
    Public Sub TestLinkShowsTheGreeting()
        Assert.Equal("Hello World", BoxText(Sub() web.TestLink(url)))
    End Sub

    <Fact>
    Public Sub FailureShowsTheFaultAndGivesMinusOne()
        Dim result As Integer
        ' A failed statement shows the fault text in a message box and returns -1; a failing
        ' procedure does the same.
        Dim text As String = BoxText(Sub() result = web.RunSQL("INSERT INTO no_such_table VALUES (1)", url))
        Assert.Equal(-1, result)
        Assert.Contains("no_such_table", text)
        Assert.Contains("no_such_proc", BoxText(Sub() result = web.RunSP("no_such_proc", url)))
        Assert.Equal(-1, result)
    End Sub
End Class
