' Shared helpers for a desktop client. They tidy file and URL paths, check whether an image file
' or URL exists and load it as a small WPF bitmap, and read text from web endpoints. They also
' send SMTP mail, call JSON REST services, read the current time from SQL Server and render a
' SqlCommand as a runnable script. Every method is Shared and stateless apart from the shared
' logger. SendEmail also sets a certificate validation callback on ServicePointManager, which
' lasts for the whole process. Most methods swallow exceptions and return an empty value: an empty
' string, False, Nothing or a default DateTime.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.Win32

Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.Web.Script.Serialization
Imports System.Windows.Media.Imaging
Imports Newtonsoft.Json

Public Class UtilsHandler

    ''' <summary>
    ''' One logger instance is shared by every method and every thread that calls into this class.
    ''' </summary>
    Private Shared _log As LogHandler = New LogHandler("BRAMEVEX")

    ''' <summary>
    ''' Requires a non-empty path, because Substring(0, 1) throws on an empty string. For example,
    ''' "\\srv\\share\a.png" collapses to "\srv\share\a.png", and the leading backslash is then
    ''' doubled back to the UNC form "\\srv\share\a.png".
    ''' </summary>
    Public Shared Function RemoveDoubleWhack(ByVal path As String) As String
        Dim xPath As String = path.Replace("\\\", "\")
        xPath = xPath.Replace("\\", "\")
        If xPath.Substring(0, 1).Equals("\") Then
            xPath = String.Format("\{0}", xPath)
        End If

        If path.StartsWith("http") Then
            xPath = xPath.Replace("\", "/")
        End If

        Return xPath
    End Function

    ''' <summary>
    ''' Returns a nonzero Integer on success, and VB converts that to True where callers use it in
    ''' an If.
    ''' </summary>
    Private Declare Function InternetCheckConnection Lib "wininet.dll" Alias "InternetCheckConnectionA" (ByVal lpszUrl As String, ByVal dwFlags As Integer, ByVal dwReserved As Integer) As Integer

    Public Shared Function ImageExists(ByVal ImageFilePath As String) As Boolean
        Dim blnExists As Boolean = True
        Dim objRes As HttpWebResponse
        Try
            ' Any path without "http" in it is checked on the local file system with Dir, which
            ' returns an empty string when nothing matches.
            If Not ImageFilePath.Contains("http") Then
                If Len(ImageFilePath) > 0 Then
                    If Len(Dir(ImageFilePath)) > 0 Then
                        blnExists = True
                    Else
                        blnExists = False
                    End If
                End If
            Else
                Try
                    ' A reachability check runs first, and only then does a real request confirm
                    ' the resource. GetResponse throws on error statuses such as 404, and the
                    ' Catch below turns that into False.
                    If InternetCheckConnection(ImageFilePath, 1, 0) Then
                        Dim objwebreq As HttpWebRequest = DirectCast(WebRequest.Create(ImageFilePath), HttpWebRequest)
                        objRes = DirectCast(objwebreq.GetResponse(), HttpWebResponse)
                        blnExists = True
                    Else
                        blnExists = False
                    End If
                Catch ex As System.Exception
                    blnExists = False
                Finally
                    ' The response is always closed here so the HTTP connection goes back to the
                    ' pool, whatever the outcome.
                    If objRes IsNot Nothing Then
                        objRes.Close()
                    End If
                    objRes = Nothing
                End Try
            End If
        Catch ex As System.Exception
            blnExists = False
        End Try

        Return blnExists
    End Function

    ''' <summary>
    ''' Returns the whole response body, or an empty string when the host is unreachable or any step
    ''' fails, because every exception is swallowed.
    ''' </summary>
    Public Shared Function GetArrivalClientListFromUrl(ByVal Url As String) As String
        Dim strText As String = String.Empty
        Dim objRes As HttpWebResponse
        Try
            Try
                If InternetCheckConnection(Url, 1, 0) Then
                    Dim objwebreq As HttpWebRequest = DirectCast(WebRequest.Create(Url), HttpWebRequest)
                    objRes = DirectCast(objwebreq.GetResponse(), HttpWebResponse)
                End If
            Catch ex As System.Exception

            Finally
                ' The body is read in Finally, so it is read only when GetResponse produced a
                ' response. The reader uses the system ANSI code page unless a byte order mark
                ' says otherwise.
                If objRes IsNot Nothing Then
                    Dim sr As StreamReader = New StreamReader(objRes.GetResponseStream, System.Text.Encoding.[Default], True)
                    ' ReadToEnd consumes everything on the first pass, so Peek then returns -1 and
                    ' the loop body runs at most once.
                    Do While sr.Peek() >= 0
                        strText = sr.ReadToEnd()
                    Loop
                    sr = Nothing
                    objRes.Close()
                End If
                objRes = Nothing
            End Try
        Catch ex As System.Exception

        End Try
        Return strText
    End Function

    ''' <summary>
    ''' Returns Nothing when the image cannot be found or fails to load. A height or width of zero
    ''' or less is not applied. In WPF, setting only one of them keeps the aspect ratio, while the
    ''' 80 by 80 defaults scale the image to exactly that size.
    ''' </summary>
    Public Shared Function GetSmallBitmapImage(ByVal Path As String, Optional ByVal DecodePixelHeight As Integer = 80, Optional ByVal DecodePixelWidth As Integer = 80) As BitmapImage

        Dim bitmap As BitmapImage = New BitmapImage
        Try
            If ImageExists(Path) Then
                bitmap.BeginInit()
                If DecodePixelHeight > 0 Then
                    bitmap.DecodePixelHeight = DecodePixelHeight
                End If
                If DecodePixelWidth > 0 Then
                    bitmap.DecodePixelWidth = DecodePixelWidth
                End If
                ' The cleaned path must be absolute. A relative path makes the Uri constructor
                ' throw, and the Catch then returns Nothing.
                bitmap.UriSource = New Uri(RemoveDoubleWhack(Path))
                bitmap.EndInit()
            Else
                bitmap = Nothing
            End If

        Catch ex As System.Exception
            Return Nothing
        End Try

        Return bitmap
    End Function

    Public Shared Function GetCurrentMemory() As Long

        Dim proc As Process = Process.GetCurrentProcess()
        ' Reports private bytes, which is memory committed to this process alone, not the working
        ' set.
        Return proc.PrivateMemorySize64

    End Function

    ''' <summary>
    ''' Addresses and attachment paths are both semicolon-separated lists, and empty entries are
    ''' skipped. An empty Server builds the message but sends nothing. The port string is converted
    ''' implicitly to Integer. Every failure, including a bad address or a missing attachment file,
    ''' is swallowed without logging.
    ''' </summary>
    Public Shared Sub SendEmail(ByVal _EmailAddresses As String, ByVal strAttachments As String, ByVal Title As String, ByVal From As String, ByVal Body As String, ByVal Server As String, ByVal Login As String, ByVal Password As String, ByVal port As String)
        Dim message As MailMessage = New MailMessage()
        Try
            With message
                .From = New MailAddress(From)

                Dim s As String
                Dim listAddresses() As String = _EmailAddresses.Split(";")

                For Each s In listAddresses
                    If s <> "" Then
                        .To.Add(s.Trim(" "))
                    End If
                Next

                .Subject = Title
                .Body = Body

                If Not strAttachments.Equals(String.Empty) Then
                    Dim Files As String
                    Dim arrayFiles() As String = strAttachments.Split(";")
                    For Each Files In arrayFiles
                        If Files <> "" Then
                            .Attachments.Add(New Attachment(Files))
                        End If
                    Next
                End If
            End With

            Select Case Server
                Case ""
                Case Else
                    ' ServicePointManager is process-wide, so this callback also governs every
                    ' later HTTPS and SMTP-over-SSL connection in the process.
                    ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf AcceptAllCertifications)

                    Dim SmtpMail As New SmtpClient()
                    ' A login switches to explicit credentials with SSL. Without one, the Windows
                    ' identity is used (Mono has none and sends without credentials) and SSL is off.
                    If Not String.IsNullOrEmpty(Login) Then
                        ' This line is logged before Send runs, so it appears even when sending
                        ' fails.
                        _log.Info("Email sent  UseDefaultCredentials = False ")
                        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf AcceptAllCertifications)
                        SmtpMail.UseDefaultCredentials = False
                        SmtpMail.Credentials = New System.Net.NetworkCredential(Login, Password)
                        SmtpMail.Host = Server
                        SmtpMail.Port = port
                        SmtpMail.EnableSsl = True
                        SmtpMail.Send(message)
                    Else
                        _log.Info("Email sent  UseDefaultCredentials = True ")
                        If Type.GetType("Mono.Runtime") Is Nothing Then SmtpMail.UseDefaultCredentials = True
                        SmtpMail.Host = Server
                        SmtpMail.Port = port
                        SmtpMail.EnableSsl = False
                        SmtpMail.Send(message)
                    End If
            End Select
        Catch ex As System.Exception
        Finally

            ' Disposing the message also disposes its attachments, which releases the open
            ' attachment files.
            message.Dispose()

        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when validation reported no policy errors, so certificates are still
    ''' judged by the normal chain and name checks.
    ''' </summary>
    Public Shared Function AcceptAllCertifications(ByVal sender As Object, ByVal certification As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Reads the database server's time, adjusted by the SQL function, from the first cell of the
    ''' first row. It returns DateTime.MinValue when the query fails or returns no rows. When conn
    ''' is Nothing, the command goes to ConnectionHelper without a connection.
    ''' </summary>
    Public Shared Function Now(Optional conn As SqlConnection = Nothing) As DateTime

        Dim cmd As SqlCommand
        Dim _ds As DataSet = Nothing
        Dim serverNow As New DateTime()

        Try
            cmd = New SqlCommand("select dbo.fn_GetDateTimeOffSetHours(getdate())")
            cmd.CommandType = CommandType.Text
            cmd.Parameters.Clear()

            If conn IsNot Nothing Then
                cmd.Connection = conn
            End If

            _ds = ConnectionHelper.GetDataSetFromCommand(cmd)

            If _ds IsNot Nothing AndAlso _ds.Tables.Count > 0 AndAlso _ds.Tables(0).Rows.Count > 0 Then
                serverNow = CDate(_ds.Tables(0).Rows(0)(0))
            End If
        Catch ex As Exception
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing

            If _ds IsNot Nothing Then
                _ds.Dispose()
                _ds = Nothing
            End If
        End Try

        ' Assigning to the function name sets the return value.
        Now = serverNow
    End Function

    ''' <summary>
    ''' Sends requestBodyObject as JSON and deserializes the reply into T, with PUT as the default
    ''' method. A Nothing body sends no content. On any failure, including a non-success status that
    ''' makes GetResponse throw, it logs the error and returns Nothing, which converts to T's
    ''' default value.
    ''' </summary>
    Public Shared Function CallRestJsonService(Of T)(
                uri As String,
                requestBodyObject As Object,
                Optional method As String = "PUT",
                Optional username As String = "",
                Optional password As String = "") As T
        'define local variables
        Dim currentJsonSerializer = Nothing
        Dim tempBuffer = Nothing
        Dim requestBodyAsJson = Nothing
        Dim requestWriter = Nothing
        Dim responseContent = Nothing

        Dim returnObject = Nothing


        Try

            '---1. Prepare the JSON serilalizer object
            currentJsonSerializer = New JavaScriptSerializer()
            ' The limit is 100 MB (100 × 1024 × 1024), so large replies are not rejected by the
            ' serializer's much smaller default limit.
            currentJsonSerializer.MaxJsonLength = 104857600

            '--2. Prepare the HTTP Web Request object
            Dim currentHttpWebRequest As HttpWebRequest = CType(WebRequest.Create(uri), HttpWebRequest)
            currentHttpWebRequest.Method = method
            currentHttpWebRequest.Accept = "application/json"
            currentHttpWebRequest.ContentType = "application/json; charset=utf-8"


            If Not String.IsNullOrEmpty(username) Then
                Dim requestUserPass = Convert.ToString(username & Convert.ToString(":")) & password
                ' ASCIIEncoding.Default is Encoding.Default, the system ANSI code page. For
                ' example, user "a" with password "b" encodes "a:b" as "YTpi".
                currentHttpWebRequest.Headers("Authorization") = "Basic " & Convert.ToBase64String(System.Text.ASCIIEncoding.Default.GetBytes(requestUserPass))
            End If


            '3. Serialize the request ojbect to JSON, if any
            If requestBodyObject IsNot Nothing Then

                tempBuffer = New System.Text.StringBuilder
                currentJsonSerializer.Serialize(requestBodyObject, tempBuffer)

                requestBodyAsJson = tempBuffer.ToString

                _log.Info("CallRestJsonService : requestBody = {0}", requestBodyAsJson)

                ' The body is UTF-8, as the content type says, without a byte order mark, so
                ' ContentLength is its byte count.
                currentHttpWebRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(requestBodyAsJson)

                requestWriter = New StreamWriter(currentHttpWebRequest.GetRequestStream(), New System.Text.UTF8Encoding(False))

                requestWriter.Write(requestBodyAsJson)
                requestWriter.Close()
            End If


            '4. Make the actual request
            Dim currentHttpWebResponse As HttpWebResponse = CType(currentHttpWebRequest.GetResponse(), HttpWebResponse)
            If currentHttpWebResponse Is Nothing Then
                _log.Info("CallRestJsonService - response is nothing")
                Return Nothing
            End If

            '5. Deserialize the reponse into expected object
            responseContent = New StreamReader(currentHttpWebResponse.GetResponseStream()).ReadToEnd().Trim()
            _log.Info("CallRestJsonService responseContent : {0}", responseContent)

            returnObject = currentJsonSerializer.Deserialize(Of T)(responseContent)

            '6. Cleanup the mess
            currentHttpWebResponse.Close()
            currentHttpWebResponse = Nothing
            currentHttpWebRequest = Nothing

        Catch ex As Exception

            returnObject = Nothing
            _log.Error("An error ocurred at CallRestJsonService.", ex)

        Finally
            currentJsonSerializer = Nothing
            tempBuffer = Nothing
            requestBodyAsJson = Nothing
            requestWriter = Nothing
            responseContent = Nothing

        End Try

        Return returnObject

    End Function

    ''' <summary>
    ''' Sends a POST using the Windows credentials of the current user and returns the response
    ''' text. On failure it returns the exception's text instead of throwing, so callers get a
    ''' string in every case.
    ''' </summary>
    Public Shared Function ProcessRequest(URL As String, Optional requestBodyObject As Object = Nothing) As String
        Try

            Dim request As WebRequest = WebRequest.Create(URL)

            Dim jsonSerializer = New JavaScriptSerializer()

            request.Method = "POST"
            request.Credentials = CredentialCache.DefaultCredentials

            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(request.RequestUri.ToString())
            ' ContentLength is taken from the same byte array that is written, and it has to be
            ' set before GetRequestStream is called.
            request.ContentLength = byteArray.Length
            request.ContentType = "application/json;"

            Dim dataStrem As Stream = request.GetRequestStream
            dataStrem.Write(byteArray, 0, byteArray.Length)
            dataStrem.Close()

            Dim response As WebResponse = request.GetResponse()

            Dim str As StreamReader = New StreamReader(response.GetResponseStream)
            Dim strr As String = str.ReadToEnd
            str.Close()

            Return strr

        Catch ex As Exception
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Turns a parameter's value into a SQL literal. Character, date and XML types are quoted, with
    ''' embedded quotes doubled, so O'Brien becomes 'O''Brien'. Bit becomes 1 or 0. Other types use
    ''' their plain text form. Date values are formatted by the current culture, and a Nothing value
    ''' throws from ToString.
    ''' </summary>
    Public Shared Function ParameterValueForSQL(ByVal sp As SqlParameter) As String
        Dim returnValue As String = ""

        Select Case sp.SqlDbType
            Case SqlDbType.[Char], _
                 SqlDbType.DateTime, _
                 SqlDbType.NChar, _
                 SqlDbType.NText, _
                 SqlDbType.NVarChar, _
                 SqlDbType.Text, _
                 SqlDbType.VarChar, _
                 SqlDbType.Xml, _
                 SqlDbType.Date, _
                 SqlDbType.Time, _
                 SqlDbType.DateTime2, _
                 SqlDbType.DateTimeOffset
                returnValue = "'" + sp.Value.ToString().Replace("'", "''") + "'"

            Case SqlDbType.Bit
                returnValue = If(DBHelper.ToBool(sp.Value, False), "1", "0")

            Case Else
                returnValue = sp.Value.ToString().Replace("'", "''")

        End Select

        Return returnValue
    End Function

    ''' <summary>
    ''' Turns a command into text that can be pasted into a query window. Text commands return their
    ''' SQL unchanged, and their parameters are ignored. Stored procedures get declared variables
    ''' for output parameters, an exec statement and a select for each output. Any other command
    ''' type returns an empty string.
    ''' </summary>
    Public Shared Function CommandAsSql(ByVal sc As SqlCommand) As String
        Dim sql As New StringBuilder()

        Dim first As Boolean = True

        Select Case sc.CommandType
            Case CommandType.Text
                sql.AppendLine(sc.CommandText)
            Case CommandType.StoredProcedure
                sql.AppendLine("declare @return_value int;")

                For Each sp As SqlParameter In sc.Parameters
                    If sp.Direction = ParameterDirection.InputOutput OrElse sp.Direction = ParameterDirection.Output Then
                        sql.Append("declare " + sp.ParameterName + vbTab + sp.SqlDbType.ToString() + vbTab + "= ")
                        ' An Output parameter starts as null, while an InputOutput parameter
                        ' starts with its current value.
                        sql.AppendLine(If(sp.Direction = ParameterDirection.Output, "null", sp.Value) & ";")
                    End If
                Next

                ' For a procedure "GetX" with input @id = 5 and output @o, this writes "exec
                ' [GetX]", then a tab and "@id = 5", then a tab and ", @o = @o output", then ";".
                sql.AppendLine("exec [" + sc.CommandText + "]")

                For Each sp As SqlParameter In sc.Parameters
                    If sp.Direction <> ParameterDirection.ReturnValue Then
                        ' The first flag puts a comma before every argument except the first.
                        sql.Append(If(first, vbTab, vbTab + ", "))

                        If first Then
                            first = False
                        End If

                        If sp.Direction = ParameterDirection.Input Then
                            ' Input values are added as the raw text of Value, not through
                            ' ParameterValueForSQL.
                            sql.AppendLine(sp.ParameterName & " = " & sp.Value)
                        Else
                            sql.AppendLine(sp.ParameterName + " = " + sp.ParameterName + " output")
                        End If
                    End If
                Next

                sql.AppendLine(";")
                sql.AppendLine("select 'Return Value' = convert(varchar, @return_value);")

                For Each sp As SqlParameter In sc.Parameters
                    If sp.Direction = ParameterDirection.InputOutput OrElse sp.Direction = ParameterDirection.Output Then
                        sql.AppendLine("select '" + sp.ParameterName + "' = convert(varchar, " + sp.ParameterName + ");")
                    End If
                Next
        End Select

        Return sql.ToString()
    End Function

    ' check to see if the image exists
    Public Shared Function ImageExists2(ByRef URL As String) As Boolean

        If URL Is Nothing OrElse URL = "" Then
            Return False
        End If

        Try
            Dim httpRequest As HttpWebRequest
            httpRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            ' The request authenticates as the current Windows user, so resources that need
            ' integrated authentication can still be checked.
            httpRequest.UseDefaultCredentials = True
            Using httpResponse As HttpWebResponse = CType(httpRequest.GetResponse, HttpWebResponse)
                If httpResponse.StatusCode = HttpStatusCode.OK Then
                    Return True
                End If
                Return False
            End Using

        Catch
            Return False
        End Try
    End Function

End Class
