' Adds, updates or deletes a guest rating through one stored procedure, and reads ratings back
' together with their ticket details. The save path reads the company name, sends the rating
' fields plus output parameters for row count, new id and an alert flag, and judges success from
' an ErrorNumber in the first result table. When the alert flag is set, it builds a ticket
' summary, fills an email template from the fourth table and mails it to filtered addresses from
' the third table. Retrieval filters by transaction id or ticket number and then loads each
' rating's ticket through TicketsDAL. Both methods log errors and return False or Nothing rather
' than throwing.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace SystemHandler
    Public Class RatingsDAL
        Inherits Global.CommonUtilities.GenericDALv2(Of BRAMEVEX_Objects.Rating)

        ''' <summary>
        ''' this function will add / Update or delete a specific rating on BD
        ''' </summary>
        ''' <param name="Rating">Rating object type to be added/updated/deleted on DB</param>
        ''' <param name="Action">action to apply on DB</param>
        ''' <param name="conn_string">Connection String Information</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddUpdateOrDeleteRatings(Rating As BRAMEVEX_Objects.Rating, Action As Integer, Optional conn_string As String = "") As Boolean
            ' The function's return variable starts as False, so any path below that never assigns
            ' it still returns False.
            Dim ErrorNumber As Integer
            ' This is declared outside the Try so the Finally block can dispose it on every path,
            ' including after an exception.
            Dim resultDataSet As DataSet = Nothing

            Using oSQLCommand As New SqlCommand("syst.AddUpdateOrDeleteRatings")
                Dim Subject, Body As String
                Dim Recipients As New List(Of String)
                Dim dUniqueRecipients As Dictionary(Of String, String) = Nothing
                Dim sbDetails As New Text.StringBuilder
                Dim CompanyName As String = String.Empty
                ' These helpers are created before the Try and cleared in the Finally. The ticket
                ' DAL is only used when an alert is sent.
                Dim oConfigSystemItemsDAL As New ConfigSystemItemsDAL
                Dim oTicket As TicketInformation
                Dim oTickets As New ALRIRIX.ValetHandler.TicketsDAL
                Try

                    ' This runs before the command is built. If it fails, the outer Catch gives a
                    ' False result and the procedure is never called.
                    CompanyName = oConfigSystemItemsDAL.GetConfigByKey("company_name", "", -1, Nothing, conn_string).ConfigValue

                    'Set the CommadType as a StoredProcedure
                    oSQLCommand.CommandType = CommandType.StoredProcedure

                    'Add RatingID @RatingID - BIGINT
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@RatingID", SqlDbType.BigInt)).Value = CLng(Rating.RatingID)
                    ' For Action 3 only the rating id, the action and the output parameters are
                    ' sent. Every other action also sends the rating fields and possibly the
                    ' property id.
                    If Not Action = 3 Then
                        'Add ParkingTransID @ParkingTransID - BIGINT
                        oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = CLng(Rating.ParkingTransID)
                        'Add Rating @Rating - INT
                        oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@Rating", SqlDbType.Int)).Value = CInt(Rating.Rating)
                        'Add Module @Module - NVARCHAR
                        oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@Module", SqlDbType.NVarChar)).Value = CStr(Rating.Module)
                        'Add Comments @Comments - NVARCHAR
                        oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@Comments", SqlDbType.NVarChar)).Value = CStr(Rating.Comments)
                        ' The PropertyID setting defaults to "1". Only a value above 1 adds
                        ' @PropertyID, so with the default the parameter is left off the call.
                        _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                        If _PropertyID > 1 Then oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = CInt(_PropertyID)
                    End If
                    'Add Action @Action - INT
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = CInt(Action)
                    'Add RowCount @RowCount - INT (OUTPUT)
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                    'Add Identity @Identity - INT (OUTPUT)
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                    'Add SendAlert @SendAlert - BIT (OUTPUT)
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@SendAlert", SqlDbType.Bit)).Direction = ParameterDirection.Output

                    'Get the result from the Stored Procedure into a tables collection
                    resultDataSet = MyBase.GetDataSetFromCommand(oSQLCommand, conn_string)
                    'Check that Stored Procedure returns a valid result and table
                    If Not resultDataSet Is Nothing Then
                        ' The tables are read by position: 0 holds the error row, 1 is only
                        ' checked for rows, 2 lists recipients and 3 holds the email template.
                        If resultDataSet.Tables.Count > 0 Then
                            If resultDataSet.Tables(0).Rows.Count > 0 Then
                                ' If ErrorNumber is DBNull, CInt throws and the outer Catch turns
                                ' the result into False.
                                ErrorNumber = CInt(resultDataSet.Tables(0).Rows(0).Item("ErrorNumber"))

                                ' ErrorNumber 0 only means the procedure succeeded. A failure in
                                ' the alert steps below is logged and leaves the result as is.
                                If ErrorNumber = 0 Then
                                    _log.Info("Success")
                                    'Check that stored procedure returns the @RowCount parameter
                                    If oSQLCommand.Parameters.Contains("@RowCount") Then
                                        'Validate that Rows Affected > 0
                                        If CInt(oSQLCommand.Parameters("@RowCount").Value) > 0 Then
                                            'Set the result to True
                                            AddUpdateOrDeleteRatings = True
                                            _log.Info(" result = True")
                                            ' Only an add (Action 1) copies the new id from
                                            ' @Identity back into the Rating object that was
                                            ' passed in.
                                            If Action = 1 Then
                                                'Check that stored procedure return the new ID Value after a ADD action
                                                If oSQLCommand.Parameters.Contains("@Identity") Then
                                                    Rating.RatingID = CInt(oSQLCommand.Parameters("@Identity").Value)
                                                End If
                                            End If
                                            'Check that stored procedure returns the @SendAlert parameter
                                            If oSQLCommand.Parameters.Contains("@SendAlert") Then
                                                If Not IsDBNull(oSQLCommand.Parameters("@SendAlert").Value) Then
                                                    ' A False flag skips the alert and logs nothing. The
                                                    ' "Not Usage Alert Needed" message below is reached
                                                    ' only when the flag comes back as DBNull.
                                                    If CBool(oSQLCommand.Parameters("@SendAlert").Value) Then
                                                        _log.Info(" @SendAlert = True")
                                                        'validate information in table
                                                        If resultDataSet.Tables.Count > 1 AndAlso resultDataSet.Tables(1).Rows.Count > 0 Then
                                                            Try
                                                            _log.Info("Calling RetrieveTicketByParkingTransID")

                                                            ' The rating has already been saved at this point. A
                                                            ' missing ticket throws, and the alert Catch below logs
                                                            ' it and keeps the True result.
                                                            oTicket = oTickets.RetrieveTicketByParkingTransID(Rating.ParkingTransID, conn_string)
                                                            If oTicket Is Nothing Then
                                                                Throw New Exception("oTicket is nothing")
                                                            End If
                                                            ' Each detail line has the form "Label : value", for
                                                            ' example "Ticket # : " followed by the ticket
                                                            ' number. The dates use the current culture's
                                                            ' default text form.
                                                            sbDetails.AppendLine($"{"Ticket #"} : {oTicket.TicketNumber}")
                                                            sbDetails.AppendLine($"{"Arrival"} : {oTicket.ArrivalDateTime.ToString()}")
                                                            sbDetails.AppendLine($"{"Greeter"} : {oTicket.GreeterEmployeeFullName}")
                                                            sbDetails.AppendLine($"{"Request"} : {oTicket.RequestDateTime.ToString()}")
                                                            sbDetails.AppendLine($"{"Cashier"} : {oTicket.CashierFullName}")
                                                            sbDetails.AppendLine($"{"Delivery"} : {oTicket.DeliveryDateTime.ToString()}")
                                                            sbDetails.AppendLine($"{"Delivery Employee"} : {oTicket.DeliveryByEmployeeFullName}")
                                                            Try
                                                                ' Wait time is delivery minus request in whole
                                                                ' minutes, rounded by CInt. For example, a request
                                                                ' at 10:00:00 and a delivery at 10:17:40 give 17.67
                                                                ' minutes, shown as 18.
                                                                sbDetails.AppendLine($"{"Wait Time"} : {CInt(oTicket.DeliveryDateTime.Subtract(oTicket.RequestDateTime).TotalMinutes)}")
                                                            Catch ex As Exception
                                                                ' Any failure in the wait-time calculation becomes
                                                                ' this fixed text, so the rest of the summary is
                                                                ' still built.
                                                                sbDetails.AppendLine($"{"Wait Time"} : {"Not able to calculate wait time."}")
                                                            End Try
                                                            ' The blank line separates the ticket timeline from
                                                            ' the customer contact lines that follow.
                                                            sbDetails.AppendLine("")
                                                            sbDetails.AppendLine($"{"Customer"} : {oTicket.GuestName}")
                                                            sbDetails.AppendLine($"{"Phone #"} : {oTicket.Phone}")
                                                            sbDetails.AppendLine($"{"Email"} : {oTicket.Email}")

                                                            Try
                                                                ' A missing table 3 or empty template row throws
                                                                ' here. The alert Catch logs it and no email is
                                                                ' sent.
                                                                Body = CStr(resultDataSet.Tables(3).Rows(0).Item("TemplateEmail"))
                                                            Catch ex As Exception
                                                                ' The original exception is replaced by one with
                                                                ' this fixed message, so the logged error shows this
                                                                ' text instead of the underlying cause.
                                                                Throw New Exception("Not Email Template found.")
                                                            End Try
                                                            ' The subject is the company name, a dash and the
                                                            ' template's EmailSubject, giving "<company> -
                                                            ' <subject>". A DBNull subject leaves only
                                                            ' "<company> - ".
                                                            Subject = $"{CompanyName} - {resultDataSet.Tables(3).Rows(0).Item("EmailSubject")}"
                                                            Recipients = New List(Of String)

                                                            ' The placeholders are matched by exact,
                                                            ' case-sensitive text. For example, a template
                                                            ' "Score: #RATING#" with a rating of 4 becomes
                                                            ' "Score: 4".
                                                            Body = Body.Replace("#RATING#", Rating.Rating.ToString())
                                                            ' A null Comments throws here, which is also logged
                                                            ' by the alert Catch and sends no email.
                                                            Body = Body.Replace("#COMMENTS#", Rating.Comments.ToString())
                                                            ' The ticket summary is inserted as plain text with
                                                            ' line breaks from AppendLine.
                                                            Body = Body.Replace("#TICKET_INFORMATION#", sbDetails.ToString())

                                                            dUniqueRecipients = New Dictionary(Of String, String)
                                                            For Each oEmailRow As DataRow In resultDataSet.Tables(2).Rows
                                                                ' Rows whose address is DBNull or empty are skipped
                                                                ' before any lookup or cast that would fail on them.
                                                                If Not IsDBNull(oEmailRow.Item("EmailAddress")) Then
                                                                    If Not String.IsNullOrEmpty(CStr(oEmailRow.Item("EmailAddress"))) Then
                                                                        If Not dUniqueRecipients.ContainsKey(CStr(oEmailRow.Item("EmailAddress")).ToLower()) Then
                                                                            ' An address is recorded only when it passes both
                                                                            ' checks. A row rejected because SendByEmail is
                                                                            ' false does not block a later row with the same
                                                                            ' address. Because And evaluates both sides, a
                                                                            ' DBNull SendByEmail throws even for a badly
                                                                            ' formatted address, and the alert Catch then ends
                                                                            ' the alert.
                                                                            If AlertHandler.IsValidEmailFormat(CStr(oEmailRow.Item("EmailAddress"))).Equals(True) And CBool(oEmailRow.Item("SendByEmail")).Equals(True) Then
                                                                                Recipients.Add(CStr(oEmailRow.Item("EmailAddress")).ToLower())
                                                                                dUniqueRecipients.Add(CStr(oEmailRow.Item("EmailAddress")).ToLower(), CStr(oEmailRow.Item("EmailAddress")).ToLower())
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next
                                                            ' The sender address comes from the MailFrom_Alerts
                                                            ' setting, with a fallback default. The call is made
                                                            ' even when no row passed the filters and the
                                                            ' recipient list is empty.
                                                            AlertHandler.SendMailForAlerts(ConfigHandler.GetConfigValue(Of String)("MailFrom_Alerts", "alerts@mailer.example"), Recipients.Distinct.ToList, String.Empty, Subject, Body, Nothing)
                                                            ' The recipients are logged only after the send call
                                                            ' returns, so a failed send leaves no recipient line
                                                            ' in the log.
                                                            _log.Info($"Emails:{String.Join(", ", Recipients.Distinct)}")
                                                            Catch exAlert As Exception
                                                                ' An alert failure is logged with the class and
                                                                ' method name and the exception. It leaves
                                                                ' AddUpdateOrDeleteRatings at True because the
                                                                ' rating was already saved.
                                                                _log.Error($"{System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName} - {System.Reflection.MethodBase.GetCurrentMethod().Name}", exAlert)
                                                            End Try
                                                        End If
                                                    End If
                                                Else
                                                    _log.Info("Not Usage Alert Needed.")
                                                End If
                                            Else
                                                _log.Info("Not Usage Alert Needed.")
                                            End If
                                        Else
                                            ' The procedure reported no error but changed no rows,
                                            ' which this method treats as a failed operation.
                                            AddUpdateOrDeleteRatings = False
                                            _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeleteRatings = False
                                    ' Every error column from row 0 of table 0 goes into a single
                                    ' log line. The method name written in the message text
                                    ' differs from this method's name.
                                    _log.Error($"An error ocurred on method {"AddUpdateOrDeleteService"}, RatingDAL. ErrorNumer:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorNumber"))}, Severity:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorSeverity"))}, State:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorState"))}, Procedure:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorProcedure"))}, Line:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorLine"))}, Message:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorMessage"))} ")
                                End If


                            Else
                                ' A result table with no rows gives no ErrorNumber to check, so
                                ' the call counts as failed.
                                AddUpdateOrDeleteRatings = False
                                _log.Error($"An error ocurred on method {"AddUpdateOrDeleteRatings"}, RatingDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")
                            End If
                        Else
                            AddUpdateOrDeleteRatings = False
                            _log.Error($"An error ocurred on method {"AddUpdateOrDeleteRatings"}, RatingDAL. DS.Tables = 0, expecting > 0 ")
                        End If
                    Else
                        AddUpdateOrDeleteRatings = False
                        _log.Error($"An error ocurred on method {"AddUpdateOrDeleteRatings"}, RatingDAL. DS variable is nothing")
                    End If
                Catch ex As Exception
                    ' This catches failures from the configuration read, the command call and the
                    ' result parsing, but not from the alert steps, which have their own Catch.
                    _log.Error($"{System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName} - {System.Reflection.MethodBase.GetCurrentMethod().Name}", ex)
                    ' Exceptions are logged and swallowed here. Callers see False for any
                    ' exception that reaches this point.
                    AddUpdateOrDeleteRatings = False
                Finally
                    ' The DataSet is released here on success, on a logged failure and on a
                    ' swallowed exception alike.
                    If Not resultDataSet Is Nothing Then
                        resultDataSet.Dispose()
                        resultDataSet = Nothing
                    End If
                    sbDetails = Nothing
                    oConfigSystemItemsDAL = Nothing
                    oTicket = Nothing
                    oTickets = Nothing
                End Try

            End Using
        End Function

        ''' <summary>
        ''' Returns the matching ratings, each with its ticket attached. On any exception it returns
        ''' Nothing rather than throwing.
        ''' </summary>
        Public Function RetrieveRating(ParkingTransID As Long, TicketNumber As String, Optional ConnectionString As String = "") As List(Of BRAMEVEX_Objects.Rating)
            Using oSqlCommand As New SqlClient.SqlCommand("syst.RetrieveRating")
                Dim oTicketRequestDAL As New ALRIRIX.ValetHandler.TicketsDAL
                Try
                    oSqlCommand.CommandType = CommandType.StoredProcedure

                    ' Only one filter is sent. (5, "") sends @ParkingTransID 5 and (-1, "A1")
                    ' sends @TicketNumber "A1", while (5, "A1") or (-1, "") send no filter at all.
                    If ParkingTransID <> -1 And String.IsNullOrEmpty(TicketNumber) Then
                        oSqlCommand.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = ParkingTransID
                    ElseIf ParkingTransID = -1 And Not String.IsNullOrEmpty(TicketNumber) Then
                        oSqlCommand.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
                    End If

                    If Not String.IsNullOrEmpty(ConnectionString) Then
                        ' A non-empty ConnectionString gives the command its own connection. The
                        ' same string is also passed on to each ticket lookup below.
                        oSqlCommand.Connection = New SqlClient.SqlConnection(ConnectionString)
                    End If

                    Dim lRatings As List(Of BRAMEVEX_Objects.Rating) = MyBase.GetListFromCommand(Of BRAMEVEX_Objects.Rating)(oSqlCommand)

                    If Not lRatings Is Nothing AndAlso lRatings.Count > 0 Then
                        For Each oRating As BRAMEVEX_Objects.Rating In lRatings
                            ' Each rating triggers one separate ticket lookup. If any lookup
                            ' throws, the Catch discards the whole list and the method returns
                            ' Nothing.
                            oRating.TicketInformation = oTicketRequestDAL.RetrieveTicketByParkingTransID(oRating.ParkingTransID, ConnectionString)
                        Next
                    End If

                    ' The list is returned as the base class produced it, which may be empty or
                    ' Nothing when no rating matched.
                    Return lRatings
                Catch ex As Exception
                    _log.Error($"An error ocurred on method {"RetrieveVehicleColors"}, ParkingHandler.", ex)
                    ' Unlike the save path, errors here end in a Nothing result, so callers cannot
                    ' tell a failure apart from a base call that returned Nothing.
                    Return Nothing
                Finally
                    oTicketRequestDAL = Nothing
                End Try
            End Using
        End Function

    End Class
End Namespace
