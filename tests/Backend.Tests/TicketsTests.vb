Imports System.IO

''' <summary>
''' Group 5: ValetHandler.TicketsDAL (jobs J5.1-J5.13) against the SQL Server stand-in. Every test
''' makes its own tickets with unique numbers, so the tests run in any order and again on the same
''' database.
''' </summary>
Public Class TicketsTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test method, so this DAL object is never
    ''' shared between two tests.
    ''' </summary>
    Private ReadOnly dal As New ValetHandler.TicketsDAL()
    ''' <summary>
    ''' Letters locks this generator before each use because it is Shared by every instance,
    ''' System.Random must not be called from several threads at once, and xUnit may run test
    ''' classes in parallel.
    ''' </summary>
    Private Shared ReadOnly Rnd As New Random()

#Region "Helpers"

    ''' <summary>
    ''' Upper-cases NewTag's hex, so the result holds only digits and A to F, 8 characters by
    ''' default. A number such as "G5" &amp; Uid() is therefore 10 characters and differs from run
    ''' to run. NewTag cuts from a 32-character GUID string, so length cannot go above 32.
    ''' </summary>
    Private Shared Function Uid(Optional ByVal length As Integer = 8) As String
        Return NewTag(length).ToUpperInvariant()
    End Function

    ''' <summary>Random capital letters (ticket prefixes, space rows).</summary>
    Private Shared Function Letters(ByVal length As Integer) As String
        SyncLock Rnd
            ' Each character is "A" plus Rnd.Next(26), a value from 0 to 25, so every character
            ' falls in A to Z. Letters(4) picks one of 26^4 = 456,976 prefixes or space rows.
            Return New String(Enumerable.Range(0, length).Select(Function(i) ChrW(AscW("A"c) + Rnd.Next(26))).ToArray())
        End SyncLock
    End Function

    ''' <summary>Saves a new ticket (arrived 2026-01-02 10:05) through SaveNewTicket.</summary>
    Private Function SaveTicket(Optional ByVal configure As Action(Of TicketInformation) = Nothing) As TicketInformation
        ' Tests further down rely on this fixed arrival. The visual-search path in the photo tests
        ' is built from 2026-01-02 10:05 as "20260102" and "1005".
        Dim t As New TicketInformation With {.TicketNumber = "G5" & Uid(), .ArrivalDateTime = New DateTime(2026, 1, 2, 10, 5, 0)}
        ' configure runs before the save, so a test can override any field, TicketNumber and
        ' ArrivalDateTime included, and the override is what gets stored.
        If configure IsNot Nothing Then configure(t)
        ' The new ID is written back onto the same object, so callers read t.ParkingTransID.
        ' SaveNewTicket gives 0 when it refuses the save (see the number-in-use test), and the
        ' assert turns that into a failure here.
        t.ParkingTransID = dal.SaveNewTicket(t)
        Assert.True(t.ParkingTransID > 0, "SaveNewTicket gave 0")
        Return t
    End Function

    ''' <summary>A guest type seeded in prk.GuestTypes; returns its GuestTypeID.</summary>
    Private Shared Function SeedGuestType(ByVal prefix As String, ByVal start As Integer, ByVal systemGuestTypeID As Integer) As Integer
        ' The guest type covers numbers start to start+99, with the next number at start+7. For
        ' example, start 7456700 stores TicketStart 7456700, TicketEnd 7456799 and TicketNext
        ' 7456707. The first cell of the returned row is the new GuestTypeID.
        Return CInt(Table(String.Format("INSERT INTO prk.GuestTypes (GuestTypeDesc, SystemGuestTypeID, TicketPrefix, TicketStart, TicketEnd, TicketNext) " &
                                      "VALUES ('G5 {0}', {2}, '{0}', '{1}', '{3}', '{4}') RETURNING GuestTypeID", prefix, start, systemGuestTypeID, start + 99, start + 7)).Rows(0)(0))
    End Function

#End Region

#Region "J5.1 status checks"

    <Fact>
    Public Sub J5_1_StatusChecks_FollowATicketFromArrivalToDelivery()
        ' A freshly saved ticket counts as issued and not yet requested.
        Dim t = SaveTicket()
        Assert.True(dal.IsIssuedTicket(t.TicketNumber))
        Assert.False(dal.IsRequestedTicket(t.TicketNumber))

        ' Setting the request time through the timestamp call returns True and makes the ticket
        ' requested. The third argument carries an employee number, which the parked-time test
        ' reads back as ParkedByEmployeeID.
        Assert.True(dal.UpdateTicketDateTimeByPTID(t.ParkingTransID, "Request", Now.AddMinutes(-5), "7", "1"))
        Assert.True(dal.IsRequestedTicket(t.TicketNumber))
        ' The ticket is still unpaid, so it also counts as requested and unpaid.
        Assert.True(dal.IsRequestedUnpaidTicket(t.TicketNumber))
        ' This variant takes an open connection that the caller owns; the Using block closes it
        ' after the check.
        Using cn As New SqlConnection(ConnectionHelper.DefaultConnectionString)
            cn.Open()
            Assert.True(dal.IsRequestedTicketUsinConn(t.TicketNumber, cn))
        End Using
        ' Being requested does not make the ticket retrieved or paid; both checks stay False until
        ' the update below.
        Assert.False(dal.IsRetrievedTicket(t.TicketNumber))
        Assert.False(dal.IsPaidTicket(t.TicketNumber))

        ' The stored record is read back, given retrieval, payment and delivery times, and written
        ' in one UpdateTicket call. That single call moves the ticket through the last states.
        Dim stored = dal.RetrieveTicketByTicketNumber(t.TicketNumber)
        stored.RetrievalDateTime = Now.AddMinutes(-2)
        stored.IsPaid = True
        stored.DeliveryDateTime = Now.AddMinutes(-1)
        Assert.True(dal.UpdateTicket(stored, "g5"))

        Assert.True(dal.IsRetrievedTicket(t.TicketNumber))
        Assert.True(dal.IsDeliveredTicket(t.TicketNumber, ""))
        Assert.True(dal.IsPaidTicket(t.TicketNumber))
        ' Once retrieved and delivered the ticket is no longer issued, and because it is paid it
        ' drops out of requested-unpaid.
        Assert.False(dal.IsIssuedTicket(t.TicketNumber))
        Assert.False(dal.IsRequestedUnpaidTicket(t.TicketNumber))
    End Sub

    <Fact>
    Public Sub StatusChecks_FutureRequest_ReParked_Generated_Scrubbed()
        ' A request time one day ahead counts as a future request. The plain ticket saved on the
        ' next line has no request time, so its check is False.
        Dim future = SaveTicket(Sub(x) x.RequestDateTime = Now.AddDays(1))
        Assert.True(dal.IsRequestInTheFuture(future.TicketNumber))
        Assert.False(dal.IsRequestInTheFuture(SaveTicket().TicketNumber))

        ' The re-park check must match the transaction ID, the original ticket number and the
        ' guest name together. The same ticket with another name gives False, and so does a ticket
        ' that was never re-parked.
        Dim original = "O5" & Uid()
        Dim reparked = SaveTicket(Sub(x)
                                      x.OriginalTicketNumber = original
                                      x.ReparkDateTime = New DateTime(2026, 1, 2, 12, 0, 0)
                                      x.PostingGuestName = "Guest " & original
                                  End Sub)
        Assert.True(dal.IsReParkedTicket(reparked.ParkingTransID, original, "Guest " & original))
        Assert.False(dal.IsReParkedTicket(reparked.ParkingTransID, original, "Someone else"))
        Assert.False(dal.IsReParkedTicket(future.ParkingTransID, future.TicketNumber, ""))

        Dim generated = "G5" & Uid()
        ' No DAL call writes prk.GenerateTicketRequests, so the row goes in through SQL.
        ' IsGeneratedTicket finds that number but not an ordinary saved ticket.
        Table(String.Format("INSERT INTO prk.GenerateTicketRequests (TicketNumber) VALUES ('{0}')", generated))
        Assert.True(dal.IsGeneratedTicket(generated))
        Assert.False(dal.IsGeneratedTicket(future.TicketNumber))

        ' A scrub arrival goes in through the valet-app save with IsScrubArrival True, and
        ' IsScrubbedTicket is True for that number only.
        Dim scrub As New TicketInformation With {.TicketNumber = "S5" & Uid(), .ParkedSpace = "S1"}
        Assert.True(dal.InsertOrUpdateTicketFromValetApp(scrub, "g5", IsScrubArrival:=True) > 0)
        Assert.True(dal.IsScrubbedTicket(scrub.TicketNumber))
        Assert.False(dal.IsScrubbedTicket(future.TicketNumber))
    End Sub

