' Looks up valet tickets and requests by running stored procedures through the GenericDALv2 base
' helpers and mapping their result tables onto TicketInformation and related objects. The
' single-ticket lookups all call one arrival-info procedure with one identifying parameter each.
' They take the first row of the first table as the ticket, the first row of the second table as
' its ParkingCustom and, in most of them, the whole third table as its Damages. The request,
' assignment, guest-type and count methods follow the same pattern: build a command, add each
' optional parameter only when its value is set, add @PropertyID only when the configured
' PropertyID is above 1, run it, then dispose the command. Most methods log failures to _log and
' return Nothing or 0 instead of throwing; the paged vehicle search alone logs and rethrows.
Imports System.Data.SqlClient
Imports CommonUtilities

Namespace ValetHandler
    Partial Public Class TicketsDAL
        Inherits GenericDALv2(Of BRAMEVEX_Objects.TicketInformation)

#Region " Compound "

        Public Function RetrieveTicketByReservation(ByVal ReservationNumber As String) As BRAMEVEX_Objects.TicketInformation

            ' Stays Nothing unless the first table has a row, which is how callers tell a miss
            ' from a hit.
            Dim ti As BRAMEVEX_Objects.TicketInformation = Nothing

            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try

                ' Every single-ticket lookup in this file uses this same procedure name; they
                ' differ only in the one named parameter each supplies.
                cmd = New SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@ReservationNumber", CObj(ReservationNumber)))

                ds = MyBase.GetDataSetFromCommand(cmd)
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' Only the first mapped row is kept; any further rows in the first
                            ' table are ignored.
                            ti = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.TicketInformation)(ds.Tables(0))(0)
                        End If
                        If ds.Tables.Count > 1 Then
                            If ds.Tables(1).Rows.Count > 0 Then
                                ti.ParkingCustom = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingCustom)(ds.Tables(1))(0)
                            End If
                        End If
                        If ds.Tables.Count > 2 Then
                            If ds.Tables(2).Rows.Count > 0 Then
                                ' Damages takes the whole third table rather than its first row,
                                ' so a ticket can carry several damage records.
                                ti.Damages = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingDamage)(ds.Tables(2))
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Any exception, whether from the database or from mapping, is logged with the
                ' method name and the result is forced to Nothing, so callers never see the
                ' exception itself.
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByReservation"), ex)
                ti = Nothing
            Finally
                ' Finally runs on both success and failure, so the command and the data set are
                ' disposed whichever path was taken.
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return ti

        End Function

        Public Function RetrieveTicketByParkingTransID(ByVal ParkingTransID As Long, Optional ByVal connstr As String = "") As BRAMEVEX_Objects.TicketInformation

            Dim ti As BRAMEVEX_Objects.TicketInformation = Nothing

            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try

                cmd = New SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@ParkingTransID", CObj(ParkingTransID)))
                ' CommandTimeout is in seconds, so 10000 allows about 2 hours 47 minutes before
                ' the client gives up; no other lookup in this file sets it.
                cmd.CommandTimeout = 10000
                If Not String.IsNullOrEmpty(connstr) Then
                    cmd.Connection = New SqlConnection(connstr)
                End If

                ds = MyBase.GetDataSetFromCommand(cmd)
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ti = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.TicketInformation)(ds.Tables(0))(0)
                            ' Nested inside the row check, so ParkingCustom is read only when a
                            ' ticket was found; this method never reads a third table, so Damages
                            ' is not filled from one.
                            If ds.Tables.Count > 1 Then
                                If ds.Tables(1).Rows.Count > 0 Then
                                    ti.ParkingCustom = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingCustom)(ds.Tables(1))(0)
                                End If
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByParkingTransID"), ex)
                ti = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return ti

        End Function


        ''' <summary>
        ''' Looks up by external ticket number with the same three-table read. A non-empty connstr
        ''' is handed to the GetDataSetFromCommand overload that takes a connection string, not set
        ''' on the command.
        ''' </summary>
        Public Function RetrieveTicketByExternalTicketNumber(ByVal ExternalTicketNumber As String, Optional ByVal connstr As String = "") As BRAMEVEX_Objects.TicketInformation

            Dim ti As BRAMEVEX_Objects.TicketInformation = Nothing

            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try

                cmd = New SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@ExternalTicketNumber", CObj(ExternalTicketNumber)))

                ' PropertyID comes from configuration with "1" as the default and is written to
                ' the shared _PropertyID field; it is reread on every call, so a changed setting
                ' takes effect on the next lookup.
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                ' @PropertyID is sent only when the setting is above 1, so with the default of 1
                ' the procedure gets no property parameter at all. Example: a setting of "3" adds
                ' @PropertyID = 3, while "1" adds nothing.
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                ' Nothing and "" both count as no connection string and pick the single-argument
                ' overload.
                If Not String.IsNullOrEmpty(connstr) Then
                    ds = MyBase.GetDataSetFromCommand(cmd, connstr)
                Else
                    ds = MyBase.GetDataSetFromCommand(cmd)
                End If

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ti = New BRAMEVEX_Objects.TicketInformation
                            ti = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.TicketInformation)(ds.Tables(0))(0)
                        End If
                        If ds.Tables.Count > 1 Then
                            If ds.Tables(1).Rows.Count > 0 Then
                                ti.ParkingCustom = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingCustom)(ds.Tables(1))(0)
                            End If
                        End If

                        If ds.Tables.Count > 2 Then
                            If ds.Tables(2).Rows.Count > 0 Then
                                ti.Damages = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingDamage)(ds.Tables(2))
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByExternalTicketNumber"), ex)
                ti = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return ti

        End Function

        ''' <summary>
        ''' Same three-table read as the external-ticket lookup, matched on phone number instead,
        ''' with the same PropertyID and connection-string handling.
        ''' </summary>
        Public Function RetrieveTicketByPhoneNumber(ByVal PhoneNumber As String, Optional ByVal connstr As String = "") As BRAMEVEX_Objects.TicketInformation

            Dim ti As BRAMEVEX_Objects.TicketInformation = Nothing

            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try

                cmd = New SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@PhoneNumber", CObj(PhoneNumber)))

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                If Not String.IsNullOrEmpty(connstr) Then
                    ds = MyBase.GetDataSetFromCommand(cmd, connstr)
                Else
                    ds = MyBase.GetDataSetFromCommand(cmd)
                End If

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ti = New BRAMEVEX_Objects.TicketInformation
                            ti = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.TicketInformation)(ds.Tables(0))(0)
                        End If
                        If ds.Tables.Count > 1 Then
                            If ds.Tables(1).Rows.Count > 0 Then
                                ti.ParkingCustom = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingCustom)(ds.Tables(1))(0)
                            End If
                        End If

                        If ds.Tables.Count > 2 Then
                            If ds.Tables(2).Rows.Count > 0 Then
                                ti.Damages = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingDamage)(ds.Tables(2))
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByPhoneNumber"), ex)
                ti = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return ti

        End Function


        ''' <summary>
        ''' Same pattern again, matched on MetaToken.
        ''' </summary>
        Public Function RetrieveTicketByMetaToken(ByVal MetaToken As String, Optional ByVal connstr As String = "") As BRAMEVEX_Objects.TicketInformation

            Dim ti As BRAMEVEX_Objects.TicketInformation = Nothing

            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try

                cmd = New SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@MetaToken", CObj(MetaToken)))

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                If Not String.IsNullOrEmpty(connstr) Then
                    ds = MyBase.GetDataSetFromCommand(cmd, connstr)
                Else
                    ds = MyBase.GetDataSetFromCommand(cmd)
                End If

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ti = New BRAMEVEX_Objects.TicketInformation
                            ti = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.TicketInformation)(ds.Tables(0))(0)
                        End If
                        If ds.Tables.Count > 1 Then
                            If ds.Tables(1).Rows.Count > 0 Then
                                ti.ParkingCustom = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingCustom)(ds.Tables(1))(0)
                            End If
                        End If

                        If ds.Tables.Count > 2 Then
                            If ds.Tables(2).Rows.Count > 0 Then
                                ti.Damages = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingDamage)(ds.Tables(2))
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByMetaToken"), ex)
                ti = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return ti

        End Function

        ''' <summary>
        ''' Same pattern again, matched on FPP_Number.
        ''' </summary>
        Public Function RetrieveTicketByFPPNumber(ByVal FPP_Number As String, Optional ByVal connstr As String = "") As BRAMEVEX_Objects.TicketInformation

            Dim ti As BRAMEVEX_Objects.TicketInformation = Nothing

            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing

            Try

                cmd = New SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlParameter("@FPP_Number", CObj(FPP_Number)))

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                If Not String.IsNullOrEmpty(connstr) Then
                    ds = MyBase.GetDataSetFromCommand(cmd, connstr)
                Else
                    ds = MyBase.GetDataSetFromCommand(cmd)
                End If

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ti = New BRAMEVEX_Objects.TicketInformation
                            ti = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.TicketInformation)(ds.Tables(0))(0)
                        End If
                        If ds.Tables.Count > 1 Then
                            If ds.Tables(1).Rows.Count > 0 Then
                                ti.ParkingCustom = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingCustom)(ds.Tables(1))(0)
                            End If
                        End If

                        If ds.Tables.Count > 2 Then
                            If ds.Tables(2).Rows.Count > 0 Then
                                ti.Damages = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.ParkingDamage)(ds.Tables(2))
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByFPPNumber"), ex)
                ti = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return ti

        End Function


        ''' <summary>
        ''' Returns the incoming requests list for the valet app, optionally narrowed to one parking
        ''' transaction and/or parked area. A supplied conn is attached to the command; disposing a
        ''' SqlCommand does not close its connection, so conn stays the caller's to close. Returns
        ''' Nothing, not an empty list, when there are no rows or the call fails.
        ''' </summary>
        Public Function RetrieveRequests(ByVal ParkingTransID As Long, Optional ByVal ParkedAreaID As Long = -1, Optional conn As SqlConnection = Nothing) As List(Of BRAMEVEX_Objects.TicketInformation)
            Dim req As List(Of BRAMEVEX_Objects.TicketInformation) = Nothing
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try
                cmd = New SqlCommand("val.[RetrieveIncomingRequests]")
                If conn IsNot Nothing Then
                    cmd.Connection = conn
                End If
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                ' @ForValetApp is always sent as True here; RetrieveAssignedRequests calls the
                ' same procedure without it.
                cmd.Parameters.Add(New SqlParameter("@ForValetApp", CObj(True)))

                ' Comparing a Long with Nothing compares it with 0, so ParkingTransID = 0 means no
                ' transaction filter.
                If ParkingTransID <> Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@ParkingTransID", CObj(ParkingTransID)))
                End If
                ' The default of -1 leaves the area unfiltered; 0 and above are sent as a real
                ' filter.
                If ParkedAreaID > -1 Then
                    cmd.Parameters.Add(New SqlParameter("@ParkedAreaID", CObj(ParkedAreaID)))
                End If

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                ds = MyBase.GetDataSetFromCommand(cmd)
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' All rows are kept, one TicketInformation per request row.
                            req = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.TicketInformation)(ds.Tables(0))
                        End If
                    End If
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveRequests"), ex)
                req = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                End If
                ds = Nothing
            End Try
            Return req
        End Function

        Public Function RetrieveAssignedRequests(ByVal EmployeeID As Long) As List(Of BRAMEVEX_Objects.TicketInformation)
            Dim req As List(Of BRAMEVEX_Objects.TicketInformation) = Nothing
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("val.[RetrieveIncomingRequests]")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                ' EmployeeID 0 equals Nothing for a Long, so 0 sends no employee filter at all
                ' rather than a filter for employee 0.
                If EmployeeID <> Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@EmployeeID", CObj(EmployeeID)))
                End If

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                req = MyBase.GetListFromCommand(Of BRAMEVEX_Objects.TicketInformation)(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveAssignedRequests"), ex)
                req = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing

            End Try
            Return req
        End Function

        Public Function AssignRequestToEmployeeByPTID(ByVal ParkingTransID As Long, ByVal EmployeeID As Integer, ByVal Username As String) As Integer
            Dim assign As Integer = Nothing
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("val.[AssignVehicleToEmployeeByPTID]")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                ' ParkingTransID 0 is treated as unset and the parameter is omitted.
                If ParkingTransID <> Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@ParkingTransID", CObj(ParkingTransID)))
                End If

                ' Only positive employee IDs are sent; 0 or a negative value omits the parameter.
                If EmployeeID > 0 Then
                    cmd.Parameters.Add(New SqlParameter("@EmployeeID", CObj(EmployeeID)))
                End If

                ' In Visual Basic, comparing a string with "" treats Nothing as equal to "", so
                ' both a null and an empty Username leave @Username off.
                If Username <> "" Then
                    cmd.Parameters.Add(New SqlParameter("@Username", CObj(Username)))
                End If

                assign = MyBase.GetValueFromCommand(cmd)

            Catch ex As Exception
                ' Failure is only logged, so the caller receives 0 rather than an exception.
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "AssignRequestToEmployeeByPTID"), ex)
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return assign
        End Function

        ''' <summary>
        ''' Fetches one request as a single TicketInformation through GetItemFromCommand, optionally
        ''' limited to a parked area; this code applies no ordering of its own. Returns Nothing on
        ''' failure.
        ''' </summary>
        Public Function GetNextRequest(ByVal EmployeeID As Integer, Optional ByVal ParkedAreaID As Long = -1) As BRAMEVEX_Objects.TicketInformation
            Dim onerequest As BRAMEVEX_Objects.TicketInformation
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("val.[GetNextRequest]")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                ' The employee filter is sent only for positive IDs, and the area filter only for
                ' 0 or above, with -1 meaning any area.
                If EmployeeID > 0 Then
                    cmd.Parameters.Add(New SqlParameter("@EmployeeID", CObj(EmployeeID)))
                End If
                If ParkedAreaID > -1 Then
                    cmd.Parameters.Add(New SqlParameter("@ParkedAreaID", CObj(ParkedAreaID)))
                End If

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                onerequest = MyBase.GetItemFromCommand(Of BRAMEVEX_Objects.TicketInformation)(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "GetNextRequest"), ex)
                onerequest = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            Return onerequest
        End Function

