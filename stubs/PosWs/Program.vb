' Stand-in for the POS web service (Service1, SOAP 1.1, document/literal, namespace
' http://posservice.example/): HelloWorld, getData, execSQLCmd and execSP, doing the work through
' System.Data.SqlClient against the SQL Server that the connection string names.
' Usage: PosWs.exe http://127.0.0.1:PORT/PosWs/ SQLSERVER-CONNECTION-STRING
Imports System.Data.SqlClient
Imports System.Net
Imports System.Xml
Imports System.Xml.Serialization

Module Program
    Private Const ServiceNs As String = "http://posservice.example/"
    Private Const SoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private strConn As String

    Sub Main(ByVal args As String())
        strConn = args(1)
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("listening on " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(context))
        Loop
    End Sub

    Private Sub Serve(ByVal context As HttpListenerContext)
        Dim body As New MemoryStream
        Try
            Dim doc As New XmlDocument
            doc.Load(context.Request.InputStream)
            Dim ns As New XmlNamespaceManager(doc.NameTable)
            ns.AddNamespace("soap", SoapNs)
            Dim call_ As XmlElement = CType(doc.SelectSingleNode("/soap:Envelope/soap:Body/*", ns), XmlElement)
            Dim method As String
            If call_ IsNot Nothing Then
                method = call_.LocalName
            Else
                method = context.Request.Headers("SOAPAction").Trim(""""c).Substring(ServiceNs.Length)
            End If
            Dim param As String = Nothing
            If call_ IsNot Nothing Then
                For Each child As XmlNode In call_.ChildNodes
                    If child.NodeType = XmlNodeType.Element Then param = child.InnerText
                Next
            End If
            Using w As XmlWriter = StartEnvelope(body)
                w.WriteStartElement(method & "Response", ServiceNs)
                w.WriteStartElement(method & "Result", ServiceNs)
                Select Case method
                    Case "HelloWorld" : w.WriteString("Hello World")
                    Case "getData"
                        Dim dt As New DataTable("getData")
                        Using da As New SqlDataAdapter(param, strConn)
                            da.Fill(dt)
                        End Using
                        CType(dt, IXmlSerializable).WriteXml(w)
                    Case "execSQLCmd" : w.WriteString(XmlConvert.ToString(Execute(param, CommandType.Text)))
                    Case "execSP" : w.WriteString(XmlConvert.ToString(Execute(param, CommandType.StoredProcedure)))
                    Case Else : Throw New InvalidOperationException("Unknown method " & method)
                End Select
                w.WriteEndDocument()
            End Using
            context.Response.StatusCode = 200
        Catch ex As Exception
            ' A failure half-way still goes back as a clean SOAP fault.
            body = New MemoryStream
            Using w As XmlWriter = StartEnvelope(body)
                w.WriteStartElement("soap", "Fault", SoapNs)
                w.WriteElementString("faultcode", "soap:Server")
                w.WriteElementString("faultstring", ex.Message)
                w.WriteElementString("detail", "")
                w.WriteEndDocument()
            End Using
            context.Response.StatusCode = 500
        End Try
        context.Response.ContentType = "text/xml; charset=utf-8"
        Dim bytes As Byte() = body.ToArray()
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Function StartEnvelope(ByVal body As Stream) As XmlWriter
        Dim w As XmlWriter = XmlWriter.Create(body, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
        w.WriteStartDocument()
        w.WriteStartElement("soap", "Envelope", SoapNs)
        w.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
        w.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
        w.WriteStartElement("soap", "Body", SoapNs)
        Return w
    End Function

    Private Function Execute(ByVal strCmd As String, ByVal type As CommandType) As Integer
        Using conn As New SqlConnection(strConn)
            conn.Open()
            Using cmd As New SqlCommand(strCmd, conn)
                cmd.CommandType = type
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function
End Module
