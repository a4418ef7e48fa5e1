Imports System.EventArgs

Imports ADO_Net
Imports System.Text

''' <summary>
''' ComClass exposes the class to COM under these fixed GUIDs. Changing any of them breaks clients
''' registered against the old identifiers.
''' </summary>
<ComClass(ShowWeb.ClassId, ShowWeb.InterfaceId, ShowWeb.EventsId)> _
Public Class ShowWeb
    Public Const ClassId As String = "56692A8E-59F5-45a4-8B87-AA0129A84287"
    Public Const InterfaceId As String = "3DEDFD69-A877-42ea-95E2-2FCBCCBC2400"
    Public Const EventsId As String = "EE9BD11B-CA56-454b-ABE3-066AE5E95E6A"

#Region "when new objec"
    ''' <summary>
    ''' COM creation requires this public parameterless constructor.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region
#Region "when new objec"
    ''' <summary>
    ''' Shows either the service's HelloWorld reply or the exception message in a message box. A
    ''' non-Nothing strWs replaces the endpoint taken from settings.
    ''' </summary>
    Public Sub TestLink(Optional ByVal strWs As String = Nothing)
		Try
			Dim oService1 As New PosCom.PosWs.Service1

			If Not IsNothing(strWs) Then oService1.Url = strWs
			MsgBox(oService1.HelloWorld)
		Catch ex As Exception
			MsgBox(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Returns the integer from execSP. On any error it shows the message and returns -1, so a real
	''' service result of -1 looks the same as a failure.
	''' </summary>
	Public Function RunSP(ByVal strSpName As String, Optional ByVal strWs As String = Nothing) As Integer
		Try
			Dim oService1 As New PosCom.PosWs.Service1

			If Not IsNothing(strWs) Then oService1.Url = strWs
			RunSP = oService1.execSP(strSpName)
		Catch ex As Exception
			MsgBox(ex.Message)
			RunSP = -1
		End Try
	End Function

	''' <summary>
	''' Works like RunSP, but sends strSQL to execSQLCmd.
	''' </summary>
	Public Function RunSQL(ByVal strSQL As String, Optional ByVal strWs As String = Nothing) As Integer
		Try
			Dim oService1 As New PosCom.PosWs.Service1

			If Not IsNothing(strWs) Then oService1.Url = strWs
			RunSQL = oService1.execSQLCmd(strSQL)
		Catch ex As Exception
			MsgBox(ex.Message)
			RunSQL = -1
		End Try
	End Function

	''' <summary>
	''' Copies a remote query result into the local table dbo.getTable. With blnCT it drops and
	''' recreates the table, otherwise it truncates it. Insert statements follow, and the whole
	''' script runs as one batch. The function returns "OK", or the exception message instead of
	''' showing a box.
	''' </summary>
	Public Function SelectSQL(ByVal strSQL As String, Optional ByVal intLen As Integer = 50, Optional ByVal blnCT As Boolean = True, Optional ByVal strConn As String = Nothing, Optional ByVal strWs As String = Nothing) As String

		SelectSQL = "OK"
		Try
			Dim oADO As oleDbAccess
			Dim oService1 As New PosCom.PosWs.Service1
			Dim oColumn As New DataColumn
            Dim oRow As DataRow
			Dim oDT As DataTable
			Dim hsColVal As Hashtable
			Dim strData As String
			Dim strType As String

			If Not IsNothing(strWs) Then oService1.Url = strWs
			oDT = oService1.getData(strSQL)
			Dim strColumn() As String = {}
			Dim oSC As New getScript
			Dim strBuilder As New StringBuilder
			If blnCT Then
				' This is the column template, where intLen sets the width: 50 gives
				' [varchar](50), and ColName is replaced per column.
				strData = "	[ColName] [varchar](" & intLen.ToString & ") NULL"
				strBuilder.AppendLine("	if exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[getTable]') and OBJECTPROPERTY(id, N'IsUserTable') = 1)	 ")
				strBuilder.AppendLine("	DROP TABLE [dbo].[getTable]	 ")
				strBuilder.AppendLine("	CREATE TABLE [dbo].[getTable](	 ")
				For Each oColumn In oDT.Columns
					' The array grows by one slot for each column, and the new last slot is then
					' filled.
					ReDim Preserve strColumn(strColumn.Length)
					' A ] in a column name is doubled to keep the bracket quoting valid, so a]b
					' becomes [a]]b].
					strColumn(strColumn.Length - 1) = strData.Replace("ColName", oColumn.ColumnName.Replace("]", "]]"))
					strType = oColumn.DataType.Name
					' String, Boolean and Guid columns stay varchar, and DateTime becomes
					' [DateTime]. Every other type, such as Int32 or Decimal, becomes [float].
					Select Case strType
						Case "String", "Boolean", "Guid"
						Case "DateTime"
							strColumn(strColumn.Length - 1) = strColumn(strColumn.Length - 1).Replace("[varchar](" & intLen.ToString & ")", "[DateTime]")
						Case Else
							strColumn(strColumn.Length - 1) = strColumn(strColumn.Length - 1).Replace("[varchar](" & intLen.ToString & ")", "[float]")
					End Select
				Next
                strBuilder.AppendLine(Join(strColumn, ","))
				strBuilder.AppendLine("	) ON [PRIMARY]	 ")
			Else
				strBuilder.AppendLine("	TRUNCATE TABLE [dbo].[getTable]	 ")
			End If

			For Each oRow In oDT.Rows
				' Each row gets a new table keyed by column name. Its values are already finished
				' SQL literals, including the unquoted NULL.
				hsColVal = New Hashtable
                For Each oColumn In oDT.Columns
                    If oRow.IsNull(oColumn) Then
                        hsColVal.Add(oColumn.ColumnName, "NULL")
                    ElseIf oColumn.DataType.Name = "DateTime" Then
                        ' Dates are written in a fixed invariant-culture format with milliseconds,
                        ' so the text does not depend on the machine's locale.
                        hsColVal.Add(oColumn.ColumnName, "'" & CDate(oRow(oColumn)).ToString("yyyy/MM/dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "'")
                    ElseIf oColumn.DataType.Name = "Guid" Then
                        hsColVal.Add(oColumn.ColumnName, "'" & oRow(oColumn).ToString() & "'")
                    Else
                        ' Single quotes are doubled, so it's becomes 'it''s'. Booleans and numbers
                        ' are also sent as quoted text.
                        hsColVal.Add(oColumn.ColumnName, "'" & CStr(oRow(oColumn)).Replace("'", "''") & "'")
                    End If
                Next
				strBuilder.AppendLine(oSC.f_getInsertScript("getTable", hsColVal))
			Next

            oADO = New oleDbAccess
			If IsNothing(strConn) Then
				oADO.subOpenConn(My.Settings.strConnPrivariaPos)
			Else
				oADO.subOpenConn(strConn)
			End If
			' The Finally block closes the connection even if the batch fails. The exception then
			' reaches the outer Catch and is returned as the result.
			Try
				oADO.execSQLCmd(strBuilder.ToString, Nothing)
			Finally
				oADO.subCloseConn()
			End Try
		Catch ex As Exception
			SelectSQL = ex.Message
		End Try
	End Function
#End Region
End Class