#Region "Check-in Ticket Functions"

        ''' <summary>
        ''' Retrieves the Ticket Guest Type based on the given ticket number.
        ''' </summary>
        ''' <param name="TicketNumber">Ticket number to find Ticket match.</param>
        ''' <returns>Returns a Ticket's GuestType if found; otherwise it returns Nothing.</returns>
        Public Function RetrieveTicketGuestType(ByVal TicketNumber As String) As BRAMEVEX_Objects.GuestType
            ' Stays Nothing on failure. A Nothing TicketNumber makes Regex.Replace throw
            ' ArgumentNullException, which the Catch also turns into Nothing.
            Dim GType As BRAMEVEX_Objects.GuestType

            Try
                ' The ticket prefix (leading non-digits) is dropped first, so "VP0123" gives 123.
                ' Val then reads the leading numeric part, ignoring spaces, so "1234X" becomes
                ' 1234. Its Double result is rounded into the Long.
                Dim tNumber As Long = Val(System.Text.RegularExpressions.Regex.Replace(TicketNumber, "^\D+", ""))

                Dim cmd As New SqlCommand("val.RetrieveTicketGuestTypeByRange")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                ' Sent as BigInt to match the Long produced above. A ticket with no digits, such
                ' as "ABC", is stripped to "", which Val reads as 0, so the range lookup then runs
                ' for ticket 0.
                cmd.Parameters.Add("@TicketNumber", SqlDbType.BigInt).Value = CObj(tNumber)

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                GType = MyBase.GetItemFromCommand(Of BRAMEVEX_Objects.GuestType)(cmd)

            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketGuestType"), ex)
                GType = Nothing

            End Try

            Return GType

        End Function

        ''' <summary>
        ''' Returns the scalar the procedure produces, filtered by property when PropertyID is above
        ''' 1. Failure returns 0, so callers cannot tell an error from zero parked vehicles.
        ''' </summary>
        Public Function RetrieveCurrentlyParkedVehicleAmount() As Integer
            Dim _Num As Integer
            Try
                Dim cmd As New SqlCommand("val.RetrieveCurrentlyParkedVehicleAmount")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                _Num = MyBase.GetValueFromCommand(cmd)

            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveCurrentlyParkedVehicleAmount"), ex)
                _Num = 0

            End Try

            Return _Num

        End Function


#Region "Check-Out Ticket Functions"

        ''' <summary>
        ''' Retrieves parked vehicles for All Time (Currently & History Veh Det) or Currently parked (Current Veh Det) regarding the given page size and page number.
        ''' </summary>
        ''' <param name="PageNumber">Page number to retrieve.</param>
        ''' <param name="PageSize">Page Size used to return records.</param>
        ''' <param name="BeginDate">Begin date to filter by Checkout DateTime (ParkedDateTime column).</param>
        ''' <param name="EndDate">End Date to filter by Checkout DateTime (ParkedDateTime column).</param>
        ''' <param name="SortFields">Column names for sorting of records. Note: In stored procedure,  a qualified name should be used for a given column name along with its table or table alias name.</param>
        ''' <param name="SortOrder">Direction or order to sort columns (Ascending/Descending).</param>
        ''' <param name="RecordCount">The total count (number) of records found for all pages.</param>
        Public Function RetrieveAllTimeOrCurrentlyParkedVehicles(ByVal TicketNumber As String, ByVal HotelRoomNumber As String, ByVal License As String,
                                                                 ByVal ModelDesc As String, ByVal MakeDesc As String, ByVal ColorDesc As String,
                                                                 ByVal ParkedAreaID As Integer, ByVal GuestTypeID As Integer, ByVal FirstName As String,
                                                                 ByVal LastName As String, ByVal AllTimeOrCurrently As String, ByVal BeginDate As String,
                                                                 ByVal EndDate As String, ByVal PageNumber As Integer, ByVal PageSize As Integer,
                                                                 ByVal SortFields As String, ByVal SortOrder As String, ByRef RecordCount As Integer,
                                                                 Optional ByVal PhoneNumber As String = "") As List(Of BRAMEVEX_Objects.TicketInformation)

            ' Starts as an empty list rather than Nothing, so a search with no matching rows
            ' returns an empty list. It becomes Nothing only on the exception path, which rethrows
            ' anyway.
            Dim Tickets As New List(Of BRAMEVEX_Objects.TicketInformation)
            Dim ds As DataSet
            Dim cmd As New SqlCommand("val.[RetrieveAllTimeOrCurrentlyParkedVehicles]")

            Try

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                ' Each text filter is added only when non-empty and each integer filter only when
                ' not -1, so unused search fields never reach the procedure.
                If Not String.IsNullOrEmpty(TicketNumber) Then cmd.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
                If Not String.IsNullOrEmpty(HotelRoomNumber) Then cmd.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar).Value = HotelRoomNumber
                If Not String.IsNullOrEmpty(License) Then cmd.Parameters.Add("@License", SqlDbType.NVarChar).Value = License
                If Not String.IsNullOrEmpty(ModelDesc) Then cmd.Parameters.Add("@ModelDesc", SqlDbType.NVarChar).Value = ModelDesc
                If Not String.IsNullOrEmpty(MakeDesc) Then cmd.Parameters.Add("@MakeDesc", SqlDbType.NVarChar).Value = MakeDesc
                If Not String.IsNullOrEmpty(ColorDesc) Then cmd.Parameters.Add("@ColorDesc", SqlDbType.NVarChar).Value = ColorDesc
                ' -1 is the "any" value for area and guest type; 0 would be sent as a real filter.
                If Not (ParkedAreaID = -1) Then cmd.Parameters.Add("@ParkedAreaID", SqlDbType.Int).Value = ParkedAreaID
                If Not (GuestTypeID = -1) Then cmd.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = GuestTypeID
                If Not String.IsNullOrEmpty(LastName) Then cmd.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = LastName
                If Not String.IsNullOrEmpty(FirstName) Then cmd.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = FirstName

                ' Always sent. A Nothing value makes the Equals call below throw, which is logged
                ' and rethrown.
                cmd.Parameters.Add("@AllTimeOrCurrently", SqlDbType.NVarChar).Value = AllTimeOrCurrently
                ' The date range is added only for the exact, case-sensitive value "HISTORY";
                ' "history" or any other value sends no dates.
                If AllTimeOrCurrently.Equals("HISTORY") Then
                    cmd.Parameters.Add("@BeginDate", SqlDbType.NVarChar).Value = BeginDate
                    cmd.Parameters.Add("@EndDate", SqlDbType.NVarChar).Value = EndDate
                End If

                ' Page number is always sent; page size is omitted when it is -1.
                cmd.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
                If Not (PageSize = -1) Then cmd.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize

                ' Set Sort Fields & Order.
                ' Note: If sorting is not included in the SP by default as with Customer ID, there is no need to pass these parameters in.
                ' Otherwise, it is required if a sorting is needed on any of the returned fields.

                ' This flag is to set to 1 in order to return record count. Otherwise, This flag can be omitted or set to -1.
                cmd.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1

                ' Both sort parameters depend on SortFields. SortOrder is sent alongside it even
                ' if SortOrder is empty, and is dropped when SortFields is empty even if SortOrder
                ' is set.
                If Not String.IsNullOrEmpty(SortFields) Then cmd.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
                If Not String.IsNullOrEmpty(SortFields) Then cmd.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder
                ' Output parameter that carries the total count across all pages; its value is
                ' read back once the query has run.
                cmd.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If (_PropertyID > 1) Then cmd.Parameters.Add(New SqlParameter("@PropertyID", System.Data.SqlDbType.Int)).Value = _PropertyID

                ' Added last; order does not matter because every parameter is bound by name to
                ' the stored procedure.
                If Not String.IsNullOrEmpty(PhoneNumber) Then cmd.Parameters.Add("@PhoneNumber", SqlDbType.NVarChar).Value = PhoneNumber

                ds = MyBase.GetDataSetFromCommand(cmd)
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' Replaces the initial empty list only when rows came back.
                            Tickets = ConnectionHelper.ConvertToList(Of BRAMEVEX_Objects.TicketInformation)(ds.Tables(0))
                        End If
                    End If
                End If

                ' RecordCount is ByRef, so when the output is DBNull it keeps whatever value the
                ' caller passed in.
                If Not IsDBNull(cmd.Parameters("@pRecordCount").Value) Then
                    RecordCount = CInt(cmd.Parameters("@pRecordCount").Value)
                End If

            Catch ex As Exception
                ' Unlike the other methods in this file, the error is logged and then rethrown, so
                ' callers must handle it; the Nothing assigned here is never returned.
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveAllTimeOrCurrentlyParkedVehicles"), ex)
                Tickets = Nothing
                Throw
            Finally
                ' ds is still Nothing if the failure came before GetDataSetFromCommand returned,
                ' hence the check before disposing.
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If

                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try

            Return Tickets

        End Function

#End Region

#End Region

#End Region

    End Class
End Namespace