#End Region

#Region "J5.2 ticket-number rules"

    <Fact>
    Public Sub J5_2_TicketNumberRules_PrefixRangeNextNumberAndGuestType()
        Dim prefix = Letters(4)
        ' NewId is at least 1,000,000, so NewId Mod 90000 runs from 0 to 89,999. Start therefore
        ' runs from 1,000,000 to 9,999,900 in steps of 100, and the 100-number blocks of two runs
        ' either coincide or do not overlap. For example, NewId 1234567 gives 64567, so start is
        ' 7,456,700.
        Dim start = (NewId() Mod 90000) * 100 + 1000000
        Dim id = SeedGuestType(prefix, start, 3)

        ' Start+5 and the end value start+99 both lie in the range, so both are valid. Start+100
        ' is one past TicketEnd, and "ZZ" can never equal a four-letter prefix.
        Assert.True(dal.IsTicketNumberValid(prefix & (start + 5), id))
        Assert.True(dal.IsTicketNumberValid(prefix & (start + 99), id))
        Assert.False(dal.IsTicketNumberValid(prefix & (start + 100), id))
        Assert.False(dal.IsTicketNumberValid("ZZ" & (start + 5), id))
        ' The next number is the prefix followed by the stored TicketNext, start+7 as seeded.
        Assert.Equal(prefix & (start + 7), dal.LookNextTicketNumber(id))

        ' The guest type is found from the ticket number alone, through its prefix and range.
        Dim gt = dal.RetrieveTicketGuestType(prefix & (start + 5))
        Assert.NotNull(gt)
        Assert.Equal(id, gt.GuestTypeID)
        Assert.Equal(prefix, gt.TicketPrefix)
    End Sub

    <Fact>
    Public Sub TicketNumberRules_UnknownGuestTypeThrows_AndAnUncoveredNumberHasNoGuestType()
        ' A guest-type ID that no row has makes both number calls throw. A number that no guest
        ' type covers gives Nothing instead.
        Assert.ThrowsAny(Of Exception)(Function() dal.IsTicketNumberValid("123", -5))
        Assert.ThrowsAny(Of Exception)(Function() dal.LookNextTicketNumber(-5))
        Assert.Null(dal.RetrieveTicketGuestType("X9999999999"))
    End Sub

#End Region

#Region "J5.3 find one ticket"

    <Fact>
    Public Sub J5_3_FindOneTicket_ByEachKey_WithItsCustomFieldsAndDamages()
        ' Every lookup key gets a unique value from Uid or NewId, so each lookup below can only
        ' match this ticket, even on a database holding earlier runs.
        Dim t As New TicketInformation With {.TicketNumber = "F5" & Uid(), .ParkedSpace = "A1", .License = "P" & Uid(6),
            .LicenseStateAbbrev = "NV", .Phone = "555" & NewId(), .VIPNumber = "VIP" & Uid(6), .ReservationNumber = "R" & Uid(),
            .GuestLastName = "Lane"}
        ' The valet-app save returns an Integer while ParkingTransID is Long, hence the CLng in
        ' the comparisons below.
        Dim id = dal.InsertOrUpdateTicketFromValetApp(t, "g5")
        Assert.True(id > 0)
        Assert.True(dal.AddOrDeleteTicketDamages(t.TicketNumber, New List(Of ParkingDamage) From {New ParkingDamage With {.DamageTypeID = 4, .DamageNotes = "dent", .Top = 3, .Left = 9}}, Enums.Actions.Add))
        ' Custom fields are written by a separate DAL with action 1, keyed on the new transaction
        ' ID. The ticket lookups then bring them back in ParkingCustom.
        Assert.True(New CustomHandler.ParkingCustomDAL().AddUpdateOrDeleteParkingCustom(New ParkingCustom With {.ParkingTransID = id, .CustomField3 = "c3"}, 1))

        Dim byNumber = dal.RetrieveTicketByTicketNumber(t.TicketNumber)
        Assert.Equal(CLng(id), byNumber.ParkingTransID)
        Assert.Equal("Lane", byNumber.GuestLastName)
        Assert.Equal("c3", byNumber.ParkingCustom.CustomField3)
        Assert.Equal("dent", Assert.Single(byNumber.Damages).DamageNotes)
        Using cn As New SqlConnection(ConnectionHelper.DefaultConnectionString)
            Assert.Equal(CLng(id), dal.RetrieveTicketByTicketNumberUsingConn(t.TicketNumber, cn).ParkingTransID)
        End Using
        ' The plate lookup also needs the state to match, so the same plate with CA gives Nothing.
        Assert.Equal(CLng(id), dal.RetrieveTicketByLicensePlate(t.License, "NV").ParkingTransID)
        Assert.Null(dal.RetrieveTicketByLicensePlate(t.License, "CA"))
        Assert.Equal(CLng(id), dal.RetrieveTicketByVIPNumber(t.VIPNumber).ParkingTransID)
        Assert.Equal(CLng(id), dal.RetrieveTicketByReservation(t.ReservationNumber).ParkingTransID)
        Assert.Equal(CLng(id), dal.RetrieveTicketByPhoneNumber(t.Phone).ParkingTransID)
        Assert.Equal(CLng(id), dal.RetrieveTicketTransID(t.TicketNumber))

        ' The lookup by transaction ID fills the custom fields but leaves Damages as Nothing,
        ' unlike the lookup by ticket number.
        Dim byTrans = dal.RetrieveTicketByParkingTransID(id)
        Assert.Equal(t.TicketNumber, byTrans.TicketNumber)
        Assert.Equal("c3", byTrans.ParkingCustom.CustomField3)
        Assert.Null(byTrans.Damages)

        Dim other = SaveTicket(Sub(x)
                                   x.MetaToken = "MT" & Uid()
                                   x.FPP_Number = "FPP" & Uid()
                               End Sub)
        Dim external = "EX" & Uid()
        ' ExternalTicketNumber is set through SQL, while MetaToken and FPP_Number went in through
        ' SaveNewTicket.
        Table(String.Format("UPDATE prk.ParkingTransactions SET ExternalTicketNumber = '{0}' WHERE ParkingTransID = {1}", external, other.ParkingTransID))
        Assert.Equal(other.ParkingTransID, dal.RetrieveTicketByMetaToken(other.MetaToken).ParkingTransID)
        Assert.Equal(other.ParkingTransID, dal.RetrieveTicketByFPPNumber(other.FPP_Number).ParkingTransID)
        Assert.Equal(other.ParkingTransID, dal.RetrieveTicketByExternalTicketNumber(external).ParkingTransID)
        ' An unknown ticket number gives Nothing rather than an empty record.
        Assert.Null(dal.RetrieveTicketByTicketNumber("N5" & Uid()))
    End Sub

    <Fact>
    Public Sub FindOneTicket_AFailureGivesNothing_WhileTheStatusChecksRethrow()
        ' DeadConnection cannot connect and gives up after its 2-second timeout. These two lookups
        ' catch the failure and return Nothing, while IsRetrievedTicket lets the exception
        ' through.
        Assert.Null(dal.RetrieveTicketByExternalTicketNumber("EX1", DeadConnection))
        Assert.Null(dal.RetrieveTicketByVIPNumber("VIP1", DeadConnection))
        Assert.ThrowsAny(Of Exception)(Function() dal.IsRetrievedTicket("T1", DeadConnection))
    End Sub

