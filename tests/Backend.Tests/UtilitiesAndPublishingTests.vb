Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports ZenlaFen.ALRIRIX.TransactionPublishingService

''' <summary>
''' G4 jobs J4.36-J4.40: transaction publishing through the SOAP client against
''' stubs/TransactionPublishing, and the UtilsHandler image checks, HTTP/JSON calls, mail and
''' diagnostics against local files, a listener of the test's own and aiosmtpd.
''' </summary>
Public Class UtilitiesAndPublishingTests

    ''' <summary>
    ''' Builds a fresh parking-transaction key from a new GUID: its first eight bytes become an
    ''' Int64, and the mask keeps only the low 48 bits, so the key is never negative and repeated
    ''' runs are unlikely to publish under a key an earlier run used.
    ''' </summary>
    Private Shared Function NewParkingTransId() As Long
        Return BitConverter.ToInt64(Guid.NewGuid().ToByteArray(), 0) And &HFFFFFFFFFFFFL
    End Function

    ''' <summary>A loopback HTTP listener that answers each request through a handler.</summary>
    Private NotInheritable Class TestServer
        Implements IDisposable
        ''' <summary>
        ''' Owned by the server; closing it in Dispose is also what ends the background accept loop.
        ''' </summary>
        Private ReadOnly _listener As New HttpListener()
        Public ReadOnly BaseUrl As String

        ''' <summary>
        ''' Picks a free loopback port, listens on it and serves requests on a background thread
        ''' until disposed; the handler writes each response and the loop closes it.
        ''' </summary>
        Public Sub New(handler As Action(Of HttpListenerContext))
            ' Binding to port 0 lets the operating system choose a free port; the probe is stopped
            ' straight away so HttpListener can take the same port.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            ' HttpListener prefixes must end in a slash; tests append relative paths such as
            ' img/car.png to BaseUrl.
            BaseUrl = $"http://127.0.0.1:{port}/"
            _listener.Prefixes.Add(BaseUrl)
            _listener.Start()
            ' Requests are served one at a time on this one thread, so a slow handler delays the
            ' next request.
            Dim th As New Thread(
                Sub()
                    Try
                        Do
                            ' GetContext blocks until a request arrives; once Dispose closes the
                            ' listener it throws, and the filtered Catch below lets the thread end
                            ' quietly.
                            Dim ctx = _listener.GetContext()
                            Try
                                ' A handler exception is swallowed so that one bad request does
                                ' not stop the server for the rest of the test.
                                handler(ctx)
                            Catch ex As Exception
                                ' The test sees the failure in what comes back.
                            Finally
                                ' Closing here finishes every reply, including those from handlers
                                ' that write bytes without a length, such as the image handler;
                                ' Reply itself never closes the response.
                                ctx.Response.Close()
                            End Try
                        Loop
                    Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                    End Try
                End Sub) With {.IsBackground = True}
            ' A background thread does not keep the test process alive if a server is left
            ' undisposed.
            th.Start()
        End Sub

        ''' <summary>
        ''' Sets status, content type and exact length before writing, so the whole body must be
        ''' written; an empty body gives length 0, as with the 204 and 404 replies.
        ''' </summary>
        Public Shared Sub Reply(ctx As HttpListenerContext, status As Integer, body As String, Optional contentType As String = "application/json")
            ' The length is counted in UTF-8 bytes, not characters: "JOSÉ" is four characters but
            ' five bytes.
            Dim bytes = Encoding.UTF8.GetBytes(body)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = contentType
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>
        ''' Reads the whole request body as UTF-8; disposing the reader also disposes the request
        ''' stream, so this is called at most once per request.
        ''' </summary>
        Public Shared Function Body(ctx As HttpListenerContext) As String
            Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                Return r.ReadToEnd()
            End Using
        End Function

        ''' <summary>
        ''' Closing the listener makes the pending GetContext throw, which ends the serving thread.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Close()
        End Sub
    End Class

    ' ---- J4.36 Publish a transaction (SOAP client) ------------------------------------------------

    ''' <summary>
    ''' Calls the publishing service through the SOAP client inside an AppDomain of its own. On Mono,
    ''' the client's System.Web.Services touches HttpRuntime, which in a domain other than the
    ''' process's first (as the test host's is) swaps in the web configuration system, after which
    ''' ConfigurationManager.AppSettings is empty for every later test of the domain.
    ''' </summary>
    Public Class Publisher
        Inherits MarshalByRefObject

        ''' <summary>
        ''' The client is built when the Publisher is constructed, which happens inside the separate
        ''' domain, so the config file is read there.
        ''' </summary>
        Private ReadOnly _client As TransactionPublishingService = NewClient()

        ''' <summary>
        ''' A client on the URL of the application setting in this project's config. The
        ''' constructor reads it through My.Settings, but Mono's settings provider looks for the
        ''' config file of the entry assembly, which the test host lacks, and so yields the
        ''' built-in default (a caller's program gets the value from its own config). So the test
        ''' reads that setting from the file itself.
        ''' </summary>
        Private Shared Function NewClient() As TransactionPublishingService
            ' This is the config path the domain was created with; WithPublisher passes the test
            ' host's own file, so both domains read the same settings.
            Dim config = Xml.Linq.XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
            ' Single throws when the setting is missing or repeated, so the test stops at
            ' construction rather than calling some other URL.
            Dim setting = config.Descendants("setting").Single(Function(e) e.Attribute("name").Value = "ALRIRIX_TransactionPublishingService_TransactionPublishingService")
            Return New TransactionPublishingService With {.Url = setting.Element("value").Value}
        End Function

        ''' <summary>
        ''' A refusal by the service comes back inside the response; a transport failure throws
        ''' instead, as the async test asserts with a WebException.
        ''' </summary>
        Public Function Publish(request As PublishTransactionRequest) As PublishTransactionResponse
            Return _client.PublishTransaction(request)
        End Function

        ''' <summary>
        ''' Points every later call of this client at another URL for the rest of the Publisher's
        ''' life.
        ''' </summary>
        Public Sub MoveTo(url As String)
            _client.Url = url
        End Sub

        ''' <summary>
        ''' Publishes asynchronously and gives what the completion event carried: the error, the
        ''' user state, and the result or the type of the exception that reading it throws.
        ''' </summary>
        Public Function PublishAsync(request As PublishTransactionRequest, userState As Object) As Object()
            ' With no synchronization context, the generated async pattern raises the completed
            ' event on a thread-pool thread, so completion does not depend on this thread, which
            ' is blocked in the wait below.
            SynchronizationContext.SetSynchronizationContext(Nothing)
            Dim done As New ManualResetEventSlim()
            Dim received As PublishTransactionCompletedEventArgs = Nothing
            ' The handler stores the event arguments before signalling, so they are in place when
            ' the wait below returns.
            Dim handler As PublishTransactionCompletedEventHandler = Sub(s, e)
                                                                         received = e
                                                                         done.Set()
                                                                     End Sub
            ' The handler is attached before the call starts, so a fast completion is not missed,
            ' and it is removed in Finally so repeated calls on one client do not stack handlers.
            AddHandler _client.PublishTransactionCompleted, handler
            Try
                ' Without a user state the one-argument overload is used, so the tests exercise
                ' both overloads.
                If userState Is Nothing Then
                    _client.PublishTransactionAsync(request)
                Else
                    _client.PublishTransactionAsync(request, userState)
                End If
                ' After 20 seconds without completion this returns Nothing, and a caller that
                ' indexes the result then fails.
                If Not done.Wait(20000) Then Return Nothing
                Dim result As Object
                Try
                    ' When Error is set, reading Result throws; the exception's type name is kept
                    ' instead, e.g. TargetInvocationException for the unreachable port while Error
                    ' holds the WebException.
                    result = received.Result
                Catch ex As Exception
                    result = ex.GetType().FullName
                End Try
                ' Index 0 holds the error, 1 the user state, and 2 the result or the exception
                ' type name; the values return across the domain boundary to the caller.
                Return {received.Error, received.UserState, result}
            Finally
                RemoveHandler _client.PublishTransactionCompleted, handler
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Runs work against a Publisher living in a throwaway AppDomain and unloads that domain
    ''' afterwards, so whatever the SOAP client changes in configuration stays out of the test
    ''' host's domain.
    ''' </summary>
    Private Shared Sub WithPublisher(work As Action(Of Publisher))
        ' The same base directory lets the new domain load the test assemblies, and the same
        ' config file lets NewClient find the service URL setting.
        Dim setup As New AppDomainSetup With {
            .ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
            .ConfigurationFile = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile}
        Dim domain = AppDomain.CreateDomain("publishing-" & NewTag(), Nothing, setup)
        Try
            ' Because Publisher inherits MarshalByRefObject, CreateInstanceAndUnwrap builds it in
            ' the new domain and gives back a proxy, so every call on client runs there.
            work(CType(domain.CreateInstanceAndUnwrap(GetType(Publisher).Assembly.FullName, GetType(Publisher).FullName), Publisher))
        Finally
            ' Unloading in Finally discards the domain even when work throws, for example on a
            ' failed assertion.
            AppDomain.Unload(domain)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the Specified flag of every value-type member; the XML serializer leaves out a member
    ''' whose flag is False, and this is how the tests make a field absent. Ticket defaults to
    ''' Nothing.
    ''' </summary>
    Private Shared Function NewRequest(parkingTransId As Long, Optional ticket As String = Nothing) As PublishTransactionRequest
        Return New PublishTransactionRequest With {
            .PropertyId = 1, .PropertyIdSpecified = True,
            .Transaction = New TransactionContract With {
                .ParkingTransId = parkingTransId, .ParkingTransIdSpecified = True,
                .TicketNumber = ticket, .License = "ABC123",
                .ArrivalDateTime = New DateTime(2026, 5, 1, 8, 30, 0), .ArrivalDateTimeSpecified = True,
                .Rate = New RateContract With {.ExternalRateId = 4, .ExternalRateIdSpecified = True, .Name = "Daily"},
                .Details = {New TransactionDetailContract With {.Amount = 12.5D, .AmountSpecified = True, .DetailType = DetailTypeEnum.ParkingFee, .DetailTypeSpecified = True},
                            New TransactionDetailContract With {.Amount = 1.25D, .AmountSpecified = True, .DetailType = DetailTypeEnum.Tax1Amount, .DetailTypeSpecified = True}}}}
    End Function

    ''' <summary>
    ''' Publishing is keyed: the same ParkingTransId, or the same ticket when no ParkingTransId is
    ''' sent, gets the same TransactionId back, and a different key gets a different one.
    ''' </summary>
    <Fact>
    Public Sub J4_36_PublishTransaction_GivesANewId_TheSameIdWhenRepublished_AndKeepsAGivenId()
        WithPublisher(
            Sub(client)
                Dim pt = NewParkingTransId()
                Dim first = client.Publish(NewRequest(pt))
                Assert.True(first.IsSuccess)
                Assert.Null(first.ErrorMessage)
                Assert.True(first.TransactionIdSpecified)
                Assert.True(first.TransactionId > 0)

                ' Republishing an identical request must return the id from the first call rather
                ' than a new one.
                Assert.Equal(first.TransactionId, client.Publish(NewRequest(pt)).TransactionId)
                Dim other = client.Publish(NewRequest(NewParkingTransId()))
                Assert.True(other.IsSuccess)
                Assert.NotEqual(first.TransactionId, other.TransactionId)

                ' A request with no parking transaction is keyed by its ticket number.
                Dim byTicket = NewRequest(0, "T" & NewTag())
                ' Clearing the flag drops ParkingTransId (0 here) from the message, which leaves
                ' the ticket number as the only key.
                byTicket.Transaction.ParkingTransIdSpecified = False
                Dim ticketAnswer = client.Publish(byTicket)
                Assert.True(ticketAnswer.IsSuccess)
                Assert.Equal(ticketAnswer.TransactionId, client.Publish(byTicket).TransactionId)
                ' The ticket-keyed record must not collide with the one keyed by a parking
                ' transaction.
                Assert.NotEqual(first.TransactionId, ticketAnswer.TransactionId)

                ' A request that names a published TransactionId keeps it.
                Dim again = NewRequest(NewParkingTransId())
                ' A fresh parking key would normally get a new id, but the explicit TransactionId
                ' wins and is returned unchanged.
                again.Transaction.TransactionId = first.TransactionId
                again.Transaction.TransactionIdSpecified = True
                Assert.Equal(first.TransactionId, client.Publish(again).TransactionId)
            End Sub)
    End Sub

    ''' <summary>
    ''' Each missing piece is reported with its own message and IsSuccess False, rather than as a
    ''' SOAP fault.
    ''' </summary>
    <Fact>
    Public Sub PublishTransaction_LackingWhatTheServiceNeeds_AnswersIsSuccessFalseWithTheReason()
        WithPublisher(
            Sub(client)
                ' PropertyId without its Specified flag is not sent at all.
                Dim noProperty = NewRequest(NewParkingTransId())
                noProperty.PropertyIdSpecified = False
                Dim answer = client.Publish(noProperty)
                Assert.False(answer.IsSuccess)
                Assert.Equal("PropertyId is required.", answer.ErrorMessage)
                ' A refused request carries no TransactionId at all, not even a zero.
                Assert.False(answer.TransactionIdSpecified)

                Dim noTransaction = NewRequest(0)
                ' With Transaction set to Nothing, the message carries only the property.
                noTransaction.Transaction = Nothing
                Assert.Equal("Transaction is required.", client.Publish(noTransaction).ErrorMessage)

                Dim unflagged = NewRequest(NewParkingTransId())
                ' The ticket is Nothing by default, so clearing this flag leaves neither key in
                ' the message.
                unflagged.Transaction.ParkingTransIdSpecified = False
                Assert.Equal("The transaction needs a ParkingTransId or a TicketNumber.", client.Publish(unflagged).ErrorMessage)

                Dim unknown = NewRequest(NewParkingTransId())
                ' Ids issued by the service are asserted positive in the first test, so -5 stands
                ' for an id that was never issued.
                unknown.Transaction.TransactionId = -5
                unknown.Transaction.TransactionIdSpecified = True
                answer = client.Publish(unknown)
                Assert.False(answer.IsSuccess)
                Assert.Equal("TransactionId -5 was never published.", answer.ErrorMessage)
            End Sub)
    End Sub

    ''' <summary>
    ''' Checks the event-based async path in both outcomes: success with the user state echoed back,
    ''' and failure where the error arrives in the event.
    ''' </summary>
    <Fact>
    Public Sub PublishTransactionAsync_RaisesCompletedWithTheResult_OrWithTheErrorThatResultThrows()
        WithPublisher(
            Sub(client)
                Dim pt = NewParkingTransId()
                ' A synchronous publish first gives the id that the async call must repeat for the
                ' same key.
                Dim expected = client.Publish(NewRequest(pt)).TransactionId
                Dim outcome = client.PublishAsync(NewRequest(pt), "first")
                ' On success Error is Nothing and the user state comes back as given.
                Assert.Null(outcome(0))
                Assert.Equal("first", outcome(1))
                Dim result = Assert.IsType(Of PublishTransactionResponse)(outcome(2))
                Assert.True(result.IsSuccess)
                Assert.Equal(expected, result.TransactionId)

                ' Nothing listens on port 9: the failure arrives in the event, reading Result throws,
                ' and the synchronous call throws it.
                client.MoveTo("http://127.0.0.1:9/TransactionPublishingService")
                ' Passing Nothing selects the overload without a user state, so index 1 is not
                ' checked here.
                outcome = client.PublishAsync(NewRequest(pt), Nothing)
                Assert.IsType(Of WebException)(outcome(0))
                ' Reading Result on a failed completion throws TargetInvocationException, so index
                ' 2 holds that type's name rather than a response.
                Assert.Equal(GetType(Reflection.TargetInvocationException).FullName, outcome(2))
                Assert.Throws(Of WebException)(Function() client.Publish(NewRequest(pt)))
            End Sub)
    End Sub

    ' ---- J4.37 Image exists ----------------------------------------------------------------------

    <Fact>
    Public Sub J4_37_ImageExists_FindsAFileTheTestMade_AndNotAMissingOne()
        ' A directory of the test's own, removed with its contents in Finally.
        Dim dir = Path.Combine(Path.GetTempPath(), "g4b-img-" & NewTag())
        Directory.CreateDirectory(dir)
        Try
            Dim img = Path.Combine(dir, "car.jpg")
            ' Only the file's presence matters to these checks; its few bytes are never read.
            File.WriteAllBytes(img, {&HFF, &HD8, &HFF, &HE0})
            Assert.True(UtilsHandler.ImageExists(img))
            ' A sibling path that was never written must report False.
            Assert.False(UtilsHandler.ImageExists(Path.Combine(dir, "other.jpg")))
            ' An empty path skips the check.
            Assert.True(UtilsHandler.ImageExists(""))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ImageExists2_IsTrueOnlyFor200FromTheServer()
        ' Bytes served as the image body; the checks depend only on the status code.
        Dim image = {CByte(&H89), CByte(&H50), CByte(&H4E), CByte(&H47)}
        Using server As New TestServer(
            Sub(ctx)
                ' Three paths: car.png answers 200 with a body, empty.png answers 204, and
                ' anything else answers 404.
                If ctx.Request.Url.AbsolutePath = "/img/car.png" Then
                    ctx.Response.ContentType = "image/png"
                    ctx.Response.OutputStream.Write(image, 0, image.Length)
                ElseIf ctx.Request.Url.AbsolutePath = "/img/empty.png" Then
                    ' A 204 is still a success status, yet ImageExists2 must answer False, so only
                    ' 200 counts.
                    TestServer.Reply(ctx, 204, "")
                Else
                    TestServer.Reply(ctx, 404, "")
                End If
            End Sub)
            ' Each response is released, so checks in a row are not held up by the open ones.
            For i = 1 To 3
                Assert.True(UtilsHandler.ImageExists2(server.BaseUrl & "img/car.png"))
            Next
            Assert.False(UtilsHandler.ImageExists2(server.BaseUrl & "img/none.png"))
            Assert.False(UtilsHandler.ImageExists2(server.BaseUrl & "img/empty.png"))
            ' An empty URL gives False here, whereas ImageExists treats an empty path as True.
            Assert.False(UtilsHandler.ImageExists2(""))
        End Using
    End Sub

    ' ---- J4.38 HTTP/REST JSON calls --------------------------------------------------------------

    Public Class Valet
        ''' <summary>
        ''' The property names match the JSON keys the test server writes back, so the reply
        ''' deserializes into this type.
        ''' </summary>
        Public Property Name As String
        Public Property Tickets As Integer
        Public Property Note As String
    End Class

    <Fact>
    Public Sub J4_38_CallRestJsonService_SendsTheObjectAsJson_WithBasicAuth_AndReadsTheAnswer()
        Dim seen As String = Nothing
        Using server As New TestServer(
            Sub(ctx)
                ' The server decodes the body, then answers with the name upper-cased, Tickets
                ' plus one and the HTTP method in Note, so the reply proves the round trip.
                Dim sent = New Web.Script.Serialization.JavaScriptSerializer().Deserialize(Of Valet)(TestServer.Body(ctx))
                ' Written on the server thread; it is read only after CallRestJsonService has
                ' returned, once the reply has come back.
                seen = $"{ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath} {ctx.Request.ContentType} {ctx.Request.Headers("Authorization")}"
                TestServer.Reply(ctx, 200, $"{{""Name"":""{sent.Name.ToUpper()}"",""Tickets"":{sent.Tickets + 1},""Note"":""{ctx.Request.HttpMethod}""}}")
            End Sub)
            Dim t = NewTag()
            ' Example: Tickets 4 comes back as 5, and the name "ann " plus the tag comes back
            ' upper-cased.
            Dim back = UtilsHandler.CallRestJsonService(Of Valet)(server.BaseUrl & "valets/7", New Valet With {.Name = "ann " & t, .Tickets = 4}, "POST", "api", "s3cret")
            Assert.Equal("ANN " & t.ToUpper(), back.Name)
            Assert.Equal(5, back.Tickets)
            Assert.Equal("POST", back.Note)
            ' The Basic header is the Base64 of "api:s3cret" in ASCII, and the body is declared as
            ' UTF-8 JSON.
            Assert.Equal("POST /valets/7 application/json; charset=utf-8 Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("api:s3cret")), seen)
            ' Text outside ASCII arrives as it was written.
            Assert.Equal("JOSÉ", UtilsHandler.CallRestJsonService(Of Valet)(server.BaseUrl & "valets/7", New Valet With {.Name = "josé"}, "POST").Name)

            ' The default method is PUT; each response is released, so further calls to the same
            ' host are not held up by the open ones.
            For i = 1 To 3
                ' With no method or credentials given, the call goes out as PUT.
                Assert.Equal("PUT", UtilsHandler.CallRestJsonService(Of Valet)(server.BaseUrl & "valets/7", New Valet With {.Name = "bo"}).Note)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CallRestJsonService_GivesNothingOnAnErrorStatus()
        ' Even a valid JSON body is ignored when the status is 500.
        Using server As New TestServer(Sub(ctx) TestServer.Reply(ctx, 500, "{""Name"":""x""}"))
            Assert.Null(UtilsHandler.CallRestJsonService(Of Valet)(server.BaseUrl & "valets", New Valet With {.Name = "x"}))
            ' For a value type the result is its default, here 0; a GET is sent with Nothing as
            ' the object.
            Assert.Equal(0, UtilsHandler.CallRestJsonService(Of Integer)(server.BaseUrl & "count", Nothing, "GET"))
        End Using
    End Sub

    <Fact>
    Public Sub ProcessRequest_SendsTheUrlAsTheBody_AndGivesTheAnswer_OrTheErrorText()
        Using server As New TestServer(
            Sub(ctx)
                If ctx.Request.Url.AbsolutePath = "/missing" Then
                    TestServer.Reply(ctx, 404, "")
                Else
                    ' The answer echoes the method, the body and the content type as a JSON array,
                    ' so one comparison checks all three.
                    TestServer.Reply(ctx, 200, $"[""{ctx.Request.HttpMethod}"",""{TestServer.Body(ctx)}"",""{ctx.Request.ContentType}""]")
                End If
            End Sub)
            Dim url = server.BaseUrl & "arrivals?date=2026-05-01"
            ' The URL, query string included, contains no quote characters, so it sits inside the
            ' echoed JSON string as it is; the content type comes through as "application/json;".
            Assert.Equal($"[""POST"",""{url}"",""application/json;""]", UtilsHandler.ProcessRequest(url))
            Dim failed = UtilsHandler.ProcessRequest(server.BaseUrl & "missing")
            ' On failure the text starts with the exception's type name and includes the status
            ' code.
            Assert.StartsWith("System.Net.WebException", failed)
            Assert.Contains("404", failed)
        End Using
    End Sub

    ' ---- J4.39 SMTP mail -------------------------------------------------------------------------

    Private Shared Function WaitForMail(marker As String) As String
        ' The test SMTP server writes each message it receives to this log. The loop polls up to
        ' 100 times at 100 ms, about ten seconds, and returns the whole log even when the marker
        ' never appears, so the caller's asserts fail on real text.
        Dim log = ConfigHandler.GetConfigValue("SmtpLogForTests", "/tmp/backend-smtp.log")
        Dim text = ""
        For i = 1 To 100
            text = If(File.Exists(log), File.ReadAllText(log), "")
            If text.Contains(marker) Then Exit For
            Thread.Sleep(100)
        Next
        Return text
    End Function

    ''' <summary>
    ''' Read once per process from the test config; the port is kept as text because SendEmail takes
    ''' it as a string, which lets the BadPort case pass "smtp".
    ''' </summary>
    Private Shared ReadOnly SmtpServer As String = ConfigHandler.GetConfigValue("SMTPServer", "127.0.0.1")
    Private Shared ReadOnly SmtpPort As String = ConfigHandler.GetConfigValue("SMTPPort", "2525")

    <Fact>
    Public Sub J4_39_SendEmail_DeliversToEveryAddress_WithTheAttachment()
        Dim t = NewTag()
        Dim attachment = Path.Combine(Path.GetTempPath(), $"report-{t}.txt")
        File.WriteAllText(attachment, "cashier totals " & t)
        Try
            ' Recipients and attachments are separate, semicolon-separated lists; the trailing
            ' semicolons show that empty entries are tolerated.
            UtilsHandler.SendEmail($"ann.{t}@mail.example; bo.{t}@mail.example;", attachment & ";", "Report " & t,
                                   "valet@mail.example", "Body of " & t, SmtpServer, "", "", SmtpPort)
            Dim text = WaitForMail("Subject: Report " & t)
            Assert.Contains("Subject: Report " & t, text)
            ' Cutting from this subject to the log's end marker keeps the body and attachment
            ' checks on this message alone; the addresses are checked against the full log.
            Dim message = text.Substring(text.IndexOf("Subject: Report " & t))
            message = message.Substring(0, message.IndexOf("------------ END MESSAGE ------------"))
            Assert.Contains($"ann.{t}@mail.example", text)
            Assert.Contains($"bo.{t}@mail.example", text)
            Assert.Contains("Body of " & t, message)
            Assert.Contains($"report-{t}.txt", message)
            ' The attachment travels Base64-encoded, so its UTF-8 content is searched for in that
            ' form.
            Assert.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("cashier totals " & t)), message)
        Finally
            File.Delete(attachment)
        End Try
    End Sub

    <Fact>
    Public Sub SendEmail_SwallowsEveryFailure_AndSendsNothingWithoutAServer()
        Dim t = NewTag()
        ' No server: the message is built and dropped.
        UtilsHandler.SendEmail($"a.{t}@mail.example", "", "NoServer " & t, "valet@mail.example", "x", "", "", "", SmtpPort)
        ' A login turns SSL on, which this server does not offer.
        UtilsHandler.SendEmail($"a.{t}@mail.example", "", "WithLogin " & t, "valet@mail.example", "x", SmtpServer, "user", "pwd", SmtpPort)
        ' A missing attachment, a bad sender, a port that is not a number.
        UtilsHandler.SendEmail($"a.{t}@mail.example", "/no/such/file.txt", "NoFile " & t, "valet@mail.example", "x", SmtpServer, "", "", SmtpPort)
        UtilsHandler.SendEmail($"a.{t}@mail.example", "", "BadFrom " & t, "not an address", "x", SmtpServer, "", "", SmtpPort)
        UtilsHandler.SendEmail($"a.{t}@mail.example", "", "BadPort " & t, "valet@mail.example", "x", SmtpServer, "", "", "smtp")
        ' Each call above has returned; a later mail that arrives shows that none of them was sent.
        UtilsHandler.SendEmail($"a.{t}@mail.example", "", "Marker " & t, "valet@mail.example", "x", SmtpServer, "", "", SmtpPort)
        ' The marker mail is sent last, so once it shows up in the log, a mail from any earlier
        ' call would have been logged too.
        Dim text = WaitForMail("Subject: Marker " & t)
        Assert.Contains("Subject: Marker " & t, text)
        For Each title In {"NoServer", "WithLogin", "NoFile", "BadFrom", "BadPort"}
            Assert.DoesNotContain($"{title} {t}", text)
        Next
    End Sub

    ' ---- J4.40 Diagnostics -----------------------------------------------------------------------

    <Fact>
    Public Sub J4_40_CommandAsSql_WritesTheCallWithEveryParameter_AndMemoryIsReported()
        ' Covers every parameter direction: plain inputs, an output, an input-output with a value
        ' and a return value.
        Using cmd As New SqlCommand("prk.AddUpdateOrDeleteArea") With {.CommandType = CommandType.StoredProcedure}
            cmd.Parameters.Add("@AreaID", SqlDbType.Int).Value = 42
            cmd.Parameters.Add("@AreaName", SqlDbType.NVarChar).Value = "Level 2"
            cmd.Parameters.Add("@IsActive", SqlDbType.Bit).Value = True
            cmd.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
            Dim io = cmd.Parameters.Add("@Identity", SqlDbType.BigInt)
            io.Direction = ParameterDirection.InputOutput
            io.Value = 7L
            cmd.Parameters.Add("@Return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue

            ' The return value is declared first; each output is declared with its type and
            ' starting value (null when unset, 7 for the input-output). After the first argument
            ' each one gets a ", " prefix, and the return value is left out of the exec list. Text
            ' and bits appear raw here, as Level 2 and True, unlike ParameterValueForSQL.
            Assert.Equal(String.Join(Environment.NewLine, {
                "declare @return_value int;",
                "declare @RowCount" & vbTab & "Int" & vbTab & "= null;",
                "declare @Identity" & vbTab & "BigInt" & vbTab & "= 7;",
                "exec [prk.AddUpdateOrDeleteArea]",
                vbTab & "@AreaID = 42",
                vbTab & ", @AreaName = Level 2",
                vbTab & ", @IsActive = True",
                vbTab & ", @RowCount = @RowCount output",
                vbTab & ", @Identity = @Identity output",
                ";",
                "select 'Return Value' = convert(varchar, @return_value);",
                "select '@RowCount' = convert(varchar, @RowCount);",
                "select '@Identity' = convert(varchar, @Identity);", ""}), UtilsHandler.CommandAsSql(cmd))
        End Using
        ' For a command that is not a stored procedure, only its text and a newline are written,
        ' and the parameter is ignored.
        Using text As New SqlCommand("select 1 where 2 = @x")
            text.Parameters.AddWithValue("@x", 2)
            Assert.Equal("select 1 where 2 = @x" & Environment.NewLine, UtilsHandler.CommandAsSql(text))
        End Using
        ' Only a positive figure is asserted, since the exact amount varies from run to run.
        Assert.True(UtilsHandler.GetCurrentMemory() > 0)
    End Sub

    <Fact>
    Public Sub ParameterValueForSQL_QuotesText_WritesBitsAsOneOrZero_AndNumbersPlain()
        ' A quote inside text is doubled and the whole value is quoted; a bit writes 1 for True
        ' and 0 for DBNull, and a decimal is written as a plain number.
        Assert.Equal("'O''Brien'", UtilsHandler.ParameterValueForSQL(New SqlParameter("@n", SqlDbType.NVarChar) With {.Value = "O'Brien"}))
        Assert.Equal("1", UtilsHandler.ParameterValueForSQL(New SqlParameter("@b", SqlDbType.Bit) With {.Value = True}))
        Assert.Equal("0", UtilsHandler.ParameterValueForSQL(New SqlParameter("@b", SqlDbType.Bit) With {.Value = DBNull.Value}))
        Assert.Equal("12.5", UtilsHandler.ParameterValueForSQL(New SqlParameter("@d", SqlDbType.Decimal) With {.Value = 12.5D}))
    End Sub

End Class
