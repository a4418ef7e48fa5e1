Imports System.Text
Public Class getScript
    ''' <summary>
    ''' Returns the named entry from My.Settings as a string; an unknown name raises an exception
    ''' that is passed on to the caller.
    ''' </summary>
    Function getConnStr(ByVal strDbName As String) As String
        Try
            getConnStr = My.Settings(strDbName).ToString()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#Region "一般屬性"
    ''' <summary>
    ''' Each Hashtable key becomes an output alias and its value the selected expression, so {"Name"
    ''' → "c_name"} yields "Select c_name AS [Name] FROM T". Column order follows Hashtable
    ''' enumeration, not insertion order, and values are inserted verbatim.
    ''' </summary>
    Function f_getSelectScript(ByVal strTableName As String, ByVal htValue As Hashtable, Optional ByVal strWhere As String = "") As String
        Dim sb As New StringBuilder
        Dim i As Integer
        Dim strColumnName As String
        Dim strValue As String()
        Try
            ReDim strValue(htValue.Values.Count - 1)
            i = 0
            For Each strColumnName In htValue.Keys
                strValue(i) = htValue(strColumnName) & " AS [" & strColumnName & "]"
                i += 1
            Next


            sb.Append("Select " & Join(strValue, ",") & " FROM " & strTableName & vbCrLf)
            ' With no condition, the statement ends with " ;"; otherwise the condition is wrapped
            ' as WHERE(...).
            If strWhere = "" Then
                sb.Append(" ;" & vbCrLf)
            Else
                sb.Append(" WHERE(" & strWhere & ");" & vbCrLf)
            End If


        Catch ex As Exception
            Throw ex
        End Try
        Return sb.ToString
    End Function
    ''' <summary>
    ''' The column list comes from Keys and the value list from Values. A Hashtable enumerates both
    ''' in the same order, so each column stays paired with its value. Values go in unquoted, so
    ''' {"Age" → "3", "Name" → "'Tom'"} yields INSERT INTO T(Age,Name) VALUES (3,'Tom'), in whatever
    ''' order the table enumerates.
    ''' </summary>
    Function f_getInsertScript(ByVal ls_Table_Name As String, ByVal lh_value As Hashtable) As String

        Dim ls_cul(), ls_val() As String
        Dim ls_script As String
        Try

            ReDim ls_cul(lh_value.Keys.Count - 1)
            ReDim ls_val(lh_value.Values.Count - 1)
            lh_value.Keys.CopyTo(ls_cul, 0)
            lh_value.Values.CopyTo(ls_val, 0)
            ls_script = "INSERT INTO " & ls_Table_Name & "(" & Join(ls_cul, ",") & ") VALUES (" & Join(ls_val, ",") & ");"
        Catch ex As Exception
            Throw ex
        End Try
        Return ls_script
    End Function
    Function f_getUpdateScript(ByVal ls_Table_Name As String, ByVal lh_value As Hashtable, Optional ByVal ls_where As String = "") As String

        Dim ls_val() As String
        Dim ls_key As String
        Dim ls_script As String
        Dim i As Integer
        Try
            ReDim ls_val(lh_value.Values.Count - 1)
            ' i starts at the Integer default of 0, and each entry becomes a key=value pair, for
            ' example Age=3.
            For Each ls_key In lh_value.Keys
                ls_val(i) = ls_key & "=" & lh_value(ls_key)
                i += 1
            Next
            ls_script = "UPDATE " & ls_Table_Name & " SET " & Join(ls_val, ",")
            If ls_where = "" Then
                ls_script &= " ;"
            Else
                ls_script &= " WHERE(" & ls_where & ");"
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return ls_script
    End Function
    ''' <summary>
    ''' An empty condition produces "DELETE FROM T ;", which has no WHERE clause and so affects
    ''' every row.
    ''' </summary>
    Function f_getDelScript(ByVal ls_Table_Name As String, Optional ByVal ls_where As String = "") As String
        Dim ls_script As String
        Try
            ls_script = "DELETE FROM " & ls_Table_Name
            If ls_where = "" Then
                ls_script &= " ;"
            Else
                ls_script &= " WHERE(" & ls_where & ");"
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return ls_script
    End Function
#End Region


End Class
