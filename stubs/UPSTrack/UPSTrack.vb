' Stand-in for the UPS XML tracking service, which can't be reached from this machine. It answers
' the programs' TrackRequests from its own shipments file, Shipments.xml, beside the built program.
Module UPSTrack
    Sub Main()
        Dim shipments As New XmlDocument()
        shipments.Load(Path.Combine(AppContext.BaseDirectory, "Shipments.xml"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:18086/")
        listener.Start()
        Console.WriteLine("UPS tracking stand-in listening on http://localhost:18086/")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
            Dim reply As String
            Try
                reply = Track(shipments, body)
            Catch ex As XmlException
                Console.WriteLine("Not a TrackRequest: " & ex.Message)
                context.Response.StatusCode = 400
                reply = ""
            End Try
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(reply)
            context.Response.ContentType = "text/xml"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' The body is the AccessRequest and then the TrackRequest, each with its own declaration, so
    ''' only the last document is loaded. The credentials are not checked.
    ''' </summary>
    Function Track(shipments As XmlDocument, body As String) As String
        Dim request As New XmlDocument()
        request.LoadXml(body.Substring(body.LastIndexOf("<?xml")))
        Dim number As String = request.SelectSingleNode("/TrackRequest/TrackingNumber").InnerText.Trim()
        For Each shipment As XmlNode In shipments.SelectNodes("/Shipments/Shipment")
            If shipment.SelectSingleNode("Package/TrackingNumber").InnerText = number Then
                Console.WriteLine(number & ": status 1")
                Return "<TrackResponse><Response><ResponseStatusCode>1</ResponseStatusCode><ResponseStatusDescription>Success</ResponseStatusDescription></Response>" &
                    shipment.OuterXml & "</TrackResponse>"
            End If
        Next
        Console.WriteLine(number & ": status 0")
        Return "<TrackResponse><Response><ResponseStatusCode>0</ResponseStatusCode><ResponseStatusDescription>Failure</ResponseStatusDescription>" &
            "<Error><ErrorSeverity>Hard</ErrorSeverity><ErrorDescription>No tracking information available</ErrorDescription></Error></Response></TrackResponse>"
    End Function
End Module