#End Region

#Region "J5.4 request queue"

    <Fact>
    Public Sub J5_4_RequestQueue_ListAssignAndNext()
        ' Random employee and area numbers keep rows from other tests and runs out of this queue.
        Dim employee = NewId()
        Dim area = NewId()
        Dim t = SaveTicket(Sub(x)
                               x.RequestDateTime = Now.AddMinutes(-3)
                               x.AreaID = area
                           End Sub)

        ' The request list for this transaction holds just this ticket, and for another area it is
        ' Nothing. The assigned list of an employee with nothing assigned is an empty list, not
        ' Nothing.
        Assert.Equal(t.TicketNumber, Assert.Single(dal.RetrieveRequests(t.ParkingTransID)).TicketNumber)
        Assert.Null(dal.RetrieveRequests(t.ParkingTransID, area + 1))
        Assert.Empty(dal.RetrieveAssignedRequests(employee))

        ' Assigning returns 1. The ticket then shows in the employee's assigned list and comes
        ' next for that employee in its own area, but not in another area.
        Assert.Equal(1, dal.AssignRequestToEmployeeByPTID(t.ParkingTransID, employee, "g5"))
        Assert.Equal(t.ParkingTransID, Assert.Single(dal.RetrieveAssignedRequests(employee)).ParkingTransID)
        Assert.Equal(t.ParkingTransID, dal.GetNextRequest(employee, area).ParkingTransID)
        Assert.Null(dal.GetNextRequest(employee, area + 1))

        ' A ticket not requested cannot be assigned.
        Assert.Equal(0, dal.AssignRequestToEmployeeByPTID(SaveTicket().ParkingTransID, employee, "g5"))
    End Sub

#End Region

#Region "J5.5 parked-vehicle search"

    <Fact>
    Public Sub J5_5_ParkedVehicleSearch_PagesCountsAndFilters()
        ' Both tickets share a make that no other row has, so the searches reach only them; the
        ' colour is all that tells them apart.
        Dim make = "MK" & Uid()
        Dim a = SaveTicket(Sub(x)
                               x.MakeDesc = make
                               x.ColorDesc = "Red"
                           End Sub)
        Dim b = SaveTicket(Sub(x)
                               x.MakeDesc = make
                               x.ColorDesc = "Blue"
                           End Sub)
        ' CompareOrdinal picks the ticket that page 1 should hold under an ascending sort on
        ' t.TicketNumber.
        Dim first = If(String.CompareOrdinal(a.TicketNumber, b.TicketNumber) < 0, a, b)

        Dim count As Integer
        ' Page 1 with a page size of 1 returns a single row, while count is set by reference to
        ' the total number of matches, 2.
        Dim page = dal.RetrieveAllTimeOrCurrentlyParkedVehicles("", "", "", "", make, "", -1, -1, "", "", "CURRENTLY", "", "", 1, 1, "t.TicketNumber", "ASC", count)
        Assert.Equal(first.TicketNumber, Assert.Single(page).TicketNumber)
        Assert.Equal(2, count)

        Dim dt As DataTable = Nothing
        ' The DataTable form with page size -1 returns both rows in dt, and returns True when it
        ' fills dt.
        Assert.True(dal.RetrieveAllTimeOrCurrentlyParkedVehiclesDT("", "", "", "", make, "", -1, Integer.MinValue, "", "", "", "", "", "CURRENTLY", "", "", 1, -1, "", "", count, dt))
        Assert.Equal(2, dt.Rows.Count)

        ' The count-by-filter call adds a column filter, ColorDesc with "blu", and returns 1. Only
        ' the Blue ticket matches, and dt holds just its row.
        Assert.Equal(1, dal.RetrieveCurrentlyParkedVehiclesOnlyCountByFilter("", "", "", "", make, "", -1, -1, "", "", "", "", "CURRENTLY", "", "", 1, -1, "", "", dt, False, "Arrival", "ColorDesc", "blu"))
        Assert.Equal(b.TicketNumber, CStr(Assert.Single(dt.Rows.Cast(Of DataRow)())("TicketNumber")))

        ' The amount counts every currently parked vehicle, other tests' tickets too, so only a
        ' lower bound of 2 can be asserted.
        Assert.True(dal.RetrieveCurrentlyParkedVehicleAmount() >= 2)
    End Sub

    <Fact>
    Public Sub ParkedVehicleSearch_NoMatchGivesAnEmptyList_HistoryFiltersByDate_RequestedOnlyWhenAsked()
        ' Count starts at -7 so the assert proves the search resets it to 0 when nothing matches.
        ' The result is an empty list, not Nothing.
        Dim count As Integer = -7
        Dim none = dal.RetrieveAllTimeOrCurrentlyParkedVehicles("", "", "", "", "NoSuchMake" & Uid(), "", -1, -1, "", "", "CURRENTLY", "", "", 1, 10, "", "", count)
        Assert.Empty(none)
        Assert.Equal(0, count)

        Dim make = "HM" & Uid()
        ' This ticket arrived and was delivered on 2003-03-10. A HISTORY search over March finds
        ' it and one over April does not. CURRENTLY skips it because it has been delivered.
        SaveTicket(Sub(x)
                       x.MakeDesc = make
                       x.ArrivalDateTime = New DateTime(2003, 3, 10, 9, 0, 0)
                       x.DeliveryDateTime = New DateTime(2003, 3, 10, 18, 0, 0)
                   End Sub)
        Assert.Single(dal.RetrieveAllTimeOrCurrentlyParkedVehicles("", "", "", "", make, "", -1, -1, "", "", "HISTORY", "2003-03-01", "2003-03-31", 1, 10, "", "", count))
        Assert.Empty(dal.RetrieveAllTimeOrCurrentlyParkedVehicles("", "", "", "", make, "", -1, -1, "", "", "HISTORY", "2003-04-01", "2003-04-30", 1, 10, "", "", count))
        Assert.Empty(dal.RetrieveAllTimeOrCurrentlyParkedVehicles("", "", "", "", make, "", -1, -1, "", "", "CURRENTLY", "", "", 1, 10, "", "", count))

        Dim requested = "RM" & Uid()
        ' The DataTable search leaves a requested ticket out, and dt is then Nothing. The ticket
        ' is included only when the last optional argument is True.
        SaveTicket(Sub(x)
                       x.MakeDesc = requested
                       x.RequestDateTime = Now.AddMinutes(-1)
                   End Sub)
        Dim dt As DataTable = Nothing
        dal.RetrieveAllTimeOrCurrentlyParkedVehiclesDT("", "", "", "", requested, "", -1, -1, "", "", "", "", "", "CURRENTLY", "", "", 1, 10, "", "", count, dt)
        Assert.Null(dt)
        dal.RetrieveAllTimeOrCurrentlyParkedVehiclesDT("", "", "", "", requested, "", -1, -1, "", "", "", "", "", "CURRENTLY", "", "", 1, 10, "", "", count, dt, True)
        Assert.Equal(1, dt.Rows.Count)
    End Sub

