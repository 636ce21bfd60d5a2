' Records one player card use against a parking transaction and, when the stored procedure asks
' for it, emails an alert listing the card's usages. A single procedure call returns the status
' row, the @RowCount and @SendAlert outputs, and the extra result sets the alert is built from.
' The company name for the subject is read from system configuration before that call. The alert
' work runs in its own Try, so only the save decides the Boolean result. All exceptions are logged
' and swallowed rather than rethrown.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient
Imports System.Text

Namespace ValetHandler
Public Class ParkingPlayerCardUsageDAL
    Inherits GenericDALv2(Of ParkingPlayercardUsage)


    ''' <summary>
    ''' Adds a ParkingPlayercardUsage
    ''' </summary>
    Public Function AddParkingPlayerCardUsageAndRetrieve(ByVal PPU As ParkingPlayercardUsage) As Boolean
        _log.Info(String.Format("Begining {0}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))
        Dim blnReturnedValue As Boolean
        Dim intErrorNumber As Integer = 0
        Dim myCmd As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Dim templateEmail As String, emailSubject As String

        Dim recipents As New List(Of String)
        Dim distributionEmail As Dictionary(Of String, String) = Nothing
        Dim sb As New System.Text.StringBuilder
        Dim sCompany As String = String.Empty
        Dim loConfigTemplateEmailDB As New SystemHandler.ConfigSystemItemsDAL
        Dim lstParkingPlayercardUsage As List(Of ParkingPlayercardUsage) = Nothing

        Try

            ' The company name is fetched before the procedure runs and inside the outer Try. If
            ' GetConfigByKey returns Nothing, reading ConfigValue throws, the usage is never
            ' saved, and the call returns False.
            sCompany = loConfigTemplateEmailDB.GetConfigByKey("company_name", "", -1, Nothing, "").ConfigValue

            ' This procedure lives in the syst schema, not val; it both saves the usage and
            ' supplies the result sets the alert reads.
            myCmd = New SqlClient.SqlCommand("[syst].[AddParkingPlayerCardUsageAndRetrieve]")

            myCmd.Parameters.Add(New SqlParameter("@PlayerCard", Data.SqlDbType.NVarChar)).Value = PPU.PlayerCard
            myCmd.Parameters.Add(New SqlParameter("@ParkingTransID", Data.SqlDbType.BigInt)).Value = PPU.ParkingTransID
            myCmd.Parameters.Add(New SqlParameter("@ArrivalOrRequest", Data.SqlDbType.NVarChar)).Value = PPU.ArrivalOrRequest
            myCmd.Parameters.Add(New SqlParameter("@ArrivalOrRequestDatetime", Data.SqlDbType.NVarChar)).Value = PPU.ArrivalOrRequestDatetime
            myCmd.Parameters.Add(New SqlParameter("@TicketNumber", Data.SqlDbType.NVarChar)).Value = PPU.TicketNumber
            _PropertyID = CType(CommonUtilities.ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"), Integer)
            If _PropertyID > 1 Then
                myCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ' @RowCount, @Identity and @SendAlert are output-only and hold their values only after
            ' GetDataSetFromCommand returns.
            myCmd.Parameters.Add(New SqlParameter("@RowCount", Data.SqlDbType.Int)).Direction = Data.ParameterDirection.Output
            myCmd.Parameters.Add(New SqlParameter("@Identity", Data.SqlDbType.Int)).Direction = Data.ParameterDirection.Output
            myCmd.Parameters.Add(New SqlParameter("@SendAlert", Data.SqlDbType.Bit)).Direction = Data.ParameterDirection.Output

            myCmd.CommandType = System.Data.CommandType.StoredProcedure

            ds = GetDataSetFromCommand(myCmd)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' intErrorNumber takes the status row's ErrorNumber here; a missing column
                        ' or a DBNull value throws into the outer Catch, and the call returns
                        ' False.
                        intErrorNumber = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If intErrorNumber = 0 Then
                            If myCmd.Parameters.Contains("@RowCount") Then
                                If CType(myCmd.Parameters("@RowCount").Value, Integer) > 0 Then
                                    ' True is fixed here, before any alert work, so nothing in the
                                    ' alert block can turn a saved usage into a False result.
                                    blnReturnedValue = True

                                    If myCmd.Parameters.Contains("@SendAlert") Then
                                        ' A DBNull @SendAlert means no alert and is logged at
                                        ' Info; a False value skips the alert without any log
                                        ' entry.
                                        If Not IsDBNull(myCmd.Parameters("@SendAlert").Value) Then
                                            If CType(myCmd.Parameters("@SendAlert").Value, Boolean) Then
                                                ' Expected result sets: 0 is the status row, 1 the
                                                ' usages, 2 the recipients, and 3 the template with
                                                ' TemplateEmail and EmailSubject. Only table 1 is
                                                ' checked; tables 2 and 3 are indexed directly, and
                                                ' if either is missing, the alert Catch logs it and the
                                                ' saved usage still returns True.
                                                Try
                                                ' If table 1 is absent or empty, the alert is
                                                ' skipped with no log entry even though @SendAlert
                                                ' was True.
                                                If ds.Tables.Count > 1 Then
                                                    If ds.Tables(1).Rows.Count > 0 Then

                                                        lstParkingPlayercardUsage = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingPlayercardUsage)(ds.Tables(1))
                                                        templateEmail = ds.Tables(3).Rows(0)("TemplateEmail")
                                                        ' Example: company_name "North Lot" and EmailSubject
                                                        ' "Card Used" yield the subject "North Lot - Card
                                                        ' Used"; an empty company name still leaves the
                                                        ' leading " - ".
                                                        emailSubject = String.Format("{0} - {1}", sCompany, ds.Tables(3).Rows(0)("EmailSubject"))

                                                        recipents = New List(Of String)
                                                        For Each item In lstParkingPlayercardUsage
                                                            ' Each usage becomes one line; AppendLine adds a
                                                            ' break after the trailing vbNewLine, so entries are
                                                            ' separated by a blank line.
                                                            sb.AppendLine(String.Format("Playercard Used at: {0}, {1}. TicketNumber : {2} {3}", item.ArrivalOrRequest, item.ArrivalOrRequestDatetime, item.TicketNumber, vbNewLine))
                                                        Next

                                                        ' All usage lines replace the #USAGES_INFO# marker;
                                                        ' a template without the marker is sent unchanged,
                                                        ' without the usage list.
                                                        templateEmail = templateEmail.Replace("#USAGES_INFO#", sb.ToString)

                                                        ' The dictionary keys on the lowercased address, so
                                                        ' rows differing only in letter case produce one
                                                        ' recipient, and recipents receives each address
                                                        ' once, in table order.
                                                        distributionEmail = New Dictionary(Of String, String)
                                                        For Each dr As DataRow In ds.Tables(2).Rows
                                                            If Not IsDBNull(dr("EmailAddress")) Then
                                                                If Not String.IsNullOrEmpty(dr("EmailAddress")) Then
                                                                    If Not distributionEmail.ContainsKey(dr("EmailAddress").ToString.ToLower) Then
                                                                        ' A row qualifies only with a valid address format
                                                                        ' and SendByEmail true. And evaluates both sides, so
                                                                        ' SendByEmail must be non-null on every row reaching
                                                                        ' this test; a DBNull there throws into the alert
                                                                        ' Catch, and no mail goes out.
                                                                        If AlertHandler.IsValidEmailFormat(dr("EmailAddress")).Equals(True) And CBool(dr("SendByEmail")).Equals(True) Then
                                                                            recipents.Add(dr("EmailAddress").ToString.ToLower)
                                                                            distributionEmail.Add(dr("EmailAddress").ToString.ToLower, dr("EmailAddress").ToString.ToLower)
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                        ' The sender comes from the MailFrom_Alerts setting,
                                                        ' with a built-in default. The mail call is made
                                                        ' even when no row qualified, with an empty
                                                        ' recipient list.
                                                        AlertHandler.SendMailForAlerts(CommonUtilities.ConfigHandler.GetConfigValue(Of String)("MailFrom_Alerts", "alerts@parking-alerts.example"), recipents.Distinct.ToList, String.Empty, emailSubject, templateEmail, Nothing)
                                                        ' The log lists the recipients actually passed to
                                                        ' the mail call.
                                                        _log.Info($"Emails:{String.Join(", ", recipents.Distinct)}")
                                                    End If
                                                End If
                                                Catch exAlert As Exception
                                                    _log.Error(String.Format("An error ocurred on method {0}, ParkingPlayerCardUsageDAL. Sending the usage alert", "AddParkingPlayerCardUsageAndRetrieve"), exAlert)
                                                End Try
                                            End If
                                        Else
                                            _log.Info("Not Usage Alert Needed.") '02/10/16 - Allow add playerCards without alert for usage.
                                        End If
                                    Else
                                        _log.Info("Not Usage Alert Needed.") '01/ 2016 - Allow add playerCards without alert for usage.
                                    End If

                                Else
                                    blnReturnedValue = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            ' Any nonzero ErrorNumber returns False. A value of 100 is logged only
                            ' as its number; other values are logged with the full status row,
                            ' whose error columns must all be present.
                            blnReturnedValue = False
                            _log.Info("Registration ContractParker Falied")
                            If intErrorNumber = 100 Then
                                _log.Error("errorNumber = 100.")
                            Else
                                If ds.Tables(0).Rows.Count > 0 Then _
                                _log.Error(String.Format("An error ocurred on method {0}, ParkingPlayerCardUsageDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddParkingPlayerCardUsageAndRetrieve", ds.Tables(0).Rows(0).Item("ErrorNumber"), ds.Tables(0).Rows(0).Item("ErrorSeverity"), ds.Tables(0).Rows(0).Item("ErrorState"), ds.Tables(0).Rows(0).Item("ErrorProcedure"), ds.Tables(0).Rows(0).Item("ErrorLine"), ds.Tables(0).Rows(0).Item("ErrorMessage")))
                            End If
                        End If
                    Else
                        blnReturnedValue = False
                        _log.Error(String.Format("An error ocurred on method {0}, ParkingPlayerCardUsageDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddParkingPlayerCardUsageAndRetrieve"))
                    End If
                Else
                    blnReturnedValue = False
                    _log.Error(String.Format("An error ocurred on method {0}, ParkingPlayerCardUsageDAL. DS.Tables = 0, expecting > 0 ", "AddParkingPlayerCardUsageAndRetrieve"))
                End If
            Else
                blnReturnedValue = False
                _log.Error(String.Format("An error ocurred on method {0}, ParkingPlayerCardUsageDAL. DS variable is nothing", "AddParkingPlayerCardUsageAndRetrieve"))
            End If
        Catch ex As Exception
            ' Outer failures, including a failed company_name lookup or a missing status column,
            ' are logged and end in False; nothing is rethrown.
            _log.Error(String.Format("An error ocurred on method {0}, ParkingPlayerCardUsageDAL.", "AddParkingPlayerCardUsageAndRetrieve"), ex)
            blnReturnedValue = False
        Finally
            If myCmd IsNot Nothing Then
                myCmd.Dispose()
            End If
            myCmd = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If

            recipents = Nothing
            distributionEmail = Nothing
            sb = Nothing
            loConfigTemplateEmailDB = Nothing
            lstParkingPlayercardUsage = Nothing
        End Try
        _log.Info(String.Format("Ending {0}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))
        Return blnReturnedValue

    End Function

End Class
End Namespace
