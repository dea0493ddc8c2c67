''' <summary>
''' Stand-in for the remote web service that ClientWS calls, which can't be had here. It listens on
''' http://127.0.0.1:PORT/ (PORT is its argument) until it is stopped, and answers from what it
''' receives: a text/xml body comes back inside a Resposta element with the SOAPAction header it
''' came with; a JSON string comes back in an object with that header. Anything else gets a 500.
''' </summary>
Public Module StandIn

    Public Sub Main(ByVal args() As String)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0) & "/")
        Do
            Answer(listener.GetContext())
        Loop
    End Sub

    Private Sub Answer(ByVal context As HttpListenerContext)
        Dim body As String = New StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd()
        Dim action As String = If(context.Request.Headers("SOAPAction"), "")
        Dim status As Integer = 200
        Dim reply As String
        Dim contentType As String = "text/xml; charset=utf-8"

        If (If(context.Request.ContentType, "")).StartsWith("application/json") Then
            contentType = "application/json; charset=utf-8"
            Dim js As New JavaScriptSerializer()
            Try
                Dim text As Object = js.DeserializeObject(body)
                If TypeOf text Is String Then
                    reply = js.Serialize(New Dictionary(Of String, String) From {{"SOAPAction", action}, {"Recebido", text}})
                Else
                    status = 500
                    reply = js.Serialize("Esperava uma string JSON.")
                End If
            Catch ex As ArgumentException
                status = 500
                reply = js.Serialize(ex.Message)
            End Try
        Else
            Try
                reply = New XElement("Resposta", New XAttribute("SOAPAction", action), XDocument.Parse(body).Root).ToString()
            Catch ex As System.Xml.XmlException
                status = 500
                reply = New XElement("Erro", ex.Message).ToString()
            End Try
        End If

        Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply)
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

End Module