#End Region

#Region "J5.6 grids"

    <Fact>
    Public Sub J5_6_HotelWillCallAndStackingGrids()
        ' The ticket gets a seeded guest type with SystemGuestTypeID 1 and a unique registration
        ' number, the value the grid is searched on.
        Dim hotelType = SeedGuestType(Letters(4), 100, 1)
        Dim registration = "REG" & Uid()
        Dim hotel = SaveTicket(Sub(x)
                                   x.GuestTypeID = hotelType
                                   x.HotelRoomNumber = "1204"
                                   x.HotelRegistrationNumber = registration
                               End Sub)
        Dim count As Integer
        Dim dt As DataTable = Nothing
        ' With "IN" the hotel grid finds the ticket by registration and count is 1. With "OUT"
        ' nothing matches and dt is left Nothing.
        Assert.True(dal.RetrieveHotelVehiclesDT("", "", "", "", "", "", -1, -1, "", "", "", "", registration, "", "IN", 1, 10, "", "", count, dt))
        Assert.Equal(hotel.TicketNumber, CStr(Assert.Single(dt.Rows.Cast(Of DataRow)())("TicketNumber")))
        Assert.Equal(1, count)
        dal.RetrieveHotelVehiclesDT("", "", "", "", "", "", -1, -1, "", "", "", "", registration, "", "OUT", 1, 10, "", "", count, dt)
        Assert.Null(dt)

        Dim willCall = "WC" & Uid()
        Dim wc = SaveTicket(Sub(x) x.WillCallName = willCall)
        Assert.True(dal.RetrieveWillCallVehiclesDT("", "", "", "", "", "", willCall, "", "", 1, 10, "", "", count, dt))
        Assert.Equal(wc.TicketNumber, CStr(Assert.Single(dt.Rows.Cast(Of DataRow)())("TicketNumber")))

        Dim stacked = "K5" & Uid()
        ' Two stacking moves are inserted for one ticket number. The first, A1 to B2, has keys out
        ' and back in; the second, B2 to C3, has keys out and no keys-in values.
        Table(String.Format("INSERT INTO val.Stacking (TicketNumber, OldParkedSpace, NewParkedSpace, KeysOutEmployeeNumber, KeysOutDateTime, KeysInEmployeeNumber, KeysInDateTime) VALUES " &
                          "('{0}', 'A1', 'B2', '11', '2026-01-02 10:00', '12', '2026-01-02 10:30'), ('{0}', 'B2', 'C3', '13', '2026-01-02 11:00', NULL, NULL)", stacked))
        ' KEYSOUT gives only the move whose keys are still out (to C3), and HISTORY only the
        ' finished one (to B2). ALL with a page size of 1 returns one row, while count reports
        ' both.
        Assert.True(dal.RetrieveStackingDT(stacked, "", "", "", "", "KEYSOUT", 1, 10, "", "", count, dt))
        Assert.Equal("C3", CStr(Assert.Single(dt.Rows.Cast(Of DataRow)())("NewParkedSpace")))
        dal.RetrieveStackingDT(stacked, "", "", "", "", "HISTORY", 1, 10, "", "", count, dt)
        Assert.Equal("B2", CStr(Assert.Single(dt.Rows.Cast(Of DataRow)())("NewParkedSpace")))
        dal.RetrieveStackingDT(stacked, "", "", "", "", "ALL", 1, 1, "", "", count, dt)
        Assert.Single(dt.Rows.Cast(Of DataRow)())
        Assert.Equal(2, count)
    End Sub

#End Region

