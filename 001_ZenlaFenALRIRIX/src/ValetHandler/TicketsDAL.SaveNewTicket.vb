' Creates a new valet parking ticket through one stored procedure call and returns the
' ParkingTransID that the procedure reports. SaveNewTicket copies the TicketInformation fields
' into SQL parameters and runs the command through the inherited GetDataSetFromCommand. When the
' first row of the first result table holds a positive ID, it saves the ticket's non-prebooked
' services, its damages and its custom fields, each in its own Try block. A failure in one of
' those later saves is only logged, so the caller still gets the new ID. Every failure path before
' that point returns 0.
Imports System.Runtime.CompilerServices
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities.DBHelper
Imports [Structs] = CommonUtilities.Structs
Imports [Enums] = CommonUtilities.Enums

Namespace ValetHandler
    Partial Public Class TicketsDAL
        Inherits CommonUtilities.GenericDALv2(Of TicketInformation)

        ''' <summary>
        ''' Saves a new ticket and return the new Parking Transaction ID.
        ''' </summary>
        ''' <param name="Ticket"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SaveNewTicket(ByVal Ticket As TicketInformation, Optional ByVal CheckEmployeeTime As Boolean = False, Optional ByVal IsDashPass As Boolean = False, Optional ByVal ConnectionString As String = "") As Long

            ' Stays 0 unless the procedure returns a positive ParkingTransID, so callers can treat
            ' 0 as "not saved".
            Dim RetVal As Long = 0

            Dim sqlComm As System.Data.SqlClient.SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Dim blnOK As Boolean

            Try

                sqlComm = New SqlClient.SqlCommand("val.SaveNewTicket")
                sqlComm.CommandType = CommandType.StoredProcedure

                'Validations
                sqlComm.Parameters.Clear()
                ' The ticket number is the only string sent raw, without CheckSqlString. The
                ' parameter is declared as 13 characters, so longer values are truncated to that
                ' size by SqlClient.
                sqlComm.Parameters.Add("@TicketNumber", SqlDbType.NVarChar, 13).Value = Ticket.TicketNumber

                'If the validation is a re-print, then don't change the original ticket number, else set the original #
                sqlComm.CommandTimeout = 1000


                ' A blank original number falls back to the ticket's own number. For example, a
                ' new ticket "A100" with no original is sent with @OriginalTicketNumber = "A100".
                If Not String.IsNullOrEmpty(Ticket.OriginalTicketNumber) Then
                    sqlComm.Parameters.Add("@OriginalTicketNumber", SqlDbType.NVarChar, 13).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.OriginalTicketNumber)
                Else
                    sqlComm.Parameters.Add("@OriginalTicketNumber", SqlDbType.NVarChar, 13).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.TicketNumber)

                End If

                ' Reservation, vehicle and driver IDs go through CInt before CheckSqlInt, although
                ' the parameters are declared as BigInt.
                sqlComm.Parameters.Add("@ReservationID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlInt(CInt(Ticket.ReservationID))
                sqlComm.Parameters.Add("@VehicleID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlInt(CInt(Ticket.VehicleID))
                sqlComm.Parameters.Add("@VehicleDamage", SqlDbType.NVarChar, 200).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.VehicleDamage)
                sqlComm.Parameters.Add("@DriverID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlInt(CInt(Ticket.DriverID))
                sqlComm.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.GuestTypeID)

                ' The date parameters below go through CheckSqlDateTime, so empty .NET dates are
                ' handled by the helper instead of being sent as DateTime.MinValue directly.
                sqlComm.Parameters.Add("@ArrivalDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Ticket.ArrivalDateTime)
                sqlComm.Parameters.Add("@ArrivalLocationID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.ArrivalLocationID)
                sqlComm.Parameters.Add("@ArrivalBy_EmployeeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.ArrivalByEmployeeID)

                sqlComm.Parameters.Add("@ParkedDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Ticket.ParkedDateTime)
                sqlComm.Parameters.Add("@ParkedBy_EmployeeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.ParkedByEmployeeID)
                sqlComm.Parameters.Add("@ParkedAreaID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.AreaID)
                sqlComm.Parameters.Add("@ParkedSpace", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.ParkedSpace)

                sqlComm.Parameters.Add("@ReturnDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Ticket.ReturnDateTime)

                sqlComm.Parameters.Add("@RequestDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Ticket.RequestDateTime)
                sqlComm.Parameters.Add("@RequestLocationID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.RequestLocationID)
                sqlComm.Parameters.Add("@RequestBy_EmployeeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.RequestByEmployeeID)

                sqlComm.Parameters.Add("@RetrievalDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Ticket.RetrievalDateTime)
                sqlComm.Parameters.Add("@RetrievalLocationID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.RetrievalLocationID)
                sqlComm.Parameters.Add("@RetrievalBy_EmployeeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.RetrievalByEmployeeID)
                sqlComm.Parameters.Add("@RateID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.RateID)
                sqlComm.Parameters.Add("@RateOverride_UserID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.RateOverrideUserID)
                sqlComm.Parameters.Add("@RateOverride_Reason", SqlDbType.NVarChar, 100).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.RateOverrideReason)
                ' Counts and money totals are sent exactly as held on the ticket, with no helper
                ' conversion, so zero stays zero rather than becoming NULL.
                sqlComm.Parameters.Add("@TotalServiceCount", SqlDbType.Int).Value = Ticket.TotalServiceCount
                sqlComm.Parameters.Add("@TotalServiceAmount", SqlDbType.Money).Value = Ticket.TotalServiceAmount
                sqlComm.Parameters.Add("@TotalDiscountCount", SqlDbType.Int).Value = Ticket.TotalDiscountCount
                sqlComm.Parameters.Add("@TotalDiscountAmount", SqlDbType.Money).Value = Ticket.TotalDiscountAmount
                sqlComm.Parameters.Add("@HostedPartyAmount", SqlDbType.Money).Value = Ticket.HostedPartyAmount
                sqlComm.Parameters.Add("@PlayerCardAmount", SqlDbType.Money).Value = Ticket.PlayerCardAmount

                sqlComm.Parameters.Add("@ParkingFee", SqlDbType.Money).Value = Ticket.ParkingFee
                sqlComm.Parameters.Add("@TaxAmount", SqlDbType.Money).Value = Ticket.TaxAmount
                sqlComm.Parameters.Add("@TipAmount", SqlDbType.Money).Value = Ticket.TipAmount
                sqlComm.Parameters.Add("@TotalFee", SqlDbType.Money).Value = Ticket.TotalFee
                sqlComm.Parameters.Add("@TotalBilled", SqlDbType.Money).Value = Ticket.TotalBilled
                sqlComm.Parameters.Add("@HotelIsCheckedOut", SqlDbType.Bit).Value = Ticket.HotelIsCheckedOut
                ' The hotel fields and Notes are assigned directly. A Nothing value here is sent
                ' as the raw property value, not passed through CheckSqlString like the other
                ' strings.
                sqlComm.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar, 50).Value = Ticket.HotelRoomNumber
                sqlComm.Parameters.Add("@HotelRegistrationNumber", SqlDbType.NVarChar).Value = Ticket.HotelRegistrationNumber
                sqlComm.Parameters.Add("@HotelGroupCode", SqlDbType.NVarChar).Value = Ticket.HotelGroupCode
                sqlComm.Parameters.Add("@PartyID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.PartyID)

                sqlComm.Parameters.Add("@IsPaid", SqlDbType.Bit).Value = Ticket.IsPaid
                sqlComm.Parameters.Add("@DeliveryDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Ticket.DeliveryDateTime)
                sqlComm.Parameters.Add("@DeliveryBy_EmployeeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.DeliveryByEmployeeID)
                sqlComm.Parameters.Add("@DeliveryLocationID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.DeliveryLocationID)

                ' A ticket with no existing ParkingTransID (0 or negative) counts as new, and only
                ' then is a missing check-in time filled in. For a ticket that already has an ID,
                ' the stored check-in value is sent as is.
                If Ticket.ParkingTransID <= 0 Then
                    If IsEmptyDotNetDateTime(Ticket.CheckInDateTime) = True Then
                        Dim aDal As New SystemHandler.ApplicationsDAL()
                        Try
                            ' Server time is preferred so check-in times match the database clock.
                            sqlComm.Parameters.Add("@CheckInDateTime", SqlDbType.DateTime).Value = aDal.GetServerDateTime(Nothing, "")
                        Catch ex3 As Exception
                            ' If the server time lookup throws, the local machine clock is used
                            ' instead, so the save still goes ahead.
                            sqlComm.Parameters.Add("@CheckInDateTime", SqlDbType.DateTime).Value = Now
                        Finally
                            aDal = Nothing
                        End Try
                    Else
                        sqlComm.Parameters.Add("@CheckInDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Ticket.CheckInDateTime)
                    End If
                Else
                    sqlComm.Parameters.Add("@CheckInDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Ticket.CheckInDateTime)

                End If


                ' A newly saved ticket is never checked out, so the checkout time is always sent
                ' as NULL whatever the ticket object holds.
                sqlComm.Parameters.Add("@CheckOutDateTime", SqlDbType.DateTime).Value = DBNull.Value

                sqlComm.Parameters.Add("@RequestTypeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.RequestTypeID)

                sqlComm.Parameters.Add("@Cashier_EmployeeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.CashierEmployeeID)
                sqlComm.Parameters.Add("@Notes", SqlDbType.NVarChar, 4000).Value = Ticket.Notes

                ' The make, model and color IDs are sent before the free-typing fallback below. An
                ' ID below 1 still goes through CheckSqlInt here.
                sqlComm.Parameters.Add("@ModelID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.ModelID)
                sqlComm.Parameters.Add("@MakeID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.MakeID)
                sqlComm.Parameters.Add("@ColorID", SqlDbType.BigInt).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.ColorID)

                'If it is a new Make, Model or Color from Kiosk or Online, save them as freetyping cause becasuse they need review
                'when the attendant takes the keys.
                If Ticket.VehicleID < 1 And Ticket.ModelID < 1 Then Ticket.ModelDescFreeTyping = Ticket.ModelDesc
                ' These assignments change the caller's Ticket object. For a vehicle with
                ' VehicleID 0 and MakeID 0, the MakeDesc text is copied into MakeDescFreeTyping
                ' and sent as free text.
                If Ticket.VehicleID < 1 And Ticket.MakeID < 1 Then Ticket.MakeDescFreeTyping = Ticket.MakeDesc
                If Ticket.VehicleID < 1 And Ticket.ColorID < 1 Then Ticket.ColorDescFreeTyping = Ticket.ColorDesc
                sqlComm.Parameters.Add("@MakeDescFreeTyping", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.MakeDescFreeTyping)
                sqlComm.Parameters.Add("@ModelDescFreeTyping", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.ModelDescFreeTyping)
                sqlComm.Parameters.Add("@ColorDescFreeTyping", SqlDbType.NVarChar, 50).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.ColorDescFreeTyping)

                ' The flag is added only when true. When false, no @CheckEmployeeTime parameter is
                ' sent at all, not a 0 bit.
                If CheckEmployeeTime Then sqlComm.Parameters.Add("@CheckEmployeeTime", SqlDbType.Bit).Value = True

                sqlComm.Parameters.Add("@ReparkDateTime", SqlDbType.DateTime).Value = CommonUtilities.DBHelper.CheckSqlDateTime(Ticket.ReparkDateTime)

                sqlComm.Parameters.Add("@PostingGuestName", SqlDbType.NVarChar).Value = Ticket.PostingGuestName

                sqlComm.Parameters.Add("@IsCallInRequest", SqlDbType.Bit).Value = Ticket.IsCallInRequest

                'For dash pass
                If IsEmptyDotNetDateTime(Ticket.KeyDropDateTime) = False Then sqlComm.Parameters.Add("@KeyDropDateTime", SqlDbType.DateTime).Value = Ticket.KeyDropDateTime
                ' Key drop and key pull times are sent only when they are set. An empty date
                ' leaves the parameter out instead of sending NULL.
                If IsEmptyDotNetDateTime(Ticket.KeyPullDateTime) = False Then sqlComm.Parameters.Add("@KeyPullDateTime", SqlDbType.DateTime).Value = Ticket.KeyPullDateTime

                ' These string parameters have no declared size, so SqlClient sizes each one from
                ' the value assigned to it.
                sqlComm.Parameters.Add("@FlightNumber", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.FlightNumber)
                sqlComm.Parameters.Add("@AirlineCode", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.AirlineCode)
                sqlComm.Parameters.Add("@AirportCode", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.AirportCode)
                sqlComm.Parameters.Add("@WillCallName", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.WillCallName)

                sqlComm.Parameters.Add("@VehicleMileage", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.VehicleMileage)

                sqlComm.Parameters.Add("@GreeterEmployeeID", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.GreeterEmployeeID)

                ' The ticket's TicketPlayerCard property feeds the @PlayerCard parameter. The
                ' names differ here, unlike most of the other fields.
                sqlComm.Parameters.Add("@PlayerCard", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.TicketPlayerCard)

                sqlComm.Parameters.Add("@FPP_Number", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.FPP_Number)
                sqlComm.Parameters.Add("@MetaToken", SqlDbType.NVarChar).Value = CommonUtilities.DBHelper.CheckSqlString(Ticket.MetaToken)

                ' Like @CheckEmployeeTime, @IsDashPass is sent only when the caller passes True.
                If IsDashPass Then sqlComm.Parameters.Add("@IsDashPass", SqlDbType.Bit).Value = True

                ' Any priority below 1 is sent as 0. For example, -3 is sent as 0, while 2 goes
                ' through CheckSqlInt and is sent as 2.
                If Ticket.RequestPriority < 1 Then
                    sqlComm.Parameters.Add("@RequestPriority", SqlDbType.Int).Value = 0
                Else
                    sqlComm.Parameters.Add("@RequestPriority", SqlDbType.Int).Value = CommonUtilities.DBHelper.CheckSqlInt(Ticket.RequestPriority)

                End If
                'chek the property id.
                _PropertyID = CInt(CommonUtilities.ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))

                ' PropertyID is read from config on every call, with "1" as the default.
                ' @PropertyID is sent only for values above 1, so the default property sends no
                ' such parameter. A non-numeric config value makes CInt throw, and the outer Catch
                ' then returns 0.
                If _PropertyID > 1 Then
                    sqlComm.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                ' This later assignment overrides the 1000 set earlier. The command timeout that
                ' takes effect is 10000 seconds.
                sqlComm.CommandTimeout = 10000
                If String.IsNullOrEmpty(ConnectionString) = False Then
                    ' An explicit connection string points this one command at another database.
                    ' The same string is later passed on to the custom field save, but not to the
                    ' services or damages saves.
                    sqlComm.Connection = New SqlClient.SqlConnection(ConnectionString)
                End If
                ' The procedure's first result table carries ParkingTransID on its first row. A
                ' second table, when present, carries error details.
                ds = GetDataSetFromCommand(sqlComm)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then

                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The ID is read only from the first row. CInt narrows it to an
                            ' Integer before it is stored in the Long RetVal.
                            RetVal = CInt(ds.Tables(0).Rows(0)("ParkingTransID"))

                            ' Only a positive ID counts as a successful insert and triggers the
                            ' follow-up saves. Zero or a negative value goes to the
                            ' error-reporting branch below.
                            If RetVal > 0 Then
                                blnOK = True

                                'Now write services if they were selected
                                'If the ticket has services passed on it to save them
                                If Not Ticket.Services Is Nothing Then
                                    ' Prebooked services are filtered out, so only services added
                                    ' with this ticket are written against the new ParkingTransID.
                                    ' If every service is prebooked, UpdateTicketServices is still
                                    ' called with an empty list.
                                    If Ticket.Services.Count > 0 Then
                                        Dim serDal As New RatesHandler.ServicesDAL
                                        Try
                                            'Update Services
                                            serDal.UpdateTicketServices(RetVal, Ticket.Services.Where(Function(s) s.IsPrebooked = False).ToList, "")
                                        Catch ex4 As Exception
                                            ' A services failure is only logged. RetVal keeps the
                                            ' new ID, so the ticket counts as saved even without
                                            ' its services.
                                            _log.Error($"An error ocurred on method {NameOf(SaveNewTicket)}, TicketDAL. Saving Services ", ex4)
                                        Finally
                                            serDal = Nothing
                                        End Try
                                    End If
                                End If


                                'Save damages if the ticket has any
                                If Not Ticket.Damages Is Nothing Then
                                    If Ticket.Damages.Count > 0 Then
                                        ' Damages are keyed by TicketNumber rather than the new
                                        ' ParkingTransID. A failure here is logged and does not
                                        ' undo the ticket.
                                        Try
                                            'Update or remove damages
                                            AddOrDeleteTicketDamages(Ticket.TicketNumber, Ticket.Damages, [Enums].Actions.Add)
                                        Catch ex As Exception
                                            _log.Error($"An error ocurred on method {NameOf(SaveNewTicket)}, TicketDAL. Saving damages ", ex)
                                        End Try
                                    End If
                                End If

                                'save custom fields
                                If Not Ticket.ParkingCustom Is Nothing Then
                                    ' Custom fields are saved only if at least one listed text
                                    ' field is non-empty or the binary field is set. Or does not
                                    ' short-circuit, so every operand is evaluated, including the
                                    ' CStr conversions of the pickup dates.
                                    If Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField0) Or Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField1) Or
                                  Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField2) Or Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField3) Or
                                  Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField4) Or Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField5) Or
                                  Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField6) Or Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField7) Or
                                  Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField8) Or Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField9) Or
                                  Not String.IsNullOrEmpty(Ticket.ParkingCustom.CustomField10) Or Not String.IsNullOrEmpty(Ticket.ParkingCustom.CashCardNumber) Or
                                  Not String.IsNullOrEmpty(Ticket.ParkingCustom.CheckNumber) Or Not String.IsNullOrEmpty(Ticket.ParkingCustom.PatronID) Or
                                  Ticket.ParkingCustom.CustomBinaryField0 IsNot Nothing Or Not String.IsNullOrEmpty(CStr(Ticket.ParkingCustom.PickupAssignmentDateTime)) Or
                                  Not String.IsNullOrEmpty(CStr(Ticket.ParkingCustom.PickupCreateDateTime)) Or
                                  Not String.IsNullOrEmpty(CStr(Ticket.ParkingCustom.PickupDateTime)) Then
                                        Dim aDal As New CustomHandler.ParkingCustomDAL
                                        Try
                                            ' Setting the new ParkingTransID on the caller's
                                            ' ParkingCustom object links the custom row to the
                                            ' ticket just created. This must happen before
                                            ' AddUpdateOrDeleteParkingCustom runs.
                                            Ticket.ParkingCustom.ParkingTransID = RetVal

                                            If Not aDal.AddUpdateOrDeleteParkingCustom(Ticket.ParkingCustom, [Enums].Actions.Add, Nothing, ConnectionString) Then
                                                ' A False return is logged without an exception,
                                                ' separately from the thrown errors caught below.
                                                _log.Error($"An error ocurred on method {NameOf(aDal.AddUpdateOrDeleteParkingCustom)}, TicketDAL. Saving Custom Fields ")
                                            End If

                                        Catch ex3 As Exception
                                            _log.Error($"An error ocurred on method {NameOf(SaveNewTicket)}, TicketDAL. Saving Custom Fields ", ex3)
                                        Finally
                                            aDal = Nothing
                                        End Try


                                    End If
                                End If

                            Else
                                'If RetVal < 1 Then ParkingTransID is 0. This happens when a validity has ticket is returned <> 0
                                blnOK = False

                                'Uppss an error. Report it
                                If ds.Tables.Count > 1 Then
                                    ' The error table is read only when present and non-empty. Its
                                    ' columns ErrorNumber, ErrorSeverity, ErrorState,
                                    ' ErrorProcedure, ErrorLine and ErrorMessage are copied into
                                    ' one log line. In this branch RetVal holds the non-positive
                                    ' value the procedure returned.
                                    If ds.Tables(1).Rows.Count > 0 Then
                                        _log.Error($"An error ocurred on method {NameOf(SaveNewTicket)}, SaveNewTicket. ErrorNumer:{CStr(ds.Tables(1).Rows(0)("ErrorNumber"))}, Severity:{CStr(ds.Tables(1).Rows(0)("ErrorSeverity"))}, State:{CStr(ds.Tables(1).Rows(0)("ErrorState"))}, Procedure:{CStr(ds.Tables(1).Rows(0)("ErrorProcedure"))}, Line:{CStr(ds.Tables(1).Rows(0)("ErrorLine"))}, Message:{CStr(ds.Tables(1).Rows(0)("ErrorMessage"))} ")
                                    End If
                                End If
                            End If
                        Else
                            ' The procedure returned a table but no rows, so RetVal stays 0.
                            blnOK = False
                            _log.Error($"An error ocurred on method {NameOf(SaveNewTicket)}, TicketDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")
                        End If
                    Else
                        ' The dataset came back with no tables at all. RetVal stays 0 and no error
                        ' details are available to log.
                        blnOK = False
                        _log.Error($"An error ocurred on method {NameOf(SaveNewTicket)}, TicketDAL. DS.Tables = 0, expecting > 0 ")
                    End If
                Else
                    ' The dataset itself is Nothing. RetVal stays 0, and this message tells this
                    ' case apart from the empty-table cases above.
                    blnOK = False
                    _log.Error($"An error ocurred on method {NameOf(SaveNewTicket)}, TicketDAL. DS variable is nothing")
                End If
            Catch ex As Exception
                ' Any exception that reaches this point sets the result to 0, even if the
                ' procedure had already returned an ID. The per-section Try blocks above keep
                ' services, damages and custom field errors from reaching here.
                _log.Error($"An error ocurred on method {NameOf(SaveNewTicket)}, ValetHandler.", ex)
                RetVal = 0

            Finally

                ' The dataset and command are released on every path, including after an
                ' exception.
                If ds IsNot Nothing Then
                    ds.Dispose()
                End If
                ds = Nothing

                If sqlComm IsNot Nothing Then
                    sqlComm.Dispose()
                End If
                sqlComm = Nothing
            End Try

            ' A positive value is the new ParkingTransID. Every failure path returns 0, except
            ' when the procedure itself returns a negative ID, which is returned unchanged.
            Return RetVal

        End Function

    End Class

End Namespace
