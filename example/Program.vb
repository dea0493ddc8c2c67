''' <summary>
''' Uses AlnoRa as a COM client does: creates ClientWS late-bound by name and calls it.
''' Arguments: URL, metodo, XML.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim client As Object = CreateObject("AlnoRa.ClientWS")
        client.strURL = args(0)
        Console.WriteLine("SendMessage: " & client.SendMessage(args(2), args(1)))
        Console.WriteLine("ProcessaXMLAction: " & client.ProcessaXMLAction(args(2), args(1), 0))
        Console.WriteLine("ProcessaJSON: " & client.ProcessaJSON(args(2), args(1)))
        Console.WriteLine("GetByteArray: " & client.GetByteArray(args(2)))
    End Sub

End Module
