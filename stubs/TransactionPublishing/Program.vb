Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

''' <summary>
''' Stands in for the transaction-publishing web service (SOAP 1.1, document/literal wrapped) on
''' 127.0.0.1. It answers PublishTransaction from the request it receives: a request with a
''' PropertyId and a transaction carrying its ParkingTransId is published, and the answer's
''' TransactionId is PropertyId * 1000000000 + ParkingTransId (or the transaction's own TransactionId
''' when it has one); a request that lacks one of them is answered IsSuccess false with the reason.
''' Anything that is not a PublishTransaction call gets a SOAP fault.
''' Port: the first argument, else BACKEND_PUBLISHING_PORT, else 8733.
''' </summary>
Module Program

    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
    Private ReadOnly Contracts As XNamespace = "http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services.Contracts"
    Private ReadOnly Publishing As XNamespace = Contracts.NamespaceName & ".TransactionPublishing"
    Private ReadOnly Xsi As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
    Private Const Action As String = "http://tempuri.org/ITransactionPublishingService/PublishTransaction"

    Function Main(args As String()) As Integer
        Dim port = If(args.Length > 0, args(0), If(Environment.GetEnvironmentVariable("BACKEND_PUBLISHING_PORT"), "8733"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"Transaction publishing stand-in listening on http://127.0.0.1:{port}/")
        Do
            Dim ctx = listener.GetContext()
            Try
                Handle(ctx)
            Catch ex As Exception
                Console.WriteLine($"{Now:HH:mm:ss} error: {ex.Message}")
                Try : ctx.Response.Abort() : Catch : End Try
            End Try
        Loop
    End Function

    Private Sub Handle(ctx As HttpListenerContext)
        Dim body As String
        Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
            body = r.ReadToEnd()
        End Using
        Dim soapAction = If(ctx.Request.Headers("SOAPAction"), "").Trim(""""c)
        Console.WriteLine($"{Now:HH:mm:ss} {ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath} SOAPAction={soapAction}")
        Dim call_ As XElement = Nothing
        Try
            call_ = XDocument.Parse(body).Root.Element(Soap + "Body")?.Element(Tempuri + "PublishTransaction")
        Catch ex As Exception
        End Try
        If ctx.Request.HttpMethod <> "POST" OrElse soapAction <> Action OrElse call_ Is Nothing Then
            Reply(ctx, 500, New XElement(Soap + "Fault", New XElement("faultcode", "s:Client"),
                                         New XElement("faultstring", "Only PublishTransaction is served here.")))
            Return
        End If
        Reply(ctx, 200, New XElement(Tempuri + "PublishTransactionResponse", Publish(call_.Element(Tempuri + "request"))))
    End Sub

    ' The PublishTransactionResult of one request.
    Private Function Publish(request As XElement) As XElement
        Dim transaction = request?.Element(Publishing + "Transaction")
        Dim propertyId = Number(request?.Element(Publishing + "PropertyId"))
        Dim parkingTransId = Number(transaction?.Element(Publishing + "ParkingTransId"))
        Dim ownId = Number(transaction?.Element(Publishing + "TransactionId"))
        Dim problem As String = Nothing
        If request Is Nothing OrElse IsNil(request) Then
            problem = "The request is missing."
        ElseIf propertyId Is Nothing Then
            problem = "The request has no PropertyId."
        ElseIf transaction Is Nothing OrElse IsNil(transaction) Then
            problem = "The request has no transaction."
        ElseIf parkingTransId Is Nothing Then
            problem = "The transaction has no ParkingTransId."
        End If
        Dim result As New XElement(Tempuri + "PublishTransactionResult",
            New XAttribute(XNamespace.Xmlns + "i", Xsi.NamespaceName),
            If(problem Is Nothing, New XElement(Contracts + "ErrorMessage", New XAttribute(Xsi + "nil", "true")),
                                   New XElement(Contracts + "ErrorMessage", problem)),
            New XElement(Contracts + "IsSuccess", If(problem Is Nothing, "true", "false")))
        If problem Is Nothing Then
            Dim id = If(ownId, propertyId.Value * 1000000000L + parkingTransId.Value)
            result.Add(New XElement(Publishing + "TransactionId", id))
            Console.WriteLine($"  published ticket {transaction.Element(Publishing + "TicketNumber")?.Value} as {id}")
        Else
            Console.WriteLine($"  refused: {problem}")
        End If
        Return result
    End Function

    Private Function IsNil(e As XElement) As Boolean
        Return CStr(e.Attribute(Xsi + "nil")) = "true"
    End Function

    Private Function Number(e As XElement) As Long?
        Dim v As Long
        If e Is Nothing OrElse IsNil(e) OrElse Not Long.TryParse(e.Value, v) Then Return Nothing
        Return v
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, content As XElement)
        Dim envelope As New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "s", Soap.NamespaceName),
                                                   New XElement(Soap + "Body", content)))
        Dim bytes = Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

End Module