#Region "J5.7 lists"

    <Fact>
    Public Sub J5_7_HotelPrintHistoryAndAdjacentLists()
        Dim hotelType = SeedGuestType(Letters(4), 100, 1)
        Dim registration = "REG" & Uid()
        Dim hotel = SaveTicket(Sub(x)
                                   x.GuestTypeID = hotelType
                                   x.HotelRegistrationNumber = registration
                               End Sub)
        Assert.Equal(hotel.ParkingTransID, Assert.Single(dal.RetrieveHotelTicketTransIDs("IN", "Y", False, 0, registration)).ParkingTransID)
        ' The same registration searched with "OUT" does not list the ticket.
        Assert.Empty(dal.RetrieveHotelTicketTransIDs("OUT", "Y", False, 0, registration))

        Dim location = NewId()
        Dim print = SaveTicket(Sub(x) x.ArrivalLocationID = location)
        ' The print list is filtered by arrival location, random here so that other tickets stay
        ' out. It is empty until ToPrint is set through SQL.
        Assert.Empty(dal.RetrievePrintTicketTransIDs(location))
        Table(String.Format("UPDATE prk.ParkingTransactions SET ToPrint = true WHERE ParkingTransID = {0}", print.ParkingTransID))
        Assert.Equal(print.ParkingTransID, Assert.Single(dal.RetrievePrintTicketTransIDs(location)).ParkingTransID)

        ' The older transaction is delivered, which lets a second ticket be saved under the same
        ' number. The number's history lists the newer transaction first.
        Dim older = SaveTicket(Sub(x) x.DeliveryDateTime = New DateTime(2026, 1, 2, 18, 0, 0))
        Dim newer = SaveTicket(Sub(x) x.TicketNumber = older.TicketNumber)
        Dim history = dal.RetrieveTicketHistory(older.TicketNumber)
        Assert.Equal({newer.ParkingTransID, older.ParkingTransID}, history.Select(Function(h) h.ParkingTransID).ToArray())

        Dim row = Letters(4)
        ' Tickets are saved in spaces 11, 12, 13 and 15 of one random row. The neighbours of space
        ' 12 come back as 11, 12 itself and 13, in that order, and 15 is not included.
        For Each spot In {"11", "12", "13", "15"}
            SaveTicket(Sub(x) x.ParkedSpace = row & spot)
        Next
        Dim adjacent = dal.RetrieveAdjacentTickets(row & "12")
        Assert.Equal({row & "11", row & "12", row & "13"}, adjacent.Select(Function(x) x.ParkedSpace).ToArray())
    End Sub

#End Region

#Region "J5.8 new unsaved ticket"

    <Fact>
    Public Sub J5_8_NewTicket_FromGuestTypeOrTicketNumber()
        Dim prefix = Letters(4)
        Dim start = (NewId() Mod 90000) * 100 + 1000000
        ' TicketNext is start+3. The assertions below use gt.GuestTypeID after this save, so they
        ' rely on the DAL call filling it in.
        Dim gt As New GuestType With {.GuestTypeDesc = "G5 new " & prefix, .SystemGuestTypeID = 3, .TicketPrefix = prefix,
            .TicketStart = CStr(start), .TicketEnd = CStr(start + 99), .TicketNext = CStr(start + 3)}
        Dim errorID As Integer
        Assert.True(New ParkingHandler.GuestTypesDAL().AddUpdateOrDeleteGuestType(gt, 1, "g5", errorID))
        Dim area As New Area With {.AreaDesc = "G5 area " & Uid(), .AreaCode = Uid(4), .TotalSpaces = 10}
        Assert.True(New ParkingHandler.AreasDAL().AddUpdateOrDeleteArea(area, 1, "g5"))
        ' The default return time is added only when the key is missing, so reruns leave an
        ' existing value alone.
        Table("INSERT INTO syst.ConfigSystem (ConfigKey, ConfigValue) SELECT 'arrival_defaultReturnTime', '18:00' " &
            "WHERE NOT EXISTS (SELECT 1 FROM syst.ConfigSystem WHERE ConfigKey = 'arrival_defaultReturnTime')")

        ' The expected number uses TicketNext read back after the call. The assert therefore holds
        ' whether or not initializing moves the stored next number.
        Dim byType = dal.InitializeNewTicketByGuestType(gt.GuestTypeID, area.AreaID, "NV")
        Assert.Equal(prefix & New ParkingHandler.GuestTypesDAL().RetrieveGuestType(gt.GuestTypeID).TicketNext, byType.TicketNumber)
        Assert.Equal(byType.TicketNumber, byType.OriginalTicketNumber)
        Assert.Equal(gt.GuestTypeID, byType.GuestTypeID)
        Assert.Equal(area.AreaDesc, byType.AreaDesc)
        Assert.Equal("NV", byType.LicenseStateAbbrev)
        ' The ticket is marked new but is not saved: no transaction exists for its number, so
        ' RetrieveTicketTransID gives 0.
        Assert.True(byType.IsNewTicket)
        Assert.Equal(0L, dal.RetrieveTicketTransID(byType.TicketNumber))

        ' Start+10 lies in the range start to start+99, so the guest type is found from the number
        ' itself. Area, state and arrival location 4 are taken from the arguments.
        Dim byNumber = dal.InitializeNewTicketByTicketNumber(prefix & (start + 10), area.AreaID, "CA", 4)
        Assert.Equal(gt.GuestTypeID, byNumber.GuestTypeID)
        Assert.Equal(area.AreaID, byNumber.AreaID)
        Assert.Equal(4, byNumber.ArrivalLocationID)
        Assert.True(byNumber.IsNewTicket)
        ' Arrival is set from the current time; the one-day margin only checks that it is not left
        ' at a default.
        Assert.True(Math.Abs((byNumber.ArrivalDateTime - Now).TotalDays) < 1)
    End Sub

#End Region

