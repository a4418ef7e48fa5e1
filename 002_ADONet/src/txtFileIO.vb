' Helpers that write DataTable contents and plain strings to files, read and write INI values
' through the Win32 profile-string API, open files with their registered program, and rotate or
' swap strings in place. The two export functions build an HTML link to ../Temp/ from the last
' segment of the output path, write the header and rows through a StreamWriter, then flush and
' close it. No state is shared between members, so they can be called in any order.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Public Class txtFileIO

    '讀寫INI檔案用 
    Declare Function GetPrivateProfileString Lib "kernel32.DLL" Alias "GetPrivateProfileStringA" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
         ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    Declare Function WritePrivateProfileString Lib "kernel32.DLL" Alias "WritePrivateProfileStringA" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32

    ' 用作業系統已註冊的程式開啟檔案
    Public Function ExecuteFile(ByVal FileName As String) As Boolean
        Dim Process1 As New Process
        '執行檔案 
        Process1.StartInfo.FileName = FileName
        ' Shell execution lets a document path open in its associated program instead of being run
        ' as an executable.
        Process1.StartInfo.UseShellExecute = True
        Process1.StartInfo.RedirectStandardOutput = False

        Process1.Start()
        ' Disposing releases only the Process component, not the launched program; a failed launch
        ' surfaces as an exception from Start, so True means Start returned.
        Process1.Dispose()
        Return True
    End Function

    Public Function WriteTextFile(ByVal strPath As String, ByVal strText As String, Optional ByVal blnOpen As Boolean = False) As Boolean
        ' 寫入檔案
        Dim sw As StreamWriter = New StreamWriter(strPath, False, System.Text.Encoding.Default)
        sw.Write(strText)
        sw.Flush()
        sw.Close()
        '開啟檔案
        If blnOpen Then ExecuteFile(strPath)
        Return True

    End Function

    Public Sub sub_逆時交換(ByRef ls_as() As String)
        Dim lb_i As Integer

        ' Swapping slot 0 with each slot from the end down rotates left by one: a,b,c becomes
        ' c,b,a and then b,c,a. Arrays of zero or one element skip the loop.
        For lb_i = ls_as.Length - 1 To 1 Step -1
            Dim ls_temp As String = ls_as(lb_i)
            ls_as(lb_i) = ls_as(0)
            ls_as(0) = ls_temp
        Next lb_i
    End Sub

    Public Sub sub_順時交換(ByRef ls_as() As String)
        Dim lb_l As Integer = ls_as.Length - 1
        Dim lb_i As Integer
        Dim ls_temp As String

        ' Swapping each slot with the last one rotates right by one: a,b,c becomes c,b,a and then
        ' c,a,b.
        For lb_i = 0 To lb_l - 1
            ls_temp = ls_as(lb_i)
            ls_as(lb_i) = ls_as(lb_l)
            ls_as(lb_l) = ls_temp
        Next lb_i
    End Sub

    Public Sub sub_swp_str(ByRef ls_f As String, ByRef ls_s As String)
        Dim ls_temp As String

        ls_temp = ls_f : ls_f = ls_s : ls_s = ls_temp
    End Sub

    Public Function getIniFile(ByVal ls_se As String, ByVal ls_key As String, ByVal ls_file As String) As String
        ' The API writes the value plus a terminating null into this pre-filled buffer; splitting
        ' on Chr(0) keeps only the text before the first null. A missing key yields the default
        ' "NULL".
        Dim ls_buffer As String = New String(Chr(0), 1024)
        GetPrivateProfileString(ls_se, ls_key, "NULL", ls_buffer, 1024, ls_file)

        getIniFile = ls_buffer.Split(Chr(0))(0)
    End Function

    Public Function setIniFile(ByVal ls_se As String, ByVal ls_key As String, ByVal ls_val As String, _
                               ByVal ls_file As String) As Long
        ' Returns the API result, which is nonzero on success.
        setIniFile = WritePrivateProfileString(ls_se, ls_key, ls_val, ls_file)
    End Function

    Function outTxtFile(ByRef dt As DataTable, ByVal ls_report_name As String, ByVal ls_path As String, Optional ByVal ls_報表說明 As String = "") As String
        Dim ls_line As String
        Dim ls_value As String

        ' An empty path returns "" and writes nothing.
        If ls_path = "" Then Return ""
        ' The link uses only the text after the last backslash, so C:\x\Temp\r1.txt gives href
        ' ../Temp/r1.txt.
        Dim ls_array As String() = Split(ls_path, "\")
        Dim ls_name As String = ls_array(ls_array.Length - 1)
        outTxtFile = "<a href=""../Temp/" & ls_name & """ target=""_blank"">" & ls_report_name & "</a>"

        If IO.File.Exists(ls_path) Then IO.File.Delete(ls_path)
        Dim dc As New DataColumn
        Dim sw As StreamWriter = New StreamWriter(ls_path, False, System.Text.Encoding.GetEncoding("Big5"))
        If ls_報表說明 <> "" Then sw.WriteLine(ls_報表說明)
        For Each dr As DataRow In dt.Rows
            ls_line = ""
            For Each dc In dt.Columns
                ' Null cells become empty strings, and values are joined with no separator between
                ' columns.
                If dr.IsNull(dc) Then ls_value = "" Else ls_value = dr(dc.ColumnName)
                ls_line += ls_value
            Next
            sw.WriteLine(ls_line) 
        Next
        sw.Flush()
        sw.Close()
    End Function

    Function outCsvFile(ByRef dt As DataTable, ByVal ls_report_name As String, ByVal ls_path As String, Optional ByVal lb_數字轉文字 As Boolean = False, Optional ByVal ls_報表說明 As String = "") As String
        Dim ls_cell, ls_parts(), ls_part As String
        Dim lb_k As Integer

        If ls_path = "" Then Return ""
        Dim ls_array As String() = Split(ls_path, "\")
        Dim ls_name As String = ls_array(ls_array.Length - 1)
        outCsvFile = "<a href=""../Temp/" & ls_name & """ target=""_blank"">" & ls_report_name & "</a>"

        Dim dc As New DataColumn
        Dim strs As String
        strs = ""
        Dim sw As StreamWriter = New StreamWriter(ls_path, False, System.Text.Encoding.Default)
        If ls_報表說明 <> "" Then sw.WriteLine(ls_報表說明)
        For Each dc In dt.Columns
            ls_cell = dc.ColumnName
            ' Any comma in a header becomes a full-width comma so it cannot split the field: a,b
            ' becomes a，b.
            ls_parts = Split(ls_cell, ",")

            If ls_parts.Length > 1 Then
                ls_cell = "" 
                For lb_k = 0 To ls_parts.Length - 1
                    ls_part = ls_parts(lb_k)
                    If lb_k = ls_parts.Length - 1 Then
                        ls_cell &= ls_part
                    Else
                        ls_cell &= ls_part & "，"
                    End If

                Next
            End If

            ' Every field, including the last, is followed by a comma, so each line ends with one.
            strs = strs & ls_cell & "," 
        Next
        sw.WriteLine(strs) ' 寫入欄位標題 
        strs = ""
        For Each dr As DataRow In dt.Rows 
            For Each dc In dt.Columns
                If dr.IsNull(dc) Then ls_cell = "" Else ls_cell = dr(dc.ColumnName)

                ls_parts = Split(ls_cell, ",")
                If ls_parts.Length > 1 Then
                    ls_cell = ""
                    For lb_k = 0 To ls_parts.Length - 1
                        ls_part = ls_parts(lb_k)
                        If lb_k = ls_parts.Length - 1 Then
                            ls_cell &= ls_part
                        Else
                            ls_cell &= ls_part & "，"
                        End If

                    Next
                End If

                ' The apostrophe goes on every data cell, empty ones included, but not on headers.
                If lb_數字轉文字 Then ls_cell = "'" & ls_cell

                strs = strs & ls_cell & "," 
            Next
            sw.WriteLine(strs)
            ' Clearing the buffer keeps each row from carrying the previous one's text.
            strs = ""  
        Next
        sw.Flush()
        sw.Close()
    End Function
 
End Class
