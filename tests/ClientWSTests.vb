''' <summary>
''' Runs the StandIn HTTP listener once on a free loopback port and tests ClientWS against its
''' replies. StandIn echoes back the SOAPAction header and body it received, so each assertion on a
''' reply shows what the client sent: the header value, UTF-8 text, or a single JSON string. Other
''' tests check Base64 output, creation by name through CreateObject, the Falha element for a 500
''' reply, and the Erro message for a blank URL.
''' </summary>
Public Class ClientWSTests

    ''' <summary>
    ''' A Shared ReadOnly initializer runs once for the class, so every test shares one listener and
    ''' one port.
    ''' </summary>
    Private Shared ReadOnly Url As String = StartStandIn()

    ' Runs the stand-in from stubs/ on a free loopback port and waits until it takes connections.
    Private Shared Function StartStandIn() As String
        ' Port 0 lets the system choose a free port; the probe is stopped so StandIn can bind that
        ' port.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As String = CType(probe.LocalEndpoint, Net.IPEndPoint).Port.ToString()
        probe.Stop()
        ' StandIn.Main loops forever, and IsBackground keeps that thread from holding the test
        ' process open.
        Dim server As New Threading.Thread(Sub() WebServiceStub.StandIn.Main({port}))
        server.IsBackground = True
        server.Start()
        ' Up to 50 tries at 100 ms, about five seconds; if no connection succeeds, the URL is
        ' still returned.
        For tries As Integer = 1 To 50
            Try
                Call New Net.Sockets.TcpClient("127.0.0.1", CInt(port)).Close()
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return "http://127.0.0.1:" & port & "/"
    End Function

    <Fact>
    Public Sub GetByteArray_GivesBase64OfUtf8Bytes()
        ' "abc" is UTF-8 bytes 0x61 0x62 0x63, which Base64 encodes as "YWJj".
        Assert.Equal("YWJj", New ClientWS().GetByteArray("abc"))
    End Sub

    <Fact>
    Public Sub CreateObject_MakesClientWSByName()
        Dim client As Object = CreateObject("AlnoRa.ClientWS")
        client.strURL = Url
        Assert.Contains("SOAPAction=""""", client.ProcessaXMLAction("<Soma/>", "Soma", 0))
    End Sub

    <Fact>
    Public Sub SoapCall_SendsUtf8BodyAndSoapAction_ThreeTimesInARow()
        Dim client As New ClientWS With {.strURL = Url}
        For calls As Integer = 1 To 3
            Dim reply As String = client.SendMessage("<Soma><a>ção</a></Soma>", "Soma")
            Assert.Contains("SOAPAction=""http://tempuri.org/Soma""", reply)
            Assert.Contains("<a>ção</a>", reply)
        Next
    End Sub

    <Fact>
    Public Sub PlainXmlCall_SendsNoSoapAction()
        Dim client As New ClientWS With {.strURL = Url}
        Assert.Contains("<Resposta SOAPAction="""">", client.ProcessaXMLAction("<Soma><a>1</a></Soma>", "Soma", 0))
    End Sub

    <Fact>
    Public Sub JsonCall_SendsOneStringAndMapsReplyToXml()
        Dim client As New ClientWS With {.strURL = Url}
        Dim reply As XElement = XElement.Parse(client.ProcessaJSON("<Soma><a>ção</a></Soma>", "Soma"))
        Assert.Equal("root", reply.Name.LocalName)
        Assert.Equal("<Soma><a>ção</a></Soma>", reply.Element("Recebido").Value)
        Assert.Equal("http://tempuri.org/Soma", reply.Element("SOAPAction").Value)
    End Sub

    <Fact>
    Public Sub FailedCall_GivesFalhaWithMessageAndServerReply()
        ' "<Soma>" is unclosed, so StandIn fails to parse it and answers 500 with an Erro element.
        Dim falha As XElement = XElement.Parse(New ClientWS With {.strURL = Url}.ProcessaXML("<Soma>", "Soma"))
        Assert.Equal("Falha", falha.Name.LocalName)
        Assert.Contains("500", falha.Element("Erro").Value)
        Assert.StartsWith("<Erro>", falha.Element("XML").Value)
    End Sub

    <Fact>
    Public Sub BlankUrl_GivesFalhaWithoutRequest()
        Dim client As New ClientWS With {.strURL = " "}
        For Each reply As String In {client.ProcessaXML("<Soma/>", "Soma"), client.ProcessaJSON("<Soma/>", "Soma")}
            Assert.Equal("Método não encontrado ou URL não definida.", XElement.Parse(reply).Element("Erro").Value)
        Next
    End Sub

End Class