#Region "J5.9 save a ticket"

    <Fact>
    Public Sub J5_9_SaveNewTicket_WithServicesDamagesAndCustomFields_ThenUpdateIt()
        Dim t As New TicketInformation With {.TicketNumber = "N5" & Uid(), .ArrivalDateTime = New DateTime(2026, 1, 3, 8, 30, 0), .ParkedSpace = "S1",
            .Services = New List(Of TicketServiceInformation) From {New TicketServiceInformation With {.ServiceID = 11}, New TicketServiceInformation With {.ServiceID = 12, .IsPrebooked = True}},
            .Damages = New List(Of ParkingDamage) From {New ParkingDamage With {.DamageTypeID = 2, .DamageNotes = "scratch", .Top = 10, .Left = 20}},
            .ParkingCustom = New ParkingCustom With {.CustomField1 = "cf1"}}
        Dim id = dal.SaveNewTicket(t)
        Assert.True(id > 0)

        Dim back = dal.RetrieveTicketByTicketNumber(t.TicketNumber)
        Assert.Equal(id, back.ParkingTransID)
        Assert.Equal(New DateTime(2026, 1, 3, 8, 30, 0), back.ArrivalDateTime)
        Assert.Equal("cf1", back.ParkingCustom.CustomField1)
        Dim damage = Assert.Single(back.Damages)
        Assert.Equal({2, 10, 20}, {damage.DamageTypeID, damage.Top, damage.Left})
        ' After the save only service 11 has a row in prk.TicketServices; the prebooked service 12
        ' has none.
        Assert.Equal(11, CInt(Assert.Single(Table("SELECT ServiceID FROM prk.TicketServices WHERE ParkingTransID = " & id).Rows.Cast(Of DataRow)())(0)))

        back.ParkedSpace = "S2"
        back.Notes = "moved"
        back.ParkingCustom.CustomField1 = "cf1b"
        ' UpdateTicket gets the record as read, damages included, so the existing damage is sent
        ' again in the same call.
        Assert.True(dal.UpdateTicket(back, "g5"))
        Dim updated = dal.RetrieveTicketByParkingTransID(id)
        Assert.Equal("S2", updated.ParkedSpace)
        Assert.Equal("moved", updated.Notes)
        Assert.Equal("cf1b", updated.ParkingCustom.CustomField1)
        Assert.Single(dal.RetrieveTicketDamages(t.TicketNumber))   ' the damage sent again stays one row
        ' A damage of the same type at Top 50 instead of 10 counts as a new position, so it is
        ' added rather than merged.
        Assert.True(dal.AddOrDeleteTicketDamages(t.TicketNumber, New List(Of ParkingDamage) From {New ParkingDamage With {.DamageTypeID = 2, .Top = 50, .Left = 20}}, Enums.Actions.Add))
        Assert.Equal(2, dal.RetrieveTicketDamages(t.TicketNumber).Count)   ' one of the same type elsewhere is added
    End Sub

    <Fact>
    Public Sub SaveTicket_ANumberInUseGives0_AMissingTransactionIsNotUpdated()
        Dim t = SaveTicket()
        ' The number of t is still in use because it is not delivered, so a second save under it
        ' returns 0. UpdateTicket with a negative ID, which no row has, returns False.
        Assert.Equal(0L, dal.SaveNewTicket(New TicketInformation With {.TicketNumber = t.TicketNumber}))
        Assert.False(dal.UpdateTicket(New TicketInformation With {.ParkingTransID = -NewId(), .TicketNumber = t.TicketNumber}))
    End Sub

    <Fact>
    Public Sub ValetAppSave_InsertsThenUpdates_AndRefusesDeliveredRequestedOrCheckedOutTickets()
        ' The dash in the number is dropped on save, so the ticket is looked up by the number
        ' without it. The call also writes the new ID to t.ParkingTransID.
        Dim t As New TicketInformation With {.TicketNumber = "V5-" & Uid(), .ParkedSpace = "A7", .License = "L" & Uid(5),
            .Services = New List(Of TicketServiceInformation) From {New TicketServiceInformation With {.ServiceID = 31}},
            .ParkingCustom = New ParkingCustom With {.CustomField0 = "app"}}
        Dim number = t.TicketNumber.Replace("-", "")
        Dim id = dal.InsertOrUpdateTicketFromValetApp(t, "g5")
        Assert.True(id > 0)
        Assert.Equal(CLng(id), t.ParkingTransID)
        Dim stored = dal.RetrieveTicketByTicketNumber(number)
        Assert.Equal("A7", stored.ParkedSpace)
        Assert.Equal("app", stored.ParkingCustom.CustomField0)
        Assert.Equal(1, Table("SELECT 1 FROM prk.TicketServices WHERE ServiceID = 31 AND ParkingTransID = " & id).Rows.Count)

        ' A second save under the same number updates the existing transaction and returns the
        ' same ID.
        Dim again As New TicketInformation With {.TicketNumber = number, .ParkedSpace = "B8"}
        Assert.Equal(id, dal.InsertOrUpdateTicketFromValetApp(again, "g5"))
        Assert.Equal("B8", dal.RetrieveTicketByParkingTransID(id).ParkedSpace)

        ' Once the ticket is delivered, the valet-app save refuses it with -2. It gives -4 while a
        ' request is open and -3 when the hotel guest has checked out.
        Assert.True(dal.UpdateTicketDateTimeByPTID(id, "Delivery", Now, "3", "1"))
        Assert.Equal(-2, dal.InsertOrUpdateTicketFromValetApp(New TicketInformation With {.TicketNumber = number}, "g5"))

        Dim requested = SaveTicket(Sub(x) x.RequestDateTime = Now.AddMinutes(-2))
        Assert.Equal(-4, dal.InsertOrUpdateTicketFromValetApp(New TicketInformation With {.TicketNumber = requested.TicketNumber}, "g5"))

        Dim hotelType = SeedGuestType(Letters(4), 100, 1)
        Dim checkedOut = SaveTicket(Sub(x)
                                        x.GuestTypeID = hotelType
                                        x.HotelIsCheckedOut = True
                                    End Sub)
        Assert.Equal(-3, dal.InsertOrUpdateTicketFromValetApp(New TicketInformation With {.TicketNumber = checkedOut.TicketNumber}, "g5"))
    End Sub

#End Region

#Region "J5.10 delete / correct a time"

    <Fact>
    Public Sub J5_10_DeleteTicket_AndCorrectATimestamp()
        Dim t = SaveTicket()
        Dim parked = New DateTime(2026, 1, 2, 10, 20, 0)
        ' "Parked" corrects ParkedDateTime and, from "5", ParkedByEmployeeID. A kind the call does
        ' not handle, such as "Lunch", gives False, and so does an ID that no row has.
        Assert.True(dal.UpdateTicketDateTimeByPTID(t.ParkingTransID, "Parked", parked, "5", ""))
        Dim back = dal.RetrieveTicketByParkingTransID(t.ParkingTransID)
        Assert.Equal(parked, back.ParkedDateTime)
        Assert.Equal(5, back.ParkedByEmployeeID)
        Assert.False(dal.UpdateTicketDateTimeByPTID(t.ParkingTransID, "Lunch", parked, "5", ""))
        Assert.False(dal.UpdateTicketDateTimeByPTID(-NewId(), "Parked", parked, "5", ""))

        Dim errorID As Integer
        ' Delete returns True and the transaction is gone. A second delete of the same ID returns
        ' False.
        Assert.True(dal.DeleteTicket(t.ParkingTransID, "g5", errorID))
        Assert.Null(dal.RetrieveTicketByParkingTransID(t.ParkingTransID))
        Assert.False(dal.DeleteTicket(t.ParkingTransID, "g5", errorID))
    End Sub

#End Region

#Region "J5.11 clean-up and re-rate"

    <Fact>
    Public Sub J5_11_CleanUp_PreviewThenCommit_AndRateChangePreview()
        ' This NewId serves only as a guest-type filter value so that clean-up touches just these
        ' two tickets; no guest type row is seeded for it.
        Dim guestType = NewId()
        Dim oldOne = SaveTicket(Sub(x)
                                    x.GuestTypeID = guestType
                                    x.ArrivalDateTime = New DateTime(2001, 5, 1, 9, 0, 0)
                                End Sub)
        SaveTicket(Sub(x)
                       x.GuestTypeID = guestType
                       x.ArrivalDateTime = New DateTime(2001, 5, 3, 9, 0, 0)
                   End Sub)

        Dim dt As DataTable = Nothing
        ' The cut-off 2001-05-02 00:00:00 falls between the arrivals on 05-01 and 05-03, so only
        ' the older ticket is listed.
        Assert.True(dal.RetrieveCurrentlyParkedCleanUp(dt, "2001-05-02 00:00:00", guestType))
        Assert.Equal(oldOne.TicketNumber, CStr(Assert.Single(dt.Rows.Cast(Of DataRow)())("TicketNumber")))

        Dim errorID, affected As Integer
        ' Without the last argument the clean-up reports 1 affected ticket but leaves it
        ' undelivered. With True it delivers the ticket, setting the delivery time,
        ' DeliveryByEmployeeID from 8 and RateID from 7.
        Assert.True(dal.ClenUpCurrentlyParked(New DateTime(2001, 5, 2, 15, 0, 0), guestType, 7, 8, 9, "g5", errorID, affected))
        Assert.Equal(1, affected)
        Assert.False(dal.IsDeliveredTicket(oldOne.TicketNumber))
        affected = 0
        Assert.True(dal.ClenUpCurrentlyParked(New DateTime(2001, 5, 2, 15, 0, 0), guestType, 7, 8, 9, "g5", errorID, affected, True))
        Assert.Equal(1, affected)
        Dim closed = dal.RetrieveTicketByParkingTransID(oldOne.ParkingTransID)
        Assert.NotEqual(DateTime.MinValue, closed.DeliveryDateTime)
        Assert.Equal(8, closed.DeliveryByEmployeeID)
        Assert.Equal(7, closed.RateID)
        ' After the commit nothing is left to clean up, so dt is Nothing.
        dal.RetrieveCurrentlyParkedCleanUp(dt, "2001-05-02 00:00:00", guestType)
        Assert.Null(dt)

        Dim count As Integer = -1
        ' Called with a random rate ID, the method returns True and sets count. Only a lower bound
        ' of 1 is asserted because the count depends on what the database already holds.
        Assert.True(dal.RetrieveCurrentlyParkedRateClean(NewId(), count))
        Assert.True(count >= 1)
    End Sub

