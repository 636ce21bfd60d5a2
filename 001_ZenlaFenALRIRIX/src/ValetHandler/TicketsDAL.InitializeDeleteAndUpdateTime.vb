' Builds a new valet ticket from guest-type, rate, area and state defaults, deletes a ticket
' through a stored procedure, and changes one of a ticket's date/time values through another
' stored procedure. The initializer draws on the guest-type, rate, area and application DALs. It
' falls back to the default guest type and to the local clock when lookups come up empty or fail.
' The delete and update methods run their procedures through the GetDataSetFromCommand and
' GetValueFromCommand helpers inherited from the generic base and report the outcome as a Boolean.
' Every failure is logged through _log; the initializer and the delete rethrow, while the update
' returns False.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ValetHandler
    Partial Public Class TicketsDAL
        Inherits GenericDALv2(Of TicketInformation)

        ''' <summary>
        ''' Returns an unsaved ticket that has its number, guest type, rate, request priority, area,
        ''' license state and arrival time filled in. Any exception from a lookup is logged and
        ''' rethrown, so callers never get a half-built ticket back.
        ''' </summary>
        Public Function InitializeNewTicketByGuestType(GuestTypeID As Integer, AreaID As Integer,
                                                       StateAbbrev As String, Optional ConnectionString As String = "") As TicketInformation
            Try
                Dim NewTicket As New TicketInformation

                ' Clear resets the ticket first, so any field that no lookup below fills keeps its
                ' cleared value.
                NewTicket.Clear()

                NewTicket.IsNewTicket = True

                Dim guestType As GuestType = Nothing
                Dim gtDal As ParkingHandler.GuestTypesDAL

                gtDal = New ParkingHandler.GuestTypesDAL()

                ' A GuestTypeID of zero or less skips the lookup. A lookup that returns Nothing
                ' also ends at the default guest type.
                If GuestTypeID > 0 Then
                    guestType = gtDal.RetrieveGuestType(GuestTypeID, ConnectionString)
                End If
                If guestType Is Nothing Then
                    guestType = gtDal.RetrieveDefaultGuestType(ConnectionString)
                End If

                ' If even the default guest type is missing, the ticket gets no number and no
                ' rate, and the rate step below is skipped.
                If guestType IsNot Nothing Then
                    With guestType

                        NewTicket.GuestTypeID = .GuestTypeID
                        NewTicket.GuestTypeDesc = .GuestTypeDesc
                        NewTicket.SystemGuestTypeID = .SystemGuestTypeID
                        NewTicket.SystemGuestTypeDesc = .SystemGuestTypeDesc

                        ' The number is the guest type's prefix followed by its next counter
                        ' value; for example, prefix "V" with next 1005 gives "V1005". Nothing
                        ' here advances the counter.
                        NewTicket.TicketNumber = String.Format("{0}{1}", .TicketPrefix, .TicketNext)
                        ' OriginalTicketNumber starts out equal to the generated number.
                        NewTicket.OriginalTicketNumber = NewTicket.TicketNumber

                        NewTicket.RateID = .DefaultRateID
                        NewTicket.RateDesc = .DefaultRateDesc
                    End With
                End If

                guestType = Nothing
                gtDal = Nothing

                ' This query is very dangerous as there's the possibility that it returns RateID = -1
                If NewTicket.RateID > 0 Then
                    Dim dalRate As RatesHandler.RatesDAL
                    Dim rate As Rate

                    dalRate = New RatesHandler.RatesDAL
                    ' Only the first element of the returned rates is used, and only its
                    ' RequestPriority is copied onto the ticket.
                    rate = dalRate.RetrieveRates(NewTicket.RateID, ConnectionString, "NORMAL", Nothing)(0)

                    If rate IsNot Nothing Then
                        NewTicket.RequestPriority = rate.RequestPriority
                    End If
                End If

                Dim dalArea As ParkingHandler.AreasDAL
                Dim area As Area

                dalArea = New ParkingHandler.AreasDAL()
                ' AreaID and AreaDesc are set together and only when the area is found. Otherwise
                ' the AreaID argument is not kept on the ticket.
                area = dalArea.RetrieveAreas(AreaID, ConnectionString)(0)
                If area IsNot Nothing Then
                    NewTicket.AreaID = AreaID
                    NewTicket.AreaDesc = area.AreaDesc
                End If

                area = Nothing
                dalArea = Nothing

                NewTicket.LicenseStateAbbrev = StateAbbrev

                Dim dal As SystemHandler.ApplicationsDAL

                dal = New SystemHandler.ApplicationsDAL()

                Dim dtNow As Date
                ' The server's clock is preferred. Any exception from that call falls back to the
                ' local Now(), so the ticket always gets an arrival time.
                Try
                    dtNow = dal.GetServerDateTime(Nothing, ConnectionString)
                Catch ex As Exception
                    dtNow = Now()
                Finally
                    dal = Nothing
                End Try

                NewTicket.ArrivalDateTime = dtNow
                NewTicket.IsNewTicket = True

                Return NewTicket

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", NameOf(InitializeNewTicketByGuestType)), ex)
                Throw
            End Try
        End Function

        Public Function DeleteTicket(ParkingTransID As Long, UserName As String, ByRef ErrorID As Integer) As Boolean
            Dim sqlCmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Dim retValue As Boolean
            Dim errN As Integer
            Try

                sqlCmd = New SqlCommand("val.DeleteTicket")

                sqlCmd.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = ParkingTransID
                ' @RowCount and @Identity are output parameters that the procedure fills. Only
                ' @RowCount is read after execution.
                sqlCmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlCmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlCmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                sqlCmd.CommandType = CommandType.StoredProcedure


                ds = MyBase.GetDataSetFromCommand(sqlCmd)

                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The procedure's first result set reports its outcome in the first
                            ' row, with ErrorNumber, ErrorSeverity, ErrorState, ErrorProcedure,
                            ' ErrorLine and ErrorMessage columns. Zero means the delete ran
                            ' without a database error.
                            errN = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))
                            If errN = 0 Then
                                ' If @RowCount were absent, retValue would keep its default of
                                ' False.
                                If sqlCmd.Parameters.Contains("@RowCount") Then
                                    If CInt(sqlCmd.Parameters("@RowCount").Value) > 0 Then
                                        retValue = True
                                    Else
                                        retValue = False
                                        ' A zero row count, for example when no ticket has that
                                        ' ParkingTransID, gives False with only a warning.
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                retValue = False
                                If ds.Tables(0).Rows.Count > 0 Then
                                    _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                             NameOf(DeleteTicket), CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")),
                                                             CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")),
                                                             CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                                End If
                            End If
                        Else
                            retValue = False
                            _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", NameOf(DeleteTicket)))
                        End If
                    Else
                        retValue = False
                        _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. DS.Tables = 0, expecting > 0 ", NameOf(DeleteTicket)))
                    End If
                Else
                    retValue = False
                    _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. DS variable is nothing", NameOf(DeleteTicket)))
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, TicketDAL.", NameOf(DeleteTicket)), ex)
                retValue = False
                ' The exception propagates, so the False set just above is never returned to the
                ' caller.
                Throw
            Finally
                ' The command and dataset are disposed on every path, including when the exception
                ' is rethrown.
                If Not sqlCmd Is Nothing Then
                    sqlCmd.Dispose()
                End If
                sqlCmd = Nothing
                If Not ds Is Nothing Then
                    ds.Dispose()
                End If
                ds = Nothing
            End Try

            Return retValue
        End Function

        ''' <summary>
        ''' Runs val.UpdateTicketDateTime. WhichDT is passed through unchanged to tell the procedure
        ''' which date/time to change. Returns True only when the procedure's scalar result reads
        ''' exactly "1".
        ''' </summary>
        Public Function UpdateTicketDateTimeByPTID(ParkingTransID As Long, WhichDT As String, NewDT As DateTime, EmployeeID As String, LocationID As String) As Boolean
            Dim retValue As Boolean = False
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("val.UpdateTicketDateTime")

                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = ParkingTransID
                cmd.Parameters.Add("@WhichDT", SqlDbType.NVarChar).Value = WhichDT
                ' An empty or missing LocationID is sent as location 1.
                If String.IsNullOrEmpty(LocationID) Then
                    LocationID = "1"
                End If
                ' LocationID and EmployeeID are strings bound to Int parameters, so they are
                ' converted when the command executes. A non-numeric value then throws, and the
                ' catch below turns that into False.
                cmd.Parameters.Add("@LocationID", SqlDbType.Int).Value = LocationID
                cmd.Parameters.Add("@NewDT", SqlDbType.DateTime).Value = NewDT
                cmd.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = EmployeeID

                Dim rValue As String = MyBase.GetValueFromCommand(cmd)


                ' Any other result, such as "0" or an empty value, counts as failure.
                If rValue = "1" Then
                    retValue = True
                Else
                    retValue = False
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", NameOf(UpdateTicketDateTimeByPTID)), ex)
                retValue = False
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            Return retValue
        End Function

    End Class
End Namespace
