' Stand-in for the transaction-publishing web service: an HTTP listener on loopback that answers
' PublishTransaction (SOAP 1.1, document/literal wrapped) from the request it receives.
' Settings: --port N (or PUBLISHING_PORT, default 8733). Any path is served.
' A new transaction (by PropertyId and ParkingTransId, else TicketNumber) gets the next
' TransactionId; publishing the same one again gives the same id; a request that carries a
' TransactionId must name one this service gave out. A request lacking what it needs gets
' IsSuccess false with an ErrorMessage; a body that is not a PublishTransaction call gets a fault.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml.Linq

Module Program
    ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    ReadOnly XsiNs As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
    ReadOnly ServiceNs As XNamespace = "http://tempuri.org/"
    ReadOnly ContractsNs As XNamespace = "http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services.Contracts"
    ReadOnly PublishingNs As XNamespace = ContractsNs.NamespaceName & ".TransactionPublishing"
    Const Action As String = "http://tempuri.org/ITransactionPublishingService/PublishTransaction"

    ' Published transactions: key (property and parking transaction or ticket) -> TransactionId.
    ReadOnly Published As New ConcurrentDictionary(Of String, Long)
    ReadOnly GivenOut As New ConcurrentDictionary(Of Long, String)
    Dim lastId As Long

    Sub Log(msg As String)
        Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {msg}")
    End Sub

    Sub Main(args As String())
        Dim i = Array.IndexOf(args, "--port")
        Dim port = CInt(If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1),
                           If(Environment.GetEnvironmentVariable("PUBLISHING_PORT"), "8733")))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Prefixes.Add($"http://localhost:{port}/")
        listener.Start()
        Log($"Transaction-publishing stand-in listening on 127.0.0.1:{port}")
        Do
            Dim ctx = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub(state) Serve(ctx))
        Loop
    End Sub

    Sub Serve(ctx As HttpListenerContext)
        Dim status = 200
        Dim reply As XElement
        Try
            Dim soapAction = If(ctx.Request.Headers("SOAPAction"), "").Trim(""""c)
            If ctx.Request.HttpMethod <> "POST" Then
                status = 405
                reply = Fault("soap:Client", $"{ctx.Request.HttpMethod} is not served; POST a SOAP 1.1 request.")
            Else
                Dim body As String
                Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    body = r.ReadToEnd()
                End Using
                Dim call_ = XDocument.Parse(body).Root.Element(SoapNs + "Body")?.Elements().FirstOrDefault()
                If call_ Is Nothing OrElse call_.Name <> ServiceNs + "PublishTransaction" OrElse soapAction <> Action Then
                    status = 500
                    reply = Fault("soap:Client", $"Unknown operation (SOAPAction '{soapAction}', element '{call_?.Name}').")
                Else
                    reply = Publish(call_.Element(ServiceNs + "request"))
                End If
            End If
        Catch ex As Exception
            status = 500
            reply = Fault("soap:Client", "The request could not be read: " & ex.Message)
        End Try
        Dim doc As New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
            New XElement(SoapNs + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", SoapNs),
                New XElement(SoapNs + "Body", reply)))
        Dim bytes = Encoding.UTF8.GetBytes(doc.Declaration.ToString() & doc.ToString(SaveOptions.DisableFormatting))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Function IsNil(e As XElement) As Boolean
        Return e Is Nothing OrElse CStr(e.Attribute(XsiNs + "nil")) = "true"
    End Function

    Function Text(parent As XElement, name As String) As String
        Dim e = parent.Element(PublishingNs + name)
        Return If(IsNil(e), Nothing, e.Value)
    End Function

    ' The answer to one PublishTransaction request element.
    Function Publish(request As XElement) As XElement
        If IsNil(request) Then Return Answer("The request is empty.", Nothing)
        Dim propertyId = Text(request, "PropertyId")
        If String.IsNullOrEmpty(propertyId) OrElse CInt(propertyId) <= 0 Then Return Answer("PropertyId is required.", Nothing)
        Dim tx = request.Element(PublishingNs + "Transaction")
        If IsNil(tx) Then Return Answer("Transaction is required.", Nothing)
        Dim parkingTransId = Text(tx, "ParkingTransId")
        Dim ticket = Text(tx, "TicketNumber")
        Dim givenId = Text(tx, "TransactionId")
        Dim key As String
        If Not String.IsNullOrEmpty(parkingTransId) Then
            key = $"{propertyId}|P{parkingTransId}"
        ElseIf Not String.IsNullOrEmpty(ticket) Then
            key = $"{propertyId}|T{ticket}"
        Else
            Return Answer("The transaction needs a ParkingTransId or a TicketNumber.", Nothing)
        End If
        Dim id As Long
        If Not String.IsNullOrEmpty(givenId) Then
            id = CLng(givenId)
            If Not GivenOut.ContainsKey(id) Then Return Answer($"TransactionId {id} was never published.", Nothing)
            Published(key) = id
        Else
            id = Published.GetOrAdd(key, Function(k) Interlocked.Increment(lastId))
            GivenOut.TryAdd(id, key)
        End If
        Log($"PublishTransaction {key} ({If(tx.Element(PublishingNs + "Details")?.Elements().Count(), 0)} details) -> {id}")
        Return Answer(Nothing, id)
    End Function

    Function Answer(errorMessage As String, transactionId As Long?) As XElement
        If errorMessage IsNot Nothing Then Log("PublishTransaction refused: " & errorMessage)
        Return New XElement(ServiceNs + "PublishTransactionResponse",
            New XElement(ServiceNs + "PublishTransactionResult",
                New XAttribute(XNamespace.Xmlns + "i", XsiNs),
                New XElement(ContractsNs + "ErrorMessage", If(errorMessage Is Nothing, CObj(New XAttribute(XsiNs + "nil", "true")), errorMessage)),
                New XElement(ContractsNs + "IsSuccess", If(errorMessage Is Nothing, "true", "false")),
                If(transactionId.HasValue, New XElement(PublishingNs + "TransactionId", transactionId.Value), Nothing)))
    End Function

    Function Fault(code As String, message As String) As XElement
        Log("Fault: " & message)
        Return New XElement(SoapNs + "Fault", New XElement("faultcode", code), New XElement("faultstring", message))
    End Function
End Module