#End Region

#Region "J5.12 photo locations"

    ''' <summary>Creates an (empty) image file where the DAL will look for it.</summary>
    Private Shared Sub MakeImage(ByVal path As String)
        ' Where "\" is no separator, the path is one file name (or, under MONO_IOMAP, the folder
        ' form below): make the folder form first, then the path as given.
        If IO.Path.DirectorySeparatorChar <> "\"c Then
            ' The backslash form becomes a real folder path here, so a name the DAL joins with
            ' backslashes also exists as a file on such systems.
            Dim unix = path.Replace("\", "/")
            Directory.CreateDirectory(IO.Path.GetDirectoryName(unix))
            File.WriteAllBytes(unix, {1, 2, 3})
        End If
        ' The path is always written as given. On Windows this is the only write; elsewhere it is
        ' one file whose name holds backslashes.
        File.WriteAllBytes(path, {1, 2, 3})
    End Sub

    Private Shared Function ImageConfig(ByVal root As String) As List(Of ConfigSystemItem)
        Dim items As New List(Of ConfigSystemItem) From {New ConfigSystemItem With {.ConfigKey = "app_VehicleImagePath", .ConfigValue = root},
            New ConfigSystemItem With {.ConfigKey = "image_imageType", .ConfigValue = "jpg"},
            New ConfigSystemItem With {.ConfigKey = "images_entryLprLetter", .ConfigValue = "A"},
            New ConfigSystemItem With {.ConfigKey = "images_exitLprLetter", .ConfigValue = "J"}}
        Dim names = {"DriverSide", "DriverFront", "PassengerFront", "PassengerSide", "PassengerRear", "DriverRear", "Hood", "Roof"}
        For i = 0 To names.Length - 1
            items.Add(New ConfigSystemItem With {.ConfigKey = "image_entry" & names(i) & "Letter", .ConfigValue = ChrW(AscW("B"c) + i)})
            items.Add(New ConfigSystemItem With {.ConfigKey = "image_exit" & names(i) & "Letter", .ConfigValue = ChrW(AscW("K"c) + i)})
        Next
        Return items
    End Function

    <Fact>
    Public Sub J5_12_TicketPhotos_OnlyTheFilesThatExist_FromTheConfiguredFolder()
        Dim root = Path.Combine(Path.GetTempPath(), "g5img-" & Uid())
        Directory.CreateDirectory(root)
        Dim t = SaveTicket(Sub(x) x.ArrivalDateTime = New DateTime(2026, 2, 3, 14, 5, 0))
        ' The DAL builds the folder as root\yyyyMMdd from the arrival date, 20260203 here. Each
        ' file is named ticket number, "_", arrival time as HHmm (1405) and the view letter, with
        ' the configured jpg type.
        Dim folder = root & "\20260203"
        MakeImage(folder & "\" & t.TicketNumber & "_1405B.jpg")   ' entry driver side
        MakeImage(folder & "\" & t.TicketNumber & "_1405Q.jpg")   ' exit hood
        MakeImage(folder & "\" & t.TicketNumber & "_1405J.jpg")   ' exit plate

        ' Only views whose file exists get a path; the rest stay Nothing, as the driver-front and
        ' roof views show.
        Dim images = dal.RetrieveTicketImagesByTransID(t.ParkingTransID, Nothing, ImageConfig(root))
        Assert.Equal(folder, images.ImageFolder)
        Assert.Equal(folder & "\" & t.TicketNumber & "_1405B.jpg", images.EntryDriverSideImageURL)
        Assert.Equal(folder & "\" & t.TicketNumber & "_1405Q.jpg", images.ExitHoodImageURL)
        Assert.Equal(folder & "\" & t.TicketNumber & "_1405J.jpg", images.ExitLicensePlateImageURL)
        Assert.Null(images.EntryDriverFrontImageURL)
        Assert.Null(images.ExitRoofImageURL)
        Assert.Equal(CInt(t.ParkingTransID), images.ParkingTransID)

        ' A root folder that does not exist yields an object with no paths and ParkingTransID 0. A
        ' transaction ID that no row has makes the call throw.
        Dim missingRoot = dal.RetrieveTicketImagesByTransID(t.ParkingTransID, Nothing, ImageConfig(root & "-none"))
        Assert.Null(missingRoot.EntryDriverSideImageURL)
        Assert.Equal(0, missingRoot.ParkingTransID)
        Assert.ThrowsAny(Of Exception)(Function() dal.RetrieveTicketImagesByTransID(-NewId(), Nothing, ImageConfig(root)))

        Dim employee = "E" & Uid(5)
        MakeImage(folder & "\" & employee & "_1405C.jpg")          ' entry driver front
        ' The badge lookup takes an employee string in place of a ticket number and applies the
        ' same folder and file-name rule to the given time. C is the entry driver-front letter.
        Dim badge = dal.RetrievePhotoBagdeImages(employee, New DateTime(2026, 2, 3, 14, 5, 0), ImageConfig(root))
        Assert.Equal(folder & "\" & employee & "_1405C.jpg", badge.EntryDriverFrontImageURL)
        Assert.Null(badge.EntryDriverSideImageURL)
        Assert.Equal(employee, badge.TicketNumber)
    End Sub

    <Fact>
    Public Sub TicketPhotos_FromTheDatabaseConfigAndTheValetAppImageRows_AndTheVisualSearchPaths()
        Dim cfg As New SystemHandler.ConfigSystemItemsDAL()
        ' The filter keeps keys that contain lower-case "image". Contains is ordinal, so
        ' app_VehicleImagePath, with its capital I, is not written to the database config.
        For Each item In ImageConfig("unused").Where(Function(c) c.ConfigKey.Contains("image"))
            ' An item is written only when the stored value differs, so reruns leave matching rows
            ' as they are.
            If cfg.GetConfigByKey(item.ConfigKey, "").ConfigValue <> item.ConfigValue Then
                Assert.True(cfg.AddUpdateConfigSystem(item, Enums.Actions.Add, "g5"))
            End If
        Next
        Dim letters = dal.RetrieveImagesLetters()
        Assert.Equal("B", letters.EntryDriverSideLetter)
        Assert.Equal("R", letters.ExitRoofLetter)
        Assert.Equal("J", letters.ExitLicensePlateLetter)
        ' The folder root here comes from the database config, which this test does not set, so
        ' only the path endings are asserted. They follow the same date, time and letter rule.
        Dim paths = dal.RetrieveTicketImages("T77", New DateTime(2026, 2, 3, 14, 5, 0))
        Assert.EndsWith("20260203\T77_1405A.jpg", paths.EntryLicensePlateImageURL)
        Assert.EndsWith("20260203\T77_1405Q.jpg", paths.ExitHoodImageURL)
        Assert.EndsWith("20260203\T77_1405J.jpg", paths.ExitLicensePlateImageURL)

        Dim make = "VM" & Uid()
        Dim shown = SaveTicket(Sub(x) x.MakeDesc = make)
        Dim count As Integer
        ' The visual search adds an ImagePath per ticket, built from the given root and the
        ' ticket's arrival: 2026-01-02 10:05 from SaveTicket gives "20260102" and "1005".
        Dim visual = dal.RetrieveAllTimeOrCurrentlyParkedVehiclesVisualMode("", "", "", "", make, "", -1, -1, "", "", "CURRENTLY", "", "", 1, 10, "", "", count, "/srv/vis")
        Assert.Equal("/srv/vis\20260102\" & shown.TicketNumber & "_1005X.jpg", Assert.Single(visual).ImagePath)
        Assert.Equal(1, count)

        Dim t = SaveTicket(Sub(x) x.ArrivalDateTime = New DateTime(2026, 2, 4, 9, 30, 0))
        Dim images As New ValetHandler.ImagesDAL()
        For Each name In {"plate.jpg", "side.jpg"}
            Assert.True(images.InsertImage(New VehicleImage With {.ImageName = name, .ParkingTransID = t.ParkingTransID}) > 0)
        Next
        ' With a folder root each path is root\yyyyMMdd\image name, dated from the arrival on
        ' 2026-02-04. The two rows fill the plate and driver-side slots, and the front slot stays
        ' Nothing.
        Dim app = dal.RetrieveTicketValetAppImagesByTransID(t.ParkingTransID, "/srv/img")
        Assert.Equal("/srv/img\20260204\plate.jpg", app.EntryLicensePlateImageURL)
        Assert.Equal("/srv/img\20260204\side.jpg", app.EntryDriverSideImageURL)
        Assert.Null(app.EntryDriverFrontImageURL)
        Dim web As New List(Of String)
        ' With a web root and a list passed in, the list receives each image as root/yyyyMMdd/name
        ' with forward slashes, and the slots carry those same URLs.
        app = dal.RetrieveTicketValetAppImagesByTransID(t.ParkingTransID, "http://img.example/v", web)
        Assert.Equal({"http://img.example/v/20260204/plate.jpg", "http://img.example/v/20260204/side.jpg"}, web.ToArray())
        Assert.Equal(web(1), app.EntryDriverSideImageURL)
        ' A ticket with no image rows gives Nothing. The overload taking only the ID returns the
        ' image rows themselves, two here.
        Assert.Null(dal.RetrieveTicketValetAppImagesByTransID(SaveTicket().ParkingTransID, "/srv/img"))
        Assert.Equal(2, dal.RetrieveTicketValetAppImagesByTransID(t.ParkingTransID).Count)
    End Sub

#End Region

#Region "J5.13 damages"

    <Fact>
    Public Sub J5_13_Damages_AddReplaceDelete_AndBySequence()
        ' The first transaction is delivered so that the same number can be saved again as a new
        ' transaction.
        Dim t = SaveTicket(Sub(x) x.DeliveryDateTime = New DateTime(2026, 1, 2, 18, 0, 0))
        Dim d1 = New ParkingDamage With {.DamageTypeID = 1, .DamageNotes = "first", .Top = 1, .Left = 2}
        Assert.True(dal.AddOrDeleteTicketDamages(t.TicketNumber, New List(Of ParkingDamage) From {d1}, Enums.Actions.Add))
        Dim again = SaveTicket(Sub(x) x.TicketNumber = t.TicketNumber)
        ' Damage lookup by number goes to the newest transaction, which has none yet, so the
        ' result is Nothing rather than an empty list.
        Assert.Null(dal.RetrieveTicketDamages(t.TicketNumber))

        Dim d2 = New ParkingDamage With {.DamageTypeID = 2, .DamageNotes = "second", .Top = 3, .Left = 4}
        Dim d3 = New ParkingDamage With {.DamageTypeID = 3, .DamageNotes = "third", .Top = 5, .Left = 6}
        Assert.True(dal.AddOrDeleteTicketDamages(t.TicketNumber, New List(Of ParkingDamage) From {d2}, Enums.Actions.Add))
        Assert.True(dal.AddOrDeleteTicketDamages(t.TicketNumber, New List(Of ParkingDamage) From {d3}, Enums.Actions.Add))
        ' Added damages accumulate on the newest transaction and come back in insert order. A
        ' sequence argument of 1 reaches the earlier transaction's damage instead.
        Assert.Equal({"second", "third"}, dal.RetrieveTicketDamages(t.TicketNumber).Select(Function(d) d.DamageNotes).ToArray())
        Assert.Equal("first", Assert.Single(dal.RetrieveTicketDamages(t.TicketNumber, 1)).DamageNotes)

        ' Without the action argument the given list replaces the whole set. D2 and d3 are
        ' removed, and only d1 remains with its type and position.
        Assert.True(dal.AddOrDeleteTicketDamages(t.TicketNumber, New List(Of ParkingDamage) From {d1}))
        Dim replaced = Assert.Single(dal.RetrieveTicketDamages(t.TicketNumber))
        Assert.Equal({1, 1, 2}, {replaced.DamageTypeID, replaced.Top, replaced.Left})

        ' Delete with Nothing clears every damage of the newest transaction. Adding damages to a
        ' number that has no ticket returns False.
        Assert.True(dal.AddOrDeleteTicketDamages(t.TicketNumber, Nothing, Enums.Actions.Delete))
        Assert.Null(dal.RetrieveTicketDamages(t.TicketNumber))
        Assert.False(dal.AddOrDeleteTicketDamages("N5" & Uid(), New List(Of ParkingDamage) From {d1}, Enums.Actions.Add))
        ' The second save under the reused number created a new transaction with a higher ID.
        Assert.True(again.ParkingTransID > t.ParkingTransID)
    End Sub

#End Region

End Class
