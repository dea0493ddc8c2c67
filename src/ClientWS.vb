' Posts a caller-supplied body to the address in strURL and returns the reply as text, either as
' an XML POST with an optional SOAPAction header or as a JSON POST whose body is the input wrapped
' as one JSON string literal. SendMessage runs the XML path with the header, and ProcessaXML
' selects that header before delegating to ProcessaXMLAction. Both posting methods catch failures
' and return a serialized Falha document instead of throwing, so callers must check the returned
' text for that shape. strURL must be assigned before any call, and strNamespace is prefixed to
' the method name to form the SOAPAction value.
Imports System
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization

Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization.XmlSerializer
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Runtime.Serialization.Json

''' <summary>
''' ComClass exposes the class to COM clients using the three GUID constants below, so those values
''' must stay fixed for registered clients to keep finding it.
''' </summary>
<Global.Microsoft.VisualBasic.ComClass(ClientWS.ClassId, ClientWS.InterfaceId, ClientWS.EventsId)> _
Public Class ClientWS

    Public Const ClassId As String = "30f865b2-e14c-4057-a39e-fc1d2f2a1239"
    Public Const InterfaceId As String = "6402be8a-662e-4bfb-a1d8-197dd537cea5"
    Public Const EventsId As String = "339f2fd7-bcfb-4607-91e3-3df89f1a3ba5"

    Public strNamespace As String = "http://tempuri.org/"
    Public strServerURL As String = "http://203.0.113.10:57772"
    ''' <summary>
    ''' If this is left unset, the Trim check in the posting methods throws inside their Try blocks,
    ''' and the caller receives a Falha document rather than an exception.
    ''' </summary>
    Public Property strURL() As String

    ''' <summary>
    ''' Returns the reply XML, and turns any exception that escapes ProcessaXML into a Portuguese
    ''' error sentence, so the caller always gets a string back.
    ''' </summary>
    Public Function SendMessage(ByVal text As String, ByVal metodo As String) As String
        Dim str As String

        Try
            Debug.Print("[ClientWS.SendMessage] Entering")
            Debug.Print(String.Format("[ClientWS.SendMessage] URL: {0} {1} XML In: {2} ", strURL, Microsoft.VisualBasic.vbCrLf, text))

            '' Return XML 
            str = ProcessaXML(text, metodo)

        Catch exc As Exception
            Debug.Print(String.Format("[ClientWS.SendMessage] Erro na chamada ao WS: {0} ", exc.Message))
            str = "A chamada ao WS resultou em erro com a seguinte mensagem: " & exc.Message
        End Try

        Return str
    End Function

    Public Function ProcessaXML(ByVal xml As String, ByVal metodo As String) As String
        Return ProcessaXMLAction(xml, metodo, 1)
    End Function

    Public Function ProcessaXMLAction(ByVal xml As String, ByVal metodo As String, ByVal enviarAction As Integer) As String
        Dim outXml As String = ""
        Dim urlStr As String = strURL

        Dim reqStream As Stream
        Dim respStream As Stream

        Dim req As HttpWebRequest = Nothing
        Dim resp As HttpWebResponse

        Try
            If urlStr.Trim = String.Empty Then
                Throw New Exception("Método não encontrado ou URL não definida.")
            End If

            Debug.Print(String.Format("[ClientWS.SendMessage] XML In: {0} ", xml))

            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(xml)
            req = CType(System.Net.WebRequest.Create(urlStr), System.Net.HttpWebRequest)
            req.Method = "POST"

            If enviarAction = 1 Then
                req.Headers.Add("SOAPAction", strNamespace & metodo)
            End If
            req.ContentType = "text/xml; charset=utf-8"
            ' The length counts UTF-8 bytes rather than characters, so "é" adds 2 to the length.
            req.ContentLength = byteArray.Length

            reqStream = req.GetRequestStream()
            reqStream.Write(byteArray, 0, byteArray.Length)
            reqStream.Close()

            ' GetResponse throws a WebException for error statuses, and the general Catch below
            ' handles it.
            resp = CType(req.GetResponse(), System.Net.HttpWebResponse)
            respStream = resp.GetResponseStream()
            Dim reader As New StreamReader(respStream)

            outXml = reader.ReadToEnd
            reader.Close()
            Debug.Print(String.Format("[ClientWS.SendMessage] XML Out: {0} ", outXml))

        Catch ex As System.Web.Services.Protocols.SoapException

        Catch e As Exception
            ' Recovers the server's error body, such as a fault sent with status 500, so it can
            ' travel in Falha.XML; if the exception is not a WebException or has no response, the
            ' inner Try absorbs that and outXml keeps its earlier value.
            Try
                If Not (req Is Nothing) Then
                    Dim response As HttpWebResponse = CType(CType(e, WebException).Response, HttpWebResponse)
                    Dim rStr As Stream = response.GetResponseStream()
                    Dim sr As StreamReader = New StreamReader(rStr)
                    outXml = sr.ReadToEnd
                End If

            Catch ex As Exception
            End Try

            ' Serializes Falha to memory and reloads it, so the returned string holds a Falha
            ' element with Erro and XML children.
            Dim converted As New XmlDocument
            Dim stream As New MemoryStream
            Dim erroInfo As New Falha()
            erroInfo.Erro = e.Message
            erroInfo.XML = outXml

            'OBS: if you need a more complicated object to be serialized, search for the "XmlInclude" attribute triggered by XmlSerializatio framework 
            Dim xs As New XmlSerializer(erroInfo.GetType())
            xs.Serialize(stream, erroInfo)
            ' The stream must be rewound after Serialize, or Load would start reading at the end
            ' of the data.
            stream.Position = 0
            converted.Load(stream)

            outXml = converted.InnerXml
        End Try

        Return outXml
    End Function


    ''' <summary>
    ''' The input is not parsed; it is serialized as a single JSON string, so ab"c is sent as
    ''' "ab\"c".
    ''' </summary>
    Public Function ProcessaJSON(ByVal xml As String, ByVal metodo As String) As String
        Dim outXml As String = ""
        Dim urlStr As String = strURL
        Dim jsonStr As String = ""
        Dim inJsonStr As String = ""

        Try
            If urlStr.Trim = String.Empty Then
                Throw New Exception("Método não encontrado ou URL não definida.")
            End If

            Debug.Print(String.Format("[ClientWS.SendMessage] XML In: {0} ", xml))
            inJsonStr = getJSONString(xml)
            Debug.Print(String.Format("[ClientWS.SendMessage] XML In: {0} ", inJsonStr))

            '' Formatando o XML para parâmetro do JSON
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(inJsonStr)

            '' ------------------ Requisição HTTP no JSON
            Dim webReq As HttpWebRequest = DirectCast(WebRequest.Create(urlStr), HttpWebRequest)
            webReq.Method = "POST"
            ' Unlike ProcessaXMLAction, this path sends the SOAPAction header unconditionally.
            webReq.Headers.Add("SOAPAction", strNamespace & metodo)
            webReq.ContentType = "application/json; charset=utf-8"
            webReq.ContentLength = byteArray.Length

            '' Enviando o XML como parâmetro para o JSON
            Dim newStream As Stream = webReq.GetRequestStream()
            newStream.Write(byteArray, 0, byteArray.Length)
            newStream.Close()

            '' Obtendo a Resposta do JSON em ( stream )
            Dim webResp As HttpWebResponse = DirectCast(webReq.GetResponse(), HttpWebResponse)
            Dim respStream As Stream = webResp.GetResponseStream()
            Dim reader As New StreamReader(respStream)
            jsonStr = reader.ReadToEnd
            reader.Close()

            '' Formatando a Resposta do JSON para XML
            outXml = getXMLString(jsonStr)

            '' Exibição do resultado
            Debug.Print(String.Format("[ClientWS.SendMessage] XML Out: {0} ", jsonStr))
            Debug.Print(String.Format("[ClientWS.SendMessage] XML Out: {0} ", outXml))

        Catch e As Exception

            Dim converted As New XmlDocument
            Dim stream As New MemoryStream
            ' Only Erro is filled here, because this path does not read the error response body.
            Dim erroInfo As New Falha()
            erroInfo.Erro = e.Message

            'OBS: if you need a more complicated object to be serialized, search for the "XmlInclude" attribute triggered by XmlSerializatio framework 
            Dim xs As New XmlSerializer(erroInfo.GetType())
            xs.Serialize(stream, erroInfo)
            stream.Position = 0
            converted.Load(stream)

            outXml = converted.InnerXml
        End Try

        Return outXml
    End Function

    ''' <summary>
    ''' Returns Base64 text of the UTF-8 bytes, so "abc" becomes "YWJj".
    ''' </summary>
    Public Function GetByteArray(ByVal texto As String) As String
        Dim byteArray() As Byte
        Dim utf8 As New System.Text.UTF8Encoding
        byteArray = utf8.GetBytes(texto)
        Return System.Convert.ToBase64String(byteArray)
    End Function

    Private Function getJSONString(ByVal xml As String) As String
        Dim js As New JavaScriptSerializer()
        Return js.Serialize(xml)
    End Function

    ''' <summary>
    ''' Uses the JSON-to-XML mapping of the JSON reader, so {"a":1} becomes &lt;root
    ''' type="object"&gt;&lt;a type="number"&gt;1&lt;/a&gt;&lt;/root&gt;.
    ''' </summary>
    Private Function getXMLString(ByVal json As String) As String
        Dim xmlDoc As New XmlDocument

        Dim mem As New MemoryStream()
        Dim writer As New StreamWriter(mem)
        writer.Write(json)
        writer.Flush()
        mem.Position = 0
        ' Max quotas lift the reader's limits on string length and nesting depth for large
        ' replies.
        Dim reader As System.Xml.XmlReader = System.Runtime.Serialization.Json.JsonReaderWriterFactory.CreateJsonReader(mem, XmlDictionaryReaderQuotas.Max)
        ' Read moves the reader onto the root element, so ReadOuterXml returns the whole tree.
        reader.Read()
        xmlDoc.LoadXml(reader.ReadOuterXml())
        ' The writer is closed only after reading finishes, because closing it also closes mem.
        writer.Close()

        Return xmlDoc.InnerXml
    End Function

End Class
