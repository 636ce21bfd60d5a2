Imports ZenlaFen.ALRIRIX.ParkingHandler

''' <summary>
''' The parking jobs (group 3, ParkingHandler) called as a caller would, against the SQL Server
''' stand-in. Each test uses its own values (a Guid fragment, random IDs) so reruns pass.
''' </summary>
Public Class ParkingTests

    ''' <summary>
    ''' Passed as the acting user name to every write that takes a string user. It is also the
    ''' Username that User() sets.
    ''' </summary>
    Private Const T As String = "tester"
    ''' <summary>
    ''' Read once and shared by all tests. The overloads that take a connection string get this
    ''' value. It is an empty string when the setting is missing.
    ''' </summary>
    Private Shared ReadOnly Cs As String = ConfigHandler.GetConfigValue("ConnectionString", "")
    ''' <summary>
    ''' Eight hex characters from a new Guid. xUnit builds a new class instance for each test, so
    ''' each test gets its own U. The names, prefixes and descriptions built from it do not collide
    ''' with rows left by earlier runs. Being hex, it holds only 0-9 and a-f, which the state test
    ''' relies on when it swaps in Z or Q.
    ''' </summary>
    Private ReadOnly U As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>Seeds or reads rows that no DAL call of these jobs writes, through SQL text.</summary>
    Private Shared Function Sql(ByVal text As String, ParamArray args() As Object) As Object
        ' Values are spliced into the SQL text rather than passed as parameters, so string values
        ' need their own quotes in the text, as in '{0}'. The invariant culture writes decimals
        ' such as 0.7 or 9.99 with a dot whatever the machine's culture. A comma there would
        ' change the meaning of the SQL.
        Return Scalar(String.Format(Globalization.CultureInfo.InvariantCulture, text, args))
    End Function

    ''' <summary>A caller's own connection, closed; the DAL opens and closes it for the call.</summary>
    Private Shared Function Caller() As SqlConnection
        ' Gives a new, unopened connection on each call, so no two calls share one. It points at
        ' the same connection string as Cs.
        Return New SqlConnection(Cs)
    End Function

    Private Shared Function User() As AuthenticatedUserInformation
        ' UserID 7 is read back later as the UserID of a mobile payment. That shows the payment
        ' writers store the user's ID.
        Return New AuthenticatedUserInformation With {.UserID = 7, .Username = T}
    End Function

    ''' <summary>Tax lines with IDs from firstTaxID on, applied in the order given.</summary>
    Private Shared Function TaxLines(ByVal firstTaxID As Integer, ParamArray amounts() As Decimal) As List(Of TicketTaxesInformation)
        ' The index i gives both the TaxID offset and the apply order. For example, TaxLines(1,
        ' 0.75D, 0.25D) gives TaxID 1 with order 1 and TaxID 2 with order 2. The tests compare
        ' read-back amounts in this order.
        Return amounts.Select(Function(a, i) New TicketTaxesInformation With {.TaxID = firstTaxID + i, .Amount = a, .ApplyOrder = i + 1}).ToList()
    End Function

    ' J3.1
    <Fact>
    Public Sub AccessGroups_AddWithDevices_ReadBack_Update_ContractParkerCheck_Delete()
        ' Action codes 1, 2 and 3 act as add, update and delete throughout, as the read-backs
        ' after each call show.
        Dim dal As New AccessGroupDAL()
        Dim d1 = NewId(), d2 = NewId(), cp As Long = NewId()
        ' The devices ride in on the group, so one add call writes both the group and its device
        ' links.
        Dim g As New AccessGroup With {.AccessGroupDesc = "Group " & U, .Devices = {d1, d2}.Select(Function(d) New Device With {.DeviceID = d}).ToList()}
        Assert.True(dal.AddUpdateOrDeleteAccessGroup(g, 1, T))
        ' The add fills in g.AccessGroupID, which every later call keys on. Reading one group by
        ' ID brings its devices with it.
        Dim one = Assert.Single(dal.RetrieveAccessGroups(g.AccessGroupID))
        Assert.Equal("Group " & U, one.AccessGroupDesc)
        Assert.Equal({d1, d2}.OrderBy(Function(x) x), one.Devices.Select(Function(d) d.DeviceID).OrderBy(Function(x) x))
        ' Listing every group leaves Devices as Nothing. Device links come back only on a read by
        ' ID.
        Assert.Contains(dal.RetrieveAccessGroups(), Function(x) x.AccessGroupID = g.AccessGroupID AndAlso x.Devices Is Nothing)
        g.AccessGroupDesc = "Renamed " & U
        g.Devices = New List(Of Device) From {New Device With {.DeviceID = d2}}
        ' The update replaces the device list. Afterwards only d2 remains, as the single-device
        ' check below shows.
        Assert.True(dal.AddUpdateOrDeleteAccessGroup(g, 2, T))
        one = dal.RetrieveAccessGroups(g.AccessGroupID, Cs)(0)
        Assert.Equal("Renamed " & U, one.AccessGroupDesc)
        Assert.Equal(d2, Assert.Single(one.Devices).DeviceID)
        ' No DAL call used here writes the contract-parker link, so it is seeded directly. cp is
        ' tied to the group, not to a device.
        Sql("INSERT INTO val.ContractParkerAccessGroups VALUES ({0}, {1})", cp, g.AccessGroupID)
        ' Membership goes through the group's devices. d2 is still in the group and d1 was dropped
        ' by the update, so the two checks give True and False.
        Assert.True(dal.IsDeviceInContractParkerAccessGroups(cp, d2))
        Assert.False(dal.IsDeviceInContractParkerAccessGroups(cp, d1, Cs))
        Assert.True(dal.AddUpdateOrDeleteAccessGroup(g, 3, T))
        ' This overload takes an empty connection string and a caller connection. After the
        ' delete, the read by ID is empty.
        Assert.Empty(dal.RetrieveAccessGroups(g.AccessGroupID, "", Caller()))
        ' After the group is deleted, the check gives False even for d2.
        Assert.False(dal.IsDeviceInContractParkerAccessGroups(cp, d2))
    End Sub

    ' J3.2
    <Fact>
    Public Sub AlaskaMileage_ReturnsTheRecordsOfTheDateRange()
        ' Inserts two records for the same plan number: one on the evening of the first day of the
        ' narrow range, and one a day after that range ends.
        Sql("INSERT INTO prk.AlaskaMileageRecords (MileagePlanNumber, TicketNumber, Miles, RecordDateTime) VALUES " &
            "('M{0}', 'T1', 120, '2031-03-10 18:30'), ('M{0}', 'T2', 80, '2031-03-12 09:00')", U)
        ' The narrow range covers the whole first day. So the 18:30 record is in, and the record
        ' two days later is out. Filtering on the plan number ignores rows from other runs.
        Dim mine = New AlaskaMileageDAL().RetrieveAlaskaMileageRecords("2031-03-10", "2031-03-11").Where(Function(m) m.MileagePlanNumber = "M" & U)
        Assert.Equal(120, Assert.Single(mine).Miles)
        ' The month-wide range holds both records, so the count is 2.
        Assert.Equal(2, New AlaskaMileageDAL().RetrieveAlaskaMileageRecords("2031-03-01", "2031-03-31").Where(Function(m) m.MileagePlanNumber = "M" & U).Count())
    End Sub

    ' J3.3
    <Fact>
    Public Sub AreaSpots_Add_ReadByIdAreaAndNumber_SetStatusByNumber_Validate_Delete()
        Dim dal As New AreaSpotsDAL()
        Dim area = NewId()
        ' Top is text with a unit, while Left is a number. The read-back checks that Left comes
        ' back as 20.
        Dim s As New AreaSpot With {.AreaID = area, .SpotNumber = "S" & U, .MaxHeight = 7, .MaxLength = 18, .Top = "10px", .Left = 20}
        ' On add, the DAL fills in s.AreaSpotID, which the later reads and updates use.
        Assert.True(dal.AddUpdateOrDeleteAreaSpot(s, 1, T))
        Assert.Equal(20, Assert.Single(dal.RetrieveAreaSpots(s.AreaSpotID)).Left)
        Assert.Equal(s.AreaSpotID, Assert.Single(dal.RetrieveAreaSpotsByAreaId(area)).AreaSpotID)
        ' Looks up by area and spot number together. A different spot number in the same area
        ' gives an empty list, not Nothing.
        Assert.Single(dal.RetrieveAreaSpotsByAreaIDAndSpotNumber(area, "S" & U))
        Assert.Empty(dal.RetrieveAreaSpotsByAreaIDAndSpotNumber(area, "other"))
        ' Status is set by spot number within an area, not by ID. The read by ID afterwards shows
        ' Status 2.
        Assert.True(dal.UpdateAreaSpotStatusBySpotNumber(2, "S" & U, area, T))
        Assert.Equal(2, dal.RetrieveAreaSpots(s.AreaSpotID)(0).Status)
        ' IsValidSpot matches on the spot number alone, with no area.
        Assert.True(dal.IsValidSpot("S" & U))
        Assert.False(dal.IsValidSpot("none" & U))
        s.Notes = "kept clear"
        Assert.True(dal.AddUpdateOrDeleteAreaSpot(s, 2, T))
        Assert.Equal("kept clear", dal.RetrieveAreaSpots(s.AreaSpotID)(0).Notes)
        ' Code 3 deletes the spot. After that, the read by ID is empty.
        Assert.True(dal.AddUpdateOrDeleteAreaSpot(s, 3, T))
        Assert.Empty(dal.RetrieveAreaSpots(s.AreaSpotID))
        ' With the spot gone, no row matches the number, so the status update gives False.
        Assert.False(dal.UpdateAreaSpotStatusBySpotNumber(1, "S" & U, area, T))
    End Sub

    ' J3.4
    <Fact>
    Public Sub ClosestSpots_AreTheOnesThatFitTheVehicle_NearestFirst()
        Dim area = NewId()
        ' Each tuple is spot letter, proximity and size, and the size fills both MaxHeight and
        ' MaxLength. A is at 10, B at 13 and E at 8. C is at 11 but is only 5 high and 5 long.
        For Each sp In {Tuple.Create("A", 10, 10), Tuple.Create("B", 13, 10), Tuple.Create("C", 11, 5), Tuple.Create("E", 8, 10)}
            Dim s As New AreaSpot With {.AreaID = area, .SpotNumber = sp.Item1 & U, .Proximity = sp.Item2, .MaxHeight = sp.Item3, .MaxLength = sp.Item3}
            Assert.True(New AreaSpotsDAL().AddUpdateOrDeleteAreaSpot(s, 1, T))
        Next
        ' Asks for spots near A for a vehicle 6 high and 6 long. A itself is left out, and C is
        ' too small because 5 < 6. E is |8 - 10| = 2 away and B is |13 - 10| = 3 away, so the
        ' result is E then B, with distances 2 and 3.
        Dim closest = New AreaSpotsDistanceDAL().GetClosestSpots(area, "A" & U, 6, 6)
        Assert.Equal({"E" & U, "B" & U}, closest.Select(Function(c) c.SpotNumber))
        Assert.Equal({2, 3}, closest.Select(Function(c) c.Distance))
    End Sub

    ' J3.5
    <Fact>
    Public Sub AreaThresholds_Add_ListByAreaAndKey_AsObjectsAndTable_Update_Delete()
        ' These thresholds are stored against a real area. The next test covers an area that does
        ' not exist.
        Dim area As New Area With {.AreaDesc = "Thresholds " & U}
        Assert.True(New AreasDAL().AddUpdateOrDeleteArea(area, 1, T))
        Dim dal As New AreaThresholdsDAL()
        ' AreaThreshold keeps AreaID as text, so the numeric area ID is converted.
        Dim th As New AreaThreshold With {.AreaID = CStr(area.AreaID), .ThresholdKey = "Full" & U, .ThresholdValue = 5}
        Assert.True(dal.AddUpdateOrDeleteAreaThreshold(th, 1, T))
        Assert.Equal(5, Assert.Single(dal.RetrieveAreaThresholds(area.AreaID)).ThresholdValue)
        ' Passing the key narrows the result to that threshold. False is the same third argument
        ' that the next test sets to True, and Cs is the connection string.
        Assert.Equal(th.ThresholdID, Assert.Single(dal.RetrieveAreaThresholds(area.AreaID, "Full" & U, False, Cs)).ThresholdID)
        ' An unknown key gives Nothing rather than an empty list.
        Assert.Null(dal.RetrieveAreaThresholds(area.AreaID, "Empty" & U))
        ' The DataTable form returns the same row, and the value is read by column name.
        Assert.Equal(5, CInt(dal.RetrieveAreaThresholdsDT(area.AreaID, "Full" & U).Rows(0)("ThresholdValue")))
        th.ThresholdValue = 9
        Assert.True(dal.AddUpdateOrDeleteAreaThreshold(th, 2, T))
        Assert.Equal(9, dal.RetrieveAreaThresholds(area.AreaID)(0).ThresholdValue)
        Assert.True(dal.AddUpdateOrDeleteAreaThreshold(th, 3, T))
        ' After the delete, the DataTable form also gives Nothing when no row matches.
        Assert.Null(dal.RetrieveAreaThresholdsDT(area.AreaID, "", False, Cs))
    End Sub

    <Fact>
    Public Sub AreaThresholds_OfAnAreaNoLongerThere_ShowOnlyForMaintenance()
        Dim dal As New AreaThresholdsDAL()
        ' A NewId value that is never added as an area.
        Dim ghost = NewId()
        Dim th As New AreaThreshold With {.AreaID = CStr(ghost), .ThresholdKey = "Old" & U, .ThresholdValue = 1}
        Assert.True(dal.AddUpdateOrDeleteAreaThreshold(th, 1, T))
        ' The plain read gives Nothing for a threshold whose area is absent.
        Assert.Null(dal.RetrieveAreaThresholds(ghost))
        ' With the third argument True the threshold is returned, so that flag lifts the need for
        ' a matching area.
        Assert.Equal(th.ThresholdID, Assert.Single(dal.RetrieveAreaThresholds(ghost, "", True)).ThresholdID)
    End Sub

    ' J3.6
    <Fact>
    Public Sub Areas_Add_Read_Update_AdjustCount_Delete()
        Dim dal As New AreasDAL()
        ' TotalOccupied starts at 4. The count update below adds to it.
        Dim a As New Area With {.AreaDesc = "Deck " & U, .TotalSpaces = 50, .TotalOccupied = 4}
        Assert.True(dal.AddUpdateOrDeleteArea(a, 1, T))
        Assert.Equal(50, Assert.Single(dal.RetrieveAreas(a.AreaID)).TotalSpaces)
        a.TotalSpaces = 60
        Assert.True(dal.AddUpdateOrDeleteArea(a, 2, T))
        ' UpdateAreaCount with Current and 3 adds to the occupied count. The update with code 2
        ' keeps 4, so 4 + 3 gives the 7 read back. TotalSpaces reads 60 from that update.
        Assert.True(dal.UpdateAreaCount(a.AreaID, Enums.AreaCountType.Current, 3))
        Dim back = dal.RetrieveAreas(a.AreaID, Cs)(0)
        Assert.Equal(60, back.TotalSpaces)
        Assert.Equal(7, back.TotalOccupied)
        ' An area ID that matches no row gives False.
        Assert.False(dal.UpdateAreaCount(-5, Enums.AreaCountType.Current, 1))
        Assert.True(dal.AddUpdateOrDeleteArea(a, 3, T))
        Assert.Empty(dal.RetrieveAreas(a.AreaID))
    End Sub

    ' J3.7
    <Fact>
    Public Sub AriaMessages_FilterByIdAndLaneType()
        ' Two messages are inserted, and RETURNING yields their IDs. The value read is used as the
        ' IN message's ID, which the lane-type check below confirms.
        Dim id = CInt(Sql("INSERT INTO prk.AriaMessages (LaneType, MessageText) VALUES ('IN{0}', 'Hi {0}'), ('OUT{0}', 'Bye {0}') RETURNING MessageID", U))
        Dim dal As New AriaMessageDAL()
        ' An ID of -1 leaves the ID filter off, so only the lane type selects.
        Assert.Equal("Bye " & U, Assert.Single(dal.RetrieveAriaMessages(-1, "OUT" & U)).MessageText)
        Assert.Equal("IN" & U, Assert.Single(dal.RetrieveAriaMessages(id)).LaneType)
        ' With no arguments, every message comes back. The U suffix picks out this run's two.
        Assert.Equal(2, dal.RetrieveAriaMessages().Where(Function(m) m.MessageText.EndsWith(U)).Count())
    End Sub

    ' J3.8, J3.9
    <Fact>
    Public Sub ArrivalListLog_AndCashDrawerOpening_AreRecorded()
        ' The text passed is written to the CreatedDatetime column. Both texts end in U, so the
        ' LIKE count below finds 2.
        Assert.True(New ArrivalListDAL().AddArrivalListLog("2031-05-06 07:08 " & U))
        Assert.True(New ArrivalListDAL().AddArrivalListLog("caller " & U, Caller()))
        Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM prk.ArrivalListLog WHERE CreatedDatetime LIKE '%{0}'", U)))
        Dim userId = NewId()
        ' Cash-drawer openings are logged per user ID, and the message is read back by that ID.
        Assert.True(New CashDrawerDAL().AddOpenCashDrawer(userId, "No sale " & U))
        Assert.Equal("No sale " & U, CStr(Sql("SELECT Message FROM prk.OpenCashDrawerLog WHERE UserID = {0}", userId)))
    End Sub

    ' J3.10
    <Fact>
    Public Sub CashMachineActivity_Add_ThenList_AllOrOne()
        Dim dal As New CashMachineActivityDAL()
        Dim device = NewId()
        ' This add takes a caller connection rather than a connection string.
        Assert.True(dal.AddCashMachineActivity(New CashMachineActivity With {.DeviceID = device, .CashMachineActivityTypeID = 2,
            .CashMachineActivityDescription = "Bills loaded"}, Caller()))
        ' The list-all call returns activity for every device, so the row is picked out by this
        ' test's device ID.
        Dim mine = Assert.Single(dal.RetrieveCashMachineActivity().Where(Function(a) a.DeviceID = device))
        Assert.Equal("Bills loaded", mine.CashMachineActivityDescription)
        ' Reading by activity ID gives the same row with a connection string, or with an empty
        ' string plus a caller connection.
        Assert.Equal(2, Assert.Single(dal.RetrieveCashMachineActivity(mine.CashMachineActivityID, Cs)).CashMachineActivityTypeID)
        Assert.Equal(device, Assert.Single(dal.RetrieveCashMachineActivity(mine.CashMachineActivityID, "", Caller())).DeviceID)
    End Sub

    ' J3.11 (the calls without a connection rest on an empty connection string falling back to the default)
    <Fact>
    Public Sub CashPayments_Add_Lookups_Taxes_Prepaid_Update_Delete()
        Dim dal As New CashTransactionDAL()
        Dim ptid = NewId(), ticket = "C" & U, paid = New DateTime(2031, 2, 3, 10, 0, 0)
        ' ParkingTransID and RateID are stored as text. The lookups by parking transaction pass
        ' the number.
        Dim tx As New CashTransaction With {.Amount = 12.5D, .StatusCode = "A", .TransactionDateTime = paid, .ParkingTransID = CStr(ptid),
            .TicketNumber = ticket, .AmountTendered = 20D, .RateID = "3", .CashTypeID = 2}
        Assert.True(dal.AddUpdateOrDeleteCashTransaction(tx, 1, User()))
        ' Finds the same payment four ways. These are by parking transaction, by ticket, by
        ' parking transaction on a caller connection, and by parking transaction with an empty
        ' string plus a caller connection.
        Assert.Equal(12.5D, Assert.Single(dal.RetrieveCashTransactionByParkingTransID(ptid)).Amount)
        Assert.Equal(tx.TransactionID, Assert.Single(dal.RetrieveCashTransactionByTicketNumber(ticket, Cs)).TransactionID)
        Assert.Equal(2, Assert.Single(dal.RetrieveCashTransactionByParkingTransIDUsingConn(ptid, Caller())).CashTypeID)
        Assert.Equal(ticket, Assert.Single(dal.RetrieveCashTransactionByParkingTransID(ptid, "", Caller())).TicketNumber)
        ' Writes two tax lines, TaxID 1 and 2, for this payment. They come back in apply order as
        ' 0.75 then 0.25.
        Assert.True(dal.UpdateCashTaxes(tx.TransactionID, TaxLines(1, 0.75D, 0.25D)))
        Assert.Equal({0.75D, 0.25D}, New TaxesDAL().RetrieveCashTaxes(tx.TransactionID).Select(Function(x) x.Amount))
        ' The prepaid amount counts payments on the ticket up to the given time. Five minutes
        ' after payment it gives 12.5, and five minutes before it gives 0. Exactly at the payment
        ' time it gives the updated 15, so the bound is inclusive.
        Assert.Equal(12.5D, dal.GetPrepaidCashAmount(ticket, paid.AddMinutes(5)))
        Assert.Equal(0D, dal.GetPrepaidCashAmount(ticket, paid.AddMinutes(-5), Cs))
        tx.Amount = 15D
        Assert.True(dal.AddUpdateOrDeleteCashTransaction(tx, 2, User(), Caller()))
        Assert.Equal(15D, dal.GetPrepaidCashAmount(ticket, paid, "", Caller()))
        ' Deletes with no connection and with the connection string. The parking-transaction read
        ' then finds nothing.
        Assert.True(dal.AddUpdateOrDeleteCashTransaction(tx, 3, User(), Nothing, Cs))
        Assert.Empty(dal.RetrieveCashTransactionByParkingTransID(ptid, Cs))
    End Sub

    ' J3.12
    <Fact>
    Public Sub CompPayments_Add_Lookups_Taxes_Prepaid_Delete()
        Dim dal As New CompTransactionDAL()
        Dim ptid = NewId(), ticket = "P" & U, paid = New DateTime(2031, 2, 4, 11, 0, 0)
        Dim tx As New CompTransaction With {.Amount = 9D, .StatusCode = "A", .TransactionDateTime = paid, .ParkingTransID = CStr(ptid),
            .TicketNumber = ticket, .PlayerCard = "PC" & U}
        Assert.True(dal.AddUpdateOrDeleteCompTransaction(tx, 1, User()))
        Assert.Equal("PC" & U, Assert.Single(dal.RetrieveCompTransactionByParkingTransID(ptid)).PlayerCard)
        Assert.Equal(tx.TransactionID, Assert.Single(dal.RetrieveCompTransactionByTicketNumber(ticket, Cs)).TransactionID)
        Assert.Single(dal.RetrieveCompTransactionByParkingTransIDUsingConn(ptid, Caller()))
        ' At the payment time the 9 counts. A day earlier, nothing does.
        Assert.Equal(9D, dal.GetPrepaidCompAmount(ticket, paid, "", Caller()))
        Assert.Equal(0D, dal.GetPrepaidCompAmount(ticket, paid.AddDays(-1), Cs))
        ' TaxLines(4, 0.5D) makes a single line with TaxID 4, read back through TaxesDAL.
        Assert.True(dal.UpdateCompTaxes(tx.TransactionID, TaxLines(4, 0.5D), Cs))
        Assert.Equal(4, Assert.Single(New TaxesDAL().RetrieveCompTaxes(tx.TransactionID, Cs)).TaxID)
        Assert.True(dal.AddUpdateOrDeleteCompTransaction(tx, 3, User(), Caller()))
        Assert.Empty(dal.RetrieveCompTransactionByParkingTransID(ptid, Cs))
    End Sub

    ' J3.13
    <Fact>
    Public Sub CardProcessorResponses_Add_GetByResponseAndTransaction_Update_Delete()
        Dim dal As New CreditCardResponseDAL()
        ' TransactionID is a NewId value, and no payment row is made for it.
        Dim r As New CreditCardResponse With {.TransactionID = NewId(), .ResponseXML = "<r>" & U & "</r>"}
        Assert.True(dal.AddUpdateOrDeleteCreditCardResponse(r, 1, User()))
        ' Lookups by response ID and by transaction ID each return a single object, not a list.
        Assert.Equal("<r>" & U & "</r>", dal.RetrieveCreditCardResponseByResponseID(r.ResponseID).ResponseXML)
        Assert.Equal(r.ResponseID, dal.RetrieveCreditCardResponseByTransactionID(r.TransactionID).ResponseID)
        r.ResponseXML = "<ok/>"
        Assert.True(dal.AddUpdateOrDeleteCreditCardResponse(r, 2, User(), Caller()))
        Assert.Equal("<ok/>", dal.RetrieveCreditCardResponseByResponseID(r.ResponseID, Cs).ResponseXML)
        Assert.True(dal.AddUpdateOrDeleteCreditCardResponse(r, 3, User(), Nothing, Cs))
        ' After the delete, the lookup by response ID gives Nothing.
        Assert.Null(dal.RetrieveCreditCardResponseByResponseID(r.ResponseID))
    End Sub

    ' J3.14
    <Fact>
    Public Sub DamageTypes_List_AndTheirWriterStoresAGuestType()
        ' No writer for damage types is used here, so a row is seeded directly.
        Sql("INSERT INTO prk.DamageTypes (DamageTypeDesc) VALUES ('Dent {0}')", U)
        Dim dal As New DamageTypesDAL()
        ' The listing returns the seeded row with a positive ID.
        Assert.Contains(dal.RetrieveDamagesTypes(), Function(d) d.DamageTypeDesc = "Dent " & U AndAlso d.DamageTypeID > 0)
        ' The damage-type writer takes a GuestType and stores it as a guest type. It is read back
        ' below through GuestTypesDAL.
        Dim g As New GuestType With {.GuestTypeDesc = "Via damage " & U, .TicketPrefix = "D" & U, .TicketStart = "1", .TicketEnd = "99"}
        Dim errorId As Integer = -1
        ' errorId starts at -1, so the 0 afterwards shows the call set it on success.
        Assert.True(dal.AddUpdateOrDeleteDamageType(g, 1, T, errorId))
        Assert.Equal(0, errorId)
        Assert.Equal("Via damage " & U, New GuestTypesDAL().RetrieveGuestType(g.GuestTypeID).GuestTypeDesc)
    End Sub

    ' J3.15
    <Fact>
    Public Sub EftposPayments_Add_Lookups_Taxes_Prepaid_Update_Delete()
        Dim dal As New EftposTransactionDAL()
        Dim ptid = NewId(), ticket = "E" & U, paid = New DateTime(2031, 2, 5, 12, 0, 0)
        Dim tx As New EftposTransaction With {.TransactionType = "S", .CardLast4Numbers = "4242", .Amount = 30D, .StatusCode = "A",
            .TransactionDateTime = paid, .ParkingTransID = CStr(ptid), .CustomerName = "Pat", .TicketNumber = ticket, .TransactionNumber = "N" & U}
        Assert.True(dal.AddUpdateOrDeleteEftposTransaction(tx, 1, User()))
        ' Lookups by parking transaction and by ticket return lists. The lookup by transaction
        ' number returns one object, or Nothing when the number is unknown.
        Assert.Equal("4242", Assert.Single(dal.RetrieveEftposTransactionByParkingTransID(ptid, Cs)).CardLast4Numbers)
        Assert.Equal(tx.TransactionID, dal.RetrieveEftposTransactionByTransactionNumber("N" & U).TransactionID)
        Assert.Equal("Pat", Assert.Single(dal.RetrieveEftposTransactionByTicketNumber(ticket, Cs)).CustomerName)
        Assert.Null(dal.RetrieveEftposTransactionByTransactionNumber("none" & U))
        ' TaxLines(3, 2.1D) gives one line with TaxID 3.
        Assert.True(dal.UpdateEftposTaxes(tx.TransactionID, TaxLines(3, 2.1D)))
        Assert.Equal(2.1D, Assert.Single(New TaxesDAL().RetrieveEftposTaxes(tx.TransactionID)).Amount)
        ' At the payment time the prepaid sum is 30, and it becomes 31 after the update.
        Assert.Equal(30D, dal.GetPrepaidEftposAmount(ticket, paid, Cs))
        tx.Amount = 31D
        Assert.True(dal.AddUpdateOrDeleteEftposTransaction(tx, 2, User(), Caller()))
        Assert.Equal(31D, dal.GetPrepaidEftposAmount(ticket, paid, "", Caller()))
        Assert.True(dal.AddUpdateOrDeleteEftposTransaction(tx, 3, User()))
        Assert.Empty(dal.RetrieveEftposTransactionByTicketNumber(ticket))
    End Sub

    ' J3.16
    <Fact>
    Public Sub FrequentParker_Add_Search_Update_AtMaster_Delete()
        Dim dal As New FrequentParkerDAL()
        ' DateTime.MinValue stands for no date in the search. Zeros and an empty string leave the
        ' other filters off.
        Dim driver As Long = NewId(), ptid As Long = NewId(), checkIn = New DateTime(2031, 6, 1, 8, 0, 0), none = DateTime.MinValue
        Dim f As New FrequentParkerActivity With {.MasterDriverID = driver, .CheckIn_DateTime = checkIn, .PaidDateTime = checkIn.AddHours(3),
            .Points = 10, .TotalFee = 25D, .Status = 1, .TicketNumber = "F" & U, .ParkingTransID = ptid}
        Assert.True(dal.AddUpdateOrDeleteFrequentParkerActivity(f, 1, User()))
        Dim dt As DataTable = Nothing
        ' The search fills dt by reference. A range one day either side of check-in finds the
        ' single row.
        Assert.True(dal.RetrieveFrequentParkerActivity(0, 0, "", driver, checkIn.AddDays(-1), checkIn.AddDays(1), dt))
        Assert.Equal(checkIn, CDate(Assert.Single(dt.Rows.Cast(Of DataRow)())("CheckIn_DateTime")))
        ' A range starting after check-in returns True but sets dt to Nothing. No match is
        ' therefore not a failure.
        Assert.True(dal.RetrieveFrequentParkerActivity(0, 0, "", driver, checkIn.AddDays(1), none, dt))
        Assert.Null(dt)
        f.Points = 12
        Assert.True(dal.AddUpdateOrDeleteFrequentParkerActivity(f, 2, User(), Caller()))
        ' Searching by activity ID alone shows the updated Points of 12.
        Assert.True(dal.RetrieveFrequentParkerActivity(f.FrequentParkerActivityID, 0, "", 0, none, none, dt))
        Assert.Equal(12, CInt(dt.Rows(0)("Points")))
        ' The master database is the caller's connection; the master's new ID is kept apart.
        Dim localId = f.FrequentParkerActivityID
        ' Writes a copy through the caller connection and stores its new ID in
        ' MasterFrequentParkerActivityID. The local FrequentParkerActivityID is left as it was.
        Assert.True(dal.AddUpdateOrDeleteFrequentParkerActivityAtMaster(f, 1, User(), Caller()))
        Assert.Equal(localId, f.FrequentParkerActivityID)
        Assert.NotEqual(0L, f.MasterFrequentParkerActivityID)
        ' Both copies share the parking transaction and ticket. The search finds 2 rows, so the
        ' copy written through Caller's connection is visible to this search.
        Assert.True(dal.RetrieveFrequentParkerActivity(0, ptid, "F" & U, 0, none, none, dt))
        Assert.Equal(2, dt.Rows.Count)
        ' Deletes by the local ID, which is still in f. A search by that ID then gives Nothing.
        Assert.True(dal.AddUpdateOrDeleteFrequentParkerActivity(f, 3, User(), Nothing, Cs))
        Assert.True(dal.RetrieveFrequentParkerActivity(localId, 0, "", 0, none, none, dt))
        Assert.Null(dt)
    End Sub

    ' J3.17
    <Fact>
    Public Sub FrontingAreas_Add_Read_Update_Delete()
        Dim dal As New FrontingAreaDAL()
        ' The fronting area is keyed by an AreaID taken from NewId.
        Dim f As New FrontingArea With {.AreaID = NewId(), .GroupAValets = 2, .GroupAMinutes = 5, .GroupCMinutes = 15, .FrontsWaiting = 3}
        Assert.True(dal.AddUpdateOrDeleteFrontingArea(f, 1, T))
        Assert.Equal(15, Assert.Single(dal.RetrieveFrontingAreas(f.AreaID)).GroupCMinutes)
        ' ConvertToString writes each property as Name:value followed by " , ". The check looks
        ' for one such pair.
        Assert.Contains("GroupCMinutes:15 , ", dal.ConvertToString(f))
        f.FrontsWaiting = 1
        Assert.True(dal.AddUpdateOrDeleteFrontingArea(f, 2, T))
        ' The list-all result is narrowed by area ID with Single, so a second row for this area
        ' would fail the check.
        Assert.Equal(1, dal.RetrieveFrontingAreas().Single(Function(x) x.AreaID = f.AreaID).FrontsWaiting)
        Assert.True(dal.AddUpdateOrDeleteFrontingArea(f, 3, T))
        Assert.Empty(dal.RetrieveFrontingAreas(f.AreaID))
    End Sub

    ' J3.18
    <Fact>
    Public Sub FrontingValets_InQueueOrder_FilteredByBalanceBreakAndEmployee_AndForTheMonitor()
        Dim area = NewId(), e1 = NewId(), e2 = NewId(), e3 = NewId()
        ' Seeds three valets. e1 has balance 2 and queued 30 minutes ago, and e2 has balance 0 and
        ' queued 20 minutes ago. e3 has balance 1, is on break and queued now.
        Sql("INSERT INTO prk.FrontingValets (AreaID, EmployeeID, Balance, IsOnBreak, QueuedDateTime) VALUES ({0}, {1}, 2, false, " &
            "now() - interval '30 minutes'), ({0}, {2}, 0, false, now() - interval '20 minutes'), ({0}, {3}, 1, true, now())", area, e1, e2, e3)
        Dim dal As New FrontingEmployeeDAL()
        ' The plain listing is in queue order, earliest first: e1, e2, e3.
        Assert.Equal({e1, e2, e3}, dal.RetrieveFrontingEmployees(area).Select(Function(v) v.EmployeeID))
        ' GreaterBalance keeps balances above 0, which are e1 with 2 and e3 with 1.
        Assert.Equal({e1, e3}, dal.RetrieveFrontingEmployees(area, GreaterBalance:=True).Select(Function(v) v.EmployeeID))
        ' NotOnBreak drops e3.
        Assert.Equal({e1, e2}, dal.RetrieveFrontingEmployees(area, NotOnBreak:=True).Select(Function(v) v.EmployeeID))
        ' Passing an employee ID narrows the result to that valet, and e2's balance of 0 comes
        ' back.
        Assert.Equal(0, Assert.Single(dal.RetrieveFrontingEmployees(area, e2)).Balance)
        ' For the monitor with breaks excluded, e1 and e2 get queue positions 1 and 2. e1 has
        ' waited about 30 minutes, and the range 29 to 31 allows for rounding between insert and
        ' read.
        Dim monitor = New FrontingMonitorEmployeeDAL().RetrieveFrontingMonitorEmployees(area, NotOnBreak:=True, ForMonitor:=True)
        Assert.Equal({1, 2}, monitor.Select(Function(v) v.QueuePosition))
        Assert.InRange(monitor(0).MinutesWaiting, 29, 31)
        ' Without ForMonitor, MinutesWaiting stays 0.
        Assert.Equal(0, New FrontingMonitorEmployeeDAL().RetrieveFrontingMonitorEmployees(area)(0).MinutesWaiting)
    End Sub

    ' J3.19
    <Fact>
    Public Sub GarageAccess_Add_ReadByIdAndDevice_Update_Delete()
        Dim dal As New GarageAccessDAL()
        Dim device = NewId(), at = New DateTime(2031, 7, 8, 9, 10, 0)
        Dim g As New GarageAccess With {.DeviceID = device, .EmployeeNumber = "E1", .GarageAccessDateTime = at, .IsSuccess = True, .Message = "Opened"}
        ' The add fills in GarageAccessID, which the read below uses.
        Assert.True(dal.AddUpdateOrDeleteGarageAccess(g, 1, T))
        Assert.Equal(at, Assert.Single(dal.RetrieveGarageAccess(g.GarageAccessID)).GarageAccessDateTime)
        g.IsSuccess = False
        g.Message = "Denied"
        Assert.True(dal.AddUpdateOrDeleteGarageAccess(g, 2, T))
        ' -1 skips the ID filter, so the device alone selects. After the update, the one row shows
        ' failure and the new message.
        Dim back = Assert.Single(dal.RetrieveGarageAccess(-1, device))
        Assert.False(back.IsSuccess)
        Assert.Equal("Denied", back.Message)
        Assert.True(dal.AddUpdateOrDeleteGarageAccess(g, 3, T))
        Assert.Empty(dal.RetrieveGarageAccess(-1, device))
    End Sub

    ' J3.20
    <Fact>
    Public Sub GuestTypes_Add_ListGetByRangeAndDefault_SystemTypes_Update_Delete()
        Dim dal As New GuestTypesDAL()
        ' SystemGuestTypeID 1 is read back below with the description Hotel. The read fills
        ' SystemGuestTypeDesc from the system type ID.
        Dim g As New GuestType With {.GuestTypeDesc = "Hotel guest " & U, .SystemGuestTypeID = 1, .TicketPrefix = "H" & U, .TicketStart = "1000",
            .TicketEnd = "1999", .AllowSMSRequest = True, .UseAsDefault = True}
        Dim errorId As Integer = -1
        ' errorId starts at -1, so 0 after the call marks success.
        Assert.True(dal.AddUpdateOrDeleteGuestType(g, 1, T, errorId, Cs))
        Assert.Equal(0, errorId)
        Dim one = dal.RetrieveGuestType(g.GuestTypeID)
        Assert.Equal("Hotel", one.SystemGuestTypeDesc)
        Assert.True(one.AllowSMSRequest)
        ' A new type's TicketNext equals its TicketStart.
        Assert.Equal("1000", one.TicketNext)
        Assert.Contains(dal.RetrieveGuestTypes(Cs), Function(x) x.GuestTypeID = g.GuestTypeID)
        ' The range lookup takes a ticket number and a prefix. 1500 falls inside 1000 to 1999, but
        ' 2500 does not until the update moves TicketEnd to 2999.
        Assert.Equal(g.GuestTypeID, dal.RetrieveGuestTypeByTicketRange(1500, "H" & U).GuestTypeID)
        Assert.Null(dal.RetrieveGuestTypeByTicketRange(2500, "H" & U, Cs))
        ' UseAsDefault True makes this the default guest type.
        Assert.Equal(g.GuestTypeID, dal.RetrieveDefaultGuestType(Cs).GuestTypeID)
        Assert.Contains(dal.RetrieveSystemGuestTypes(), Function(s) s.SystemGuestTypeID = 2)
        ' System guest types 2 and 4 are expected to exist already, with type 4 described as
        ' Monthly.
        Assert.Equal("Monthly", dal.RetrieveSystemGuestType(4).SystemGuestTypeDesc)
        g.TicketEnd = "2999"
        g.UseAsDefault = False
        Assert.True(dal.AddUpdateOrDeleteGuestType(g, 2, T, errorId))
        Assert.Equal(g.GuestTypeID, dal.RetrieveGuestTypeByTicketRange(2500, "H" & U).GuestTypeID)
        Assert.True(dal.AddUpdateOrDeleteGuestType(g, 3, T, errorId))
        ' After the delete, the read by ID gives Nothing.
        Assert.Null(dal.RetrieveGuestType(g.GuestTypeID, Cs))
    End Sub

    ' J3.21, J5.2
    <Fact>
    Public Sub TicketRequests_IssueTheRangeInTurn_ThenMinus110_AndAreMarkedGenerated()
        Dim dal As New GuestTypesDAL()
        ' A range of only two tickets. The leading zeros of TicketStart stay in the issued
        ' numbers.
        Dim g As New GuestType With {.GuestTypeDesc = "Kiosk " & U, .TicketPrefix = "T" & U, .TicketStart = "0098", .TicketEnd = "0099"}
        Dim errorId As Integer, device = NewId(), ticket As String = Nothing, first As Long, second As Long
        Assert.True(dal.AddUpdateOrDeleteGuestType(g, 1, T, errorId))
        ' Each request returns the issued ticket and a request ID by reference. The first request
        ' takes 0098 after the prefix.
        Assert.True(dal.AddGenerateTicketRequest(device, g.GuestTypeID, ticket, T, errorId, first))
        Assert.Equal("T" & U & "0098", ticket)
        ' LookNextTicketNumber shows 0099 without issuing it, since the next request still gets
        ' 0099.
        Assert.Equal("T" & U & "0099", New ValetHandler.TicketsDAL().LookNextTicketNumber(g.GuestTypeID))
        Assert.True(dal.AddGenerateTicketRequest(device, g.GuestTypeID, ticket, T, errorId, second, Cs))
        Assert.Equal("T" & U & "0099", ticket)
        ' Request IDs grow, so the second is larger than the first.
        Assert.True(second > first)
        ' A third request finds the range used up. It gives False with errorId -110.
        Assert.False(dal.AddGenerateTicketRequest(device, g.GuestTypeID, ticket, T, errorId, second))
        Assert.Equal(-110, errorId)
        ' Generate marks pending requests as generated, so this device has none left unmarked. The
        ' second call, with nothing pending, still returns True.
        Assert.True(dal.AddGenerateTicketRequest_Generate(Cs))
        Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM prk.GenerateTicketRequests WHERE NOT IsGenerated AND DeviceID = {0}", device)))
        Assert.True(dal.AddGenerateTicketRequest_Generate("", Caller()))
    End Sub

    ' J3.22
    <Fact>
    Public Sub HotelInterfaceLog_Pending_Answered_ByTransaction_AndStatusEntry()
        Dim dal As New HotelInterfaceDAL()
        Dim hotel = NewId()
        ' A new batch transaction with no Response yet.
        Dim tx As New HotelInterfaceBatchTransaction With {.HotelID = hotel, .Message = "IN " & U, .MessageReceivedDateTime = New DateTime(2031, 1, 1), .Port = 5001}
        Assert.True(dal.AddUpdateOrDeleteHotelInterfaceBatchTransaction(tx, Enums.ActionType.Add))
        ' First argument 1 lists only this hotel's rows that still have no response. Once ACK is
        ' set, that list is empty.
        Assert.Equal(tx.TransactionID, Assert.Single(dal.RetrieveHotelInterfaceBatchTransactions(1, hotel)).TransactionID)
        tx.Response = "ACK"
        Assert.True(dal.AddUpdateOrDeleteHotelInterfaceBatchTransaction(tx, Enums.ActionType.Update, Caller()))
        Assert.Empty(dal.RetrieveHotelInterfaceBatchTransactions(1, hotel))
        ' First argument 0 lists the hotel's rows whatever their response.
        Assert.Equal("ACK", Assert.Single(dal.RetrieveHotelInterfaceBatchTransactions(0, hotel)).Response)
        ' First argument 2, with hotel 0, looks up by transaction ID.
        Assert.Equal("IN " & U, Assert.Single(dal.RetrieveHotelInterfaceBatchTransactions(2, 0, tx.TransactionID, Cs)).Message)
        Assert.True(dal.AddUpdateOrDeleteHotelInterfaceBatchTransaction(tx, Enums.ActionType.Delete))
        Assert.Empty(dal.RetrieveHotelInterfaceBatchTransactions(0, hotel))
        ' Writes two interface status texts, both ending in a space and U, which the LIKE below
        ' counts.
        Assert.True(dal.AddInterfaceStatus("Up " & U))
        Assert.True(dal.AddInterfaceStatus("Down " & U, Caller()))
        Assert.Equal(2L, CLng(Sql("SELECT count(*) FROM htl.InterfaceStatus WHERE ResultText LIKE '% {0}'", U)))
    End Sub

    ' J3.23
    <Fact>
    Public Sub Hotels_Add_Read_Update_Delete()
        Dim dal As New HotelsDAL()
        ' InterfacePort 0 is stored and read back as 0.
        Dim h As New Hotel With {.HotelDesc = "Inn " & U, .InterfaceType = "FIAS", .HotelPort = "5010", .InterfacePort = 0}
        Assert.True(dal.AddUpdateOrDeleteHotel(h, 1))
        Dim back = Assert.Single(dal.RetrieveHotels(h.HotelID, Cs))
        Assert.Equal("FIAS", back.InterfaceType)
        Assert.Equal(0, back.InterfacePort)
        h.InterfacePort = 6020
        ' This update overload also takes a 0 argument and the connection string. The read
        ' afterwards shows the new port.
        Assert.True(dal.AddUpdateOrDeleteHotel(h, 2, 0, Cs))
        Assert.Equal(6020, dal.RetrieveHotels().Single(Function(x) x.HotelID = h.HotelID).InterfacePort)
        Assert.True(dal.AddUpdateOrDeleteHotel(h, 3))
        Assert.Empty(dal.RetrieveHotels(h.HotelID))
    End Sub

    ' J3.24, J3.28, J3.33
    <Fact>
    Public Sub KronosRows_Members_AndTextFilePlayers_AreRead()
        ' The employee and shift are written through EmployeesHandler so that the Kronos read has
        ' a real shift.
        Dim emp As New Employee With {.EmployeeNumber = "K" & U, .FirstName = "Kay", .LastName = "Ro"}
        Assert.True(New EmployeesHandler.EmployeesDAL().AddUpdateOrDeleteEmployee(emp, Enums.ABCAction.Create))
        ' Code 1 adds the shift with only its start time. Code 2 then sets its end time.
        Dim shift As New EmployeeTime With {.EmployeeID = emp.EmployeeID, .LocationID = 1, .StartDateTime = #2026-03-04 07:58#}
        Assert.True(New EmployeesHandler.EmployeeTimeDAL().AddUpdateOrDeleteEmployeeTime(shift, User(), 1))
        shift.EndDateTime = #2026-03-04 16:05#
        Assert.True(New EmployeesHandler.EmployeeTimeDAL().AddUpdateOrDeleteEmployeeTime(shift, User(), 2))
        Dim k As New KronosDAL()
        ' The shift becomes an IN punch at its start and an OUT punch at its end. The date is
        ' month/day/year and the time is 24-hour hours:minutes.
        Assert.Equal({"03/04/2026 07:58 IN", "03/04/2026 16:05 OUT"}, k.RetrieveKronosFileRecords("2026-03-04").Where(Function(r) r.EmployeeNumber = "K" & U).Select(Function(r) $"{r.PunchDate} {r.PunchTime} {r.PunchType}"))
        ' Uses the caller-connection overload. The next day gives no rows for this employee.
        Assert.Empty(k.RetrieveKronosFileRecords("2026-03-05", Caller()).Where(Function(r) r.EmployeeNumber = "K" & U))
        Assert.Equal(2, k.RetrieveKronosFileRecords("2026-03-04", Nothing, Cs).Where(Function(r) r.EmployeeNumber = "K" & U).Count())
        ' Member records and text-file players have no writer used here, so they are seeded
        ' directly and read back through the listing calls.
        Sql("INSERT INTO prk.MemberRecords (MemberNumber, LastName, MemberLevel) VALUES ('N{0}', 'Lee', 'Gold')", U)
        Assert.Equal("Gold", New MemberDAL().RetrieveMemberRecords().Single(Function(m) m.MemberNumber = "N" & U).MemberLevel)
        Assert.Contains(New MemberDAL().RetrieveMemberRecords(Caller()), Function(m) m.MemberNumber = "N" & U)
        Assert.Contains(New MemberDAL().RetrieveMemberRecords(Nothing, Cs), Function(m) m.MemberNumber = "N" & U)
        Sql("INSERT INTO prk.PlayersFromTextFile (PlayerCard, LastName, Tier) VALUES ('X{0}', 'Ng', 'Gold')", U)
        Assert.Equal("Ng", New PlayerCardTextDAL().RetrievePlayersFromTextFile().Single(Function(p) p.PlayerCard = "X" & U).LastName)
    End Sub

    ' J3.25
    <Fact>
    Public Sub States_Add_ReadByIdAndAbbreviation_ValidatePlates_Duplicates_Delete()
        Dim dal As New LicensePlatesDAL()
        ' Five hex characters in upper case. A U-based abbreviation never starts with Z or Q, so
        ' the swapped values below cannot match one.
        Dim abbrev = U.Substring(0, 5).ToUpper(), errNo As Integer, errMsg As String = ""
        Dim st As New State With {.StateDesc = "State " & U, .StateAbbrev = abbrev, .OrderBy = "1"}
        Assert.True(dal.AddUpdateOrDeleteState(st, 1, User()))
        Assert.Equal("State " & U, Assert.Single(dal.RetrieveStates(st.StateID, Cs)).StateDesc)
        Assert.Equal(st.StateID, dal.RetrieveStateByAbbrev(abbrev, Cs).StateID)
        ' The plate check takes the state abbreviation. A dotted plate is accepted, a hyphenated
        ' one is not, and an abbreviation with no state gives False.
        Assert.True(dal.IsValidLicensePlate("ABC.123", abbrev))
        Assert.False(dal.IsValidLicensePlate("AB-123", abbrev))
        Assert.False(dal.IsValidLicensePlate("ABC123", "Q" & U.Substring(4, 4)))
        ' Reusing the abbreviation makes the overload with error outputs report 2601, the number
        ' SQL Server uses for a duplicate key in a unique index, along with its message.
        Assert.False(dal.AddUpdateOrDeleteState(New State With {.StateDesc = "Other " & U, .StateAbbrev = abbrev}, 1, User(), errNo, errMsg))
        Assert.Equal(2601, errNo)
        Assert.Equal("This State Abbreviation already exists", errMsg)
        ' Reusing the description under a new abbreviation gives 2627, SQL Server's number for a
        ' unique-constraint violation. So description and abbreviation are each checked as unique.
        Assert.False(dal.AddUpdateOrDeleteState(New State With {.StateDesc = "State " & U, .StateAbbrev = "Z" & abbrev.Substring(1)}, 1, User(), errNo, errMsg))
        Assert.Equal(2627, errNo)
        Assert.Equal("This State already exists", errMsg)
        st.StateDesc = "Renamed " & U
        Assert.True(dal.AddUpdateOrDeleteState(st, 2, User()))
        Assert.Equal("Renamed " & U, dal.RetrieveStateByAbbrev(abbrev).StateDesc)
        Assert.True(dal.AddUpdateOrDeleteState(st, 3, User()))
        ' After the delete, the abbreviation lookup gives Nothing.
        Assert.Null(dal.RetrieveStateByAbbrev(abbrev))
    End Sub

    ' J3.26
    <Fact>
    Public Sub Locations_Add_ReadOneOrAll_Update_Delete()
        Dim dal As New LocationsDAL()
        ' HotelID -1 is accepted on add.
        Dim l As New Location With {.LocationDesc = "Lobby " & U, .HotelID = -1, .GroupArea = 2}
        Assert.True(dal.AddUpdateOrDeleteLocation(l, 1, T))
        Assert.Equal(2, Assert.Single(dal.RetrieveLocations(l.LocationID)).GroupArea)
        Assert.Contains(dal.RetrieveAllLocations(Cs), Function(x) x.LocationID = l.LocationID)
        l.LocationPrinter = "P1"
        Assert.True(dal.AddUpdateOrDeleteLocation(l, 2, T))
        ' Reading with an empty string and a caller connection shows the printer set by the
        ' update.
        Assert.Equal("P1", Assert.Single(dal.RetrieveLocations(l.LocationID, "", Caller())).LocationPrinter)
        Assert.True(dal.AddUpdateOrDeleteLocation(l, 3, T))
        Assert.Empty(dal.RetrieveLocations(l.LocationID, Cs))
    End Sub

    ' J3.27
    <Fact>
    Public Sub ManagersEventLog_IsRecorded()
        Dim emp = NewId()
        ' Two events for the same employee ID, one through each overload.
        Assert.True(New ManagersLogEventDAL().AddManagersEventLog(3, emp, "M" & U, "Key handed over"))
        Assert.True(New ManagersLogEventDAL().AddManagersEventLog(4, emp, "M" & U, "Key returned", Caller()))
        ' string_agg orders by event type, so the expected text is 3,4 whichever insert ran first.
        Assert.Equal("3,4", CStr(Sql("SELECT string_agg(EventTypeID::text, ',' ORDER BY EventTypeID) FROM prk.ManagersEventLog WHERE EventEmployeeID = {0}", emp)))
    End Sub

    ' J3.29
    <Fact>
    Public Sub MobilePayments_Add_Lookups_Taxes_Prepaid_Update_Delete()
        Dim dal As New MobilePaymentTransactionDAL()
        ' last4 is the remainder of a NewId value by 10000, written without zero padding.
        Dim ptid = NewId(), ticket = "W" & U, last4 = CStr(NewId() Mod 10000), paid = New DateTime(2031, 2, 6, 13, 0, 0)
        Dim tx As New MobilePaymentTransaction With {.TransactionType = "S", .Amount = 8D, .ConvenienceFee = 0.5, .StatusCode = "A",
            .TransactionDateTime = paid, .ParkingTransID = CStr(ptid), .TicketNumber = ticket, .TransactionNumber = "MP" & U, .CardLast4Numbers = last4}
        Assert.True(dal.AddUpdateOrDeleteMobilePaymentTransaction(tx, 1, User()))
        ' The payment stores UserID 7, taken from User().
        Assert.Equal(7, Assert.Single(dal.RetrieveMobilePaymentTransactionByParkingTransID(ptid, Cs)).UserID)
        Assert.Equal(tx.TransactionID, dal.RetrieveMobilePaymentTransactionByTransactionNumber("MP" & U, Cs).TransactionID)
        ' ConvenienceFee is a floating value and is compared as 0.5.
        Assert.Equal(0.5, Assert.Single(dal.RetrieveMobilePaymentTransactionByTicketNumber(ticket, "", Caller())).ConvenienceFee)
        ' Other payments may share these digits, so Contains is used rather than Single.
        Assert.Contains(dal.RetrieveMobilePaymentTransactionByLast4Numbers(last4, Cs), Function(m) m.TransactionID = tx.TransactionID)
        ' This tax writer overload takes an empty string and a caller connection.
        Assert.True(dal.UpdateMobilePaymentTaxes(tx.TransactionID, TaxLines(5, 0.4D), "", Caller()))
        Assert.Equal(0.4D, Assert.Single(New TaxesDAL().RetrieveMobilePaymentTaxes(tx.TransactionID, Cs)).Amount)
        Assert.Equal(8D, dal.GetPrepaidMobilePaymentAmount(ticket, paid, Cs))
        tx.Amount = 9D
        Assert.True(dal.AddUpdateOrDeleteMobilePaymentTransaction(tx, 2, User(), Caller()))
        Assert.Equal(9D, dal.GetPrepaidMobilePaymentAmount(ticket, paid, "", Caller()))
        Assert.True(dal.AddUpdateOrDeleteMobilePaymentTransaction(tx, 3, User(), Nothing, Cs))
        Assert.Empty(dal.RetrieveMobilePaymentTransactionByTicketNumber(ticket, Cs))
    End Sub

    ' J3.30
    <Fact>
    Public Sub GateOpenings_Add_ReadByIdAndDevice_Update_Delete()
        Dim dal As New OpenGateDAL()
        Dim o As New OpenGate With {.DeviceID = NewId(), .COMPort = 3, .OpenGateDateTime = New DateTime(2031, 3, 3), .IsGateOpen = True, .EmployeeID = 12}
        ' OpenGateDAL takes ActionType members rather than numeric codes.
        Assert.True(dal.AddUpdateOrDeleteOpenGate(o, ActionType.Insert, T))
        Assert.Equal(3, Assert.Single(dal.RetrieveOpenGate(o.OpenGateID)).COMPort)
        o.IsGateOpen = False
        Assert.True(dal.AddUpdateOrDeleteOpenGate(o, ActionType.Update, T))
        ' -1 skips the ID filter, so the device selects the row.
        Assert.False(Assert.Single(dal.RetrieveOpenGate(-1, o.DeviceID)).IsGateOpen)
        Assert.True(dal.AddUpdateOrDeleteOpenGate(o, ActionType.Delete, T))
        Assert.Empty(dal.RetrieveOpenGate(-1, o.DeviceID))
    End Sub

    ' J3.31
    <Fact>
    Public Sub Parties_Add_GetListAvailable_DuplicateNameGives1030_Delete()
        Dim dal As New PartiesDAL()
        ' The start and end times are given as text.
        Dim p As New Party With {.PartyDesc = "Gala " & U, .Size = 40, .StartDateTime = "2031-08-01 18:00", .EndDateTime = "2031-08-01 23:00",
            .Notes = "VIP", .HostedAmount = 150D}
        Dim errorId As Integer
        Assert.True(dal.AddUpdateOrDeleteParties(p, enumAction.Add, T, errorId))
        ' RetrieveParty returns one object, and three overloads read the same row.
        Assert.Equal(150D, dal.RetrieveParty(p.PartyID).HostedAmount)
        Assert.Equal(40, dal.RetrieveParty(p.PartyID, Cs).Size)
        Assert.Equal("VIP", dal.RetrieveParty(p.PartyID, "", Caller()).Notes)
        Assert.Contains(dal.RetrieveParties(), Function(x) x.PartyID = p.PartyID)
        ' A time inside the party's start and end makes it available. The same hour a day later
        ' does not.
        Assert.Contains(dal.RetrieveAvailableParties(New DateTime(2031, 8, 1, 19, 0, 0)), Function(x) x.PartyID = p.PartyID)
        Assert.DoesNotContain(dal.RetrieveAvailableParties(New DateTime(2031, 8, 2, 19, 0, 0)), Function(x) x.PartyID = p.PartyID)
        ' A second party with the same description is refused with errorId 1030, even with
        ' different times.
        Dim twin As New Party With {.PartyDesc = "Gala " & U, .StartDateTime = "2031-09-01", .EndDateTime = "2031-09-02"}
        Assert.False(dal.AddUpdateOrDeleteParties(twin, enumAction.Add, T, errorId))
        Assert.Equal(1030, errorId)
        Assert.True(dal.AddUpdateOrDeleteParties(p, enumAction.Delete, T, errorId))
        ' After the delete, RetrieveParty gives Nothing.
        Assert.Null(dal.RetrieveParty(p.PartyID))
    End Sub

    ' J3.32, J3.35
    <Fact>
    Public Sub PlayerCardEntries_CountTodaysVisits_AndTheTierAllowance()
        Dim dal As New PlayerCardEntryDAL(), tiers As New PlayerCardTransactionDAL()
        Dim card = "PC" & U, tier = "Gold" & U
        ' This tier allows one visit a day.
        Sql("INSERT INTO prk.PlayerCardTiers (Tier, VisitsPerDay) VALUES ('{0}', 1)", tier)
        ' With no entries yet, the card may be used.
        Assert.True(tiers.AllowToUsePlayerCardBasisOnTheTier(card, tier))
        Dim e As New PlayerCardEntry With {.EntryEmployeeID = 4, .PlayerCard = card, .GuestName = "Lou", .Direction = "IN"}
        Assert.True(dal.AddUpdateOrDeletePlayerCardEntry(e, ActionType.Insert, T))
        Assert.Equal("Lou", Assert.Single(dal.RetrievePlayerCardEntry(e.PlayerCardEntryID)).GuestName)
        ' One entry today counts as one visit, which reaches the tier's limit of 1, so use is
        ' refused next. A tier with no row also gives False.
        Assert.Equal(1, dal.RetrieveNumberOfDailyVisits(card))
        Assert.False(tiers.AllowToUsePlayerCardBasisOnTheTier(card, tier))
        Assert.False(tiers.AllowToUsePlayerCardBasisOnTheTier(card, "None" & U))
        Dim second As New PlayerCardEntry With {.EntryEmployeeID = 4, .PlayerCard = card, .Direction = "IN"}
        Assert.True(dal.AddUpdateOrDeletePlayerCardEntry(second, ActionType.Insert, T))
        ' The second argument gives the start of the day's window as text. With both entries, the
        ' count is 2.
        Assert.Equal(2, dal.RetrieveNumberOfDailyVisits(card, "12:00 AM"))
        second.GuestName = "Sam"
        Assert.True(dal.AddUpdateOrDeletePlayerCardEntry(second, ActionType.Update, T))
        Assert.Equal("Sam", dal.RetrievePlayerCardEntry(second.PlayerCardEntryID)(0).GuestName)
        Assert.True(dal.AddUpdateOrDeletePlayerCardEntry(second, ActionType.Delete, T))
        ' Deleting the second entry brings the count back to 1.
        Assert.Equal(1, dal.RetrieveNumberOfDailyVisits(card))
    End Sub

    ' J3.34
    <Fact>
    Public Sub PlayerCardPayments_Add_Lookups_Taxes_Prepaid_Delete()
        Dim dal As New PlayerCardTransactionDAL()
        Dim ptid = NewId(), ticket = "Y" & U, paid = New DateTime(2031, 2, 7, 14, 0, 0)
        Dim tx As New PlayerCardTransaction With {.PlayerCard = "PC" & U, .Amount = 6D, .ParkingTransID = CStr(ptid), .TicketNumber = ticket,
            .TransactionDateTime = paid, .PointsRedeemed = "60"}
        ' The player-card writer takes BaseObject.ActionType values, and here a caller connection.
        Assert.True(dal.AddUpdateOrDeletePlayerCardTransaction(tx, BaseObject.ActionType.AddValue, User(), Caller()))
        Assert.Equal("60", Assert.Single(dal.RetrievePlayerCardTransactionByParkingTransID(ptid, Cs)).PointsRedeemed)
        Assert.Equal(tx.TransactionID, Assert.Single(dal.RetrievePlayerCardTransactionByTicketNumber(ticket, Cs)).TransactionID)
        Assert.Single(dal.RetrievePlayerCardTransactionByParkingTransIDUsingConn(ptid, Caller()))
        ' At the payment time the 6 counts. An hour before, nothing does.
        Assert.Equal(6D, dal.GetPrepaidPlayerCardAmount(ticket, paid, "", Caller()))
        Assert.Equal(0D, dal.GetPrepaidPlayerCardAmount(ticket, paid.AddHours(-1), Cs))
        ' TaxLines(6, 0.3D) gives one line with TaxID 6.
        Assert.True(dal.UpdatePlayerCardTaxes(tx.TransactionID, TaxLines(6, 0.3D), Cs))
        Assert.Equal(6, Assert.Single(New TaxesDAL().RetrievePlayerCardTaxes(tx.TransactionID, Cs)).TaxID)
        Assert.True(dal.AddUpdateOrDeletePlayerCardTransaction(tx, BaseObject.ActionType.DeleteValue, User(), Nothing, Cs))
        Assert.Empty(dal.RetrievePlayerCardTransactionByParkingTransID(ptid, "", Caller()))
    End Sub

    ' J3.36, J3.39
    <Fact>
    Public Sub PlayerInterests_AndClaimTypes_Add_Read_Update_Delete()
        Dim pi As New PlayerInterestDAL()
        Dim i As New PlayerInterest With {.InterestNumber = "I" & U, .PlayerInterestDesc = "Slots", .OvernightRateID = 2}
        ' Player interests take BaseObject.ActionType values and type claims take enumAction. Both
        ' go through add, update and delete with read-backs.
        Assert.True(pi.AddUpdateOrDeletePlayerInterest(i, BaseObject.ActionType.AddValue, T))
        Assert.Equal("Slots", Assert.Single(pi.RetrievePlayerInterest(i.PlayerInterestID)).PlayerInterestDesc)
        i.OvernightRateID = 3
        Assert.True(pi.AddUpdateOrDeletePlayerInterest(i, BaseObject.ActionType.UpdateValue, T))
        Assert.Equal(3, pi.RetrievePlayerInterest().Single(Function(x) x.PlayerInterestID = i.PlayerInterestID).OvernightRateID)
        Assert.True(pi.AddUpdateOrDeletePlayerInterest(i, BaseObject.ActionType.DeleteValue, T))
        Assert.Empty(pi.RetrievePlayerInterest(i.PlayerInterestID))
        Dim tc As New TypeClaimsDAL()
        Dim c As New TypeClaim With {.TypeClaimDesc = "Scratch " & U}
        Assert.True(tc.AddUpdateOrDeleteTypeClaim(c, enumAction.Add, T))
        Assert.Equal("Scratch " & U, Assert.Single(tc.RetrieveTypeClaims(c.TypeClaimID)).TypeClaimDesc)
        c.TypeClaimDesc = "Dent " & U
        Assert.True(tc.AddUpdateOrDeleteTypeClaim(c, enumAction.Update, T))
        Assert.Contains(tc.RetrieveTypeClaims(), Function(x) x.TypeClaimDesc = "Dent " & U)
        Assert.True(tc.AddUpdateOrDeleteTypeClaim(c, enumAction.Delete, T))
        Assert.Empty(tc.RetrieveTypeClaims(c.TypeClaimID))
    End Sub

    ' J3.37
    <Fact>
    Public Sub Taxes_Add_Read_Update_Delete_AndTheBracketAmount()
        Dim dal As New TaxesDAL()
        ' Starts as a percentage tax of 7.5. The update changes the rate to 8.25.
        Dim tax As New Tax With {.TaxDesc = "City " & U, .TaxRate = 7.5D, .IsPercentage = True}
        Assert.True(dal.AddUpdateOrDeleteTax(tax, 1, T))
        Assert.True(Assert.Single(dal.RetreiveTaxes(tax.TaxID)).IsPercentage)
        tax.TaxRate = 8.25D
        Assert.True(dal.AddUpdateOrDeleteTax(tax, 2, T))
        Assert.Equal(8.25D, Assert.Single(dal.RetreiveTaxes(tax.TaxID, Caller())).TaxRate)
        Assert.True(dal.AddUpdateOrDeleteTax(tax, 3, T))
        Assert.Empty(dal.RetreiveTaxes(tax.TaxID))
        ' A rate ID from a NewId value, so the seeded brackets do not mix with other runs'.
        Dim rate = 1000D + NewId() Mod 100000
        ' Each bracket row is rate, low bound, high bound and tax amount. 0 to 9.99 gives 0.5, and
        ' 10 to 19.99 gives 1.25.
        Sql("INSERT INTO prk.TaxBrackets VALUES ({0}, 0, 9.99, 0.5), ({0}, 10, 19.99, 1.25)", rate)
        ' 12 falls in the second bracket and 3 in the first. 50 falls in none and gives 0.
        Assert.Equal(1.25D, dal.RetrieveTaxAmountFromBracket(rate, 12D))
        Assert.Equal(0.5D, dal.RetrieveTaxAmountFromBracket(rate, 3D, Cs))
        Assert.Equal(0D, dal.RetrieveTaxAmountFromBracket(rate, 50D, "", Caller()))
    End Sub

    ' J3.38
    <Fact>
    Public Sub TicketAndPaymentTaxes_WrittenAndRead_AndPrepaidTaxesSummed()
        Dim dal As New TaxesDAL()
        ' Two tax lines, TaxID 1 at 1.1 and TaxID 2 at 2.2, used first for the ticket and then for
        ' the cash payment.
        Dim ptid As Long = NewId(), taxes = TaxLines(1, 1.1D, 2.2D)
        Assert.True(dal.UpdateTicketTaxes(ptid, taxes, Cs))
        Assert.Equal({1.1D, 2.2D}, dal.RetrieveTicketTaxes(ptid).Select(Function(x) x.Amount))
        Assert.Equal(2, dal.RetrieveTicketTaxesUsingConn(ptid, Caller()).Count)
        Assert.Equal(2, dal.RetrieveTicketTaxes(ptid, Cs).Count)
        Dim ticket = "Q" & U, paid = New DateTime(2031, 4, 4, 10, 0, 0)
        ' A cash payment at the paid time carrying both lines. It is followed by a comp payment
        ' two hours later with TaxID 1 at 1.1.
        Dim cash As New CashTransaction With {.Amount = 5D, .TransactionDateTime = paid, .TicketNumber = ticket}
        Assert.True(New CashTransactionDAL().AddUpdateOrDeleteCashTransaction(cash, 1, User()))
        Assert.True(New CashTransactionDAL().UpdateCashTaxes(cash.TransactionID, taxes))
        Dim comp As New CompTransaction With {.Amount = 3D, .TransactionDateTime = paid.AddHours(2), .TicketNumber = ticket}
        Assert.True(New CompTransactionDAL().AddUpdateOrDeleteCompTransaction(comp, 1, User(), Nothing, Cs))
        Assert.True(New CompTransactionDAL().UpdateCompTaxes(comp.TransactionID, TaxLines(1, 1.1D)))
        ' Prepaid taxes are summed per tax ID over payments up to the given time. Three hours
        ' after, both payments count: TaxID 1 is 1.1 + 1.1 = 2.2 and TaxID 2 is 2.2. One hour
        ' after, only the cash payment counts, giving 1.1 and 2.2.
        Assert.Equal({2.2D, 2.2D}, dal.RetrievePrepaidTaxes(ticket, paid.AddHours(3), "", Caller()).Select(Function(x) x.Amount))
        Assert.Equal({1.1D, 2.2D}, dal.RetrievePrepaidTaxes(ticket, paid.AddHours(1), Cs).Select(Function(x) x.Amount))
        Dim tid = NewId()
        ' Credit-card and posting taxes have no writer used here. One row of each is seeded with
        ' the same transaction ID.
        Sql("INSERT INTO prk.CreditCard_Taxes VALUES ({0}, 3, 0.7, 1); INSERT INTO htl.PostingTaxes VALUES ({0}, 4, 0.9, 1)", tid)
        Assert.Equal(0.7D, Assert.Single(dal.RetrieveCreditCardTaxes(tid, Cs)).Amount)
        Assert.Equal(4, Assert.Single(dal.RetrievePostingTaxes(tid, Cs)).TaxID)
    End Sub

    ' J3.40
    <Fact>
    Public Sub Vehicles_MakesModelsColours_Validate_CheckAndAdd_Delete()
        Dim dal As New VehiclesDAL()
        Dim mk As New VehicleMake With {.MakeDesc = "Make " & U, .ImageFileName = "m.png"}
        ' Makes, models and colours all take codes 1, 2 and 3 with a user.
        Assert.True(dal.AddUpdateOrDeleteMake(mk, 1, User()))
        Assert.Equal("m.png", Assert.Single(dal.RetrieveVehicleMakes(mk.MakeID, Cs)).ImageFileName)
        Assert.True(dal.IsValidVehicleMake(mk.MakeID, Cs))
        ' The negative of a NewId value matches no make.
        Assert.False(dal.IsValidVehicleMake(-NewId()))
        Dim md As New VehicleModel With {.MakeID = mk.MakeID, .ModelDesc = "Model " & U}
        Assert.True(dal.AddUpdateOrDeleteModel(md, 1, User()))
        ' A model added without OversizedRateID reads back 0.
        Assert.Equal(0, Assert.Single(dal.RetrieveVehicleModels(md.ModelID)).OversizedRateID)
        Assert.True(dal.IsValidVehicleModel(md.ModelID, Cs))
        md.OversizedRateID = 5
        Assert.True(dal.AddUpdateOrDeleteModel(md, 2, User()))
        Assert.Equal(5, Assert.Single(dal.RetrieveVehicleModesByMake(mk.MakeID)).OversizedRateID)
        ' With an existing make name, the call adds only the model. The second call differs only
        ' in letter case and adds nothing, so the make still has 2 models. A new make name adds
        ' the make as well.
        Assert.True(dal.CheckAndAddMakeAndModel("Make " & U, "Other " & U))
        Assert.True(dal.CheckAndAddMakeAndModel("MAKE " & U, "other " & U))
        Assert.Equal(2, dal.RetrieveVehicleModesByMake(mk.MakeID, Cs).Count)
        Assert.True(dal.CheckAndAddMakeAndModel("New make " & U, "New model " & U))
        Assert.Contains(dal.RetrieveVehicleMakes(), Function(m) m.MakeDesc = "New make " & U)
        Dim col As New VehicleColor With {.ColorDesc = "Teal " & U, .ColorHex = "#008080"}
        Assert.True(dal.AddUpdateOrDeleteColors(col, 1, User()))
        Assert.Equal("#008080", Assert.Single(dal.RetrieveVehicleColors(col.ColorID, Cs)).ColorHex)
        Assert.True(dal.IsValidVehicleColor(col.ColorID))
        Assert.True(dal.AddUpdateOrDeleteColors(col, 3, User()))
        ' After the colour is deleted, the validity check gives False.
        Assert.False(dal.IsValidVehicleColor(col.ColorID, Cs))
        ' The model is deleted before its make.
        Assert.True(dal.AddUpdateOrDeleteModel(md, 3, User()))
        Assert.True(dal.AddUpdateOrDeleteMake(mk, 3, User()))
        Assert.Empty(dal.RetrieveVehicleMakes(mk.MakeID))
    End Sub

    ' J3.41
    <Fact>
    Public Sub VinData_Add_LookUpByPartAndYear_DuplicateGivesFalse()
        Dim dal As New VINDataDAL()
        ' The VIN is a fixed start followed by U in upper case.
        Dim vin = "1HG" & U.ToUpper()
        Assert.True(dal.AddVINData(vin, "Honda", "Civic", "2019"))
        ' Lookup by VIN and year. A different year finds nothing.
        Assert.Equal("Civic", Assert.Single(dal.RetrieveVINData(vin, "2019")).Model)
        Assert.Empty(dal.RetrieveVINData(vin, "2020"))
        ' Adding the same data again gives False.
        Assert.False(dal.AddVINData(vin, "Honda", "Civic", "2019"))
    End Sub

    ' The write protocol: ErrorNumber not 0 or RowCount 0 give False; the identity comes back on insert only.
    <Fact>
    Public Sub Writes_AReportedErrorOrNoRowGiveFalse_AndOnlyAnInsertTakesTheIdentity()
        Dim spots As New AreaSpotsDAL()
        Dim s As New AreaSpot With {.AreaID = NewId(), .SpotNumber = "X" & U}
        Assert.True(spots.AddUpdateOrDeleteAreaSpot(s, 1, T))
        ' Same area and spot number as s.
        Dim dup As New AreaSpot With {.AreaID = s.AreaID, .SpotNumber = "X" & U}
        Assert.False(spots.AddUpdateOrDeleteAreaSpot(dup, 1, T))   ' duplicate key: ErrorNumber 2627
        ' A failed insert leaves the ID at 0.
        Assert.Equal(0, dup.AreaSpotID)
        ' An update of an ID that matches no row.
        Assert.False(New GarageAccessDAL().AddUpdateOrDeleteGarageAccess(New GarageAccess With {.GarageAccessID = -NewId()}, 2, T))   ' RowCount 0
        ' Deleting area -1 matches no row.
        Assert.False(New AreasDAL().AddUpdateOrDeleteArea(New Area With {.AreaID = -1}, 3, T))
        Dim id = s.AreaSpotID
        s.Notes = "n"
        ' An update leaves the ID unchanged.
        Assert.True(spots.AddUpdateOrDeleteAreaSpot(s, 2, T))
        Assert.Equal(id, s.AreaSpotID)
    End Sub

    <Fact>
    Public Sub GuestTypes_AnOverlappingTicketRangeGivesFalseWithErrorNumber1030()
        Dim dal As New GuestTypesDAL()
        Dim errorId As Integer
        ' The first range is 1 to 50 under this prefix.
        Assert.True(dal.AddUpdateOrDeleteGuestType(New GuestType With {.GuestTypeDesc = "A", .TicketPrefix = "O" & U, .TicketStart = "1", .TicketEnd = "50"}, 1, T, errorId))
        ' 40 to 90 overlaps the first range from 40 to 50.
        Dim second As New GuestType With {.GuestTypeDesc = "B", .TicketPrefix = "O" & U, .TicketStart = "40", .TicketEnd = "90"}
        Assert.False(dal.AddUpdateOrDeleteGuestType(second, 1, T, errorId))
        Assert.Equal(1030, errorId)
        ' Reset so that the next 1030 is shown to come from the damage-type writer, which applies
        ' the same range check.
        errorId = 0
        Assert.False(New DamageTypesDAL().AddUpdateOrDeleteDamageType(second, 1, T, errorId))
        Assert.Equal(1030, errorId)
        ' 51 to 90 no longer overlaps 1 to 50. The add succeeds and errorId is set back to 0.
        second.TicketStart = "51"
        Assert.True(dal.AddUpdateOrDeleteGuestType(second, 1, T, errorId))
        Assert.Equal(0, errorId)
    End Sub

    ' A failure inside a retrieve: the swallowing methods give Nothing, the others rethrow.
    <Fact>
    Public Sub Retrieves_AFailureGivesNothingWhereSwallowed_AndThrowsElsewhere()
        ' A date that does not parse makes the mileage read return Nothing.
        Assert.Null(New AlaskaMileageDAL().RetrieveAlaskaMileageRecords("not a date", "2031-01-01"))
        ' These calls are given DeadConnection and return Nothing rather than throwing.
        Assert.Null(New CashTransactionDAL().RetrieveCashTransactionByTicketNumber("T", DeadConnection))
        Assert.Null(New CashMachineActivityDAL().RetrieveCashMachineActivity(0, DeadConnection))
        Assert.Null(New GuestTypesDAL().RetrieveGuestTypes(DeadConnection))
        ' Response ID -1 gives Nothing.
        Assert.Null(New CreditCardResponseDAL().RetrieveCreditCardResponseByResponseID(-1))
        ' These three let the exception out, so their callers must handle it.
        Assert.ThrowsAny(Of Exception)(Sub() Call New AreaThresholdsDAL().RetrieveAreaThresholds(-1, "", False, DeadConnection))
        Assert.ThrowsAny(Of Exception)(Sub() Call New AreasDAL().RetrieveAreas(-1, DeadConnection))
        Assert.ThrowsAny(Of Exception)(Sub() Call New AccessGroupDAL().IsDeviceInContractParkerAccessGroups(1, 1, DeadConnection))
    End Sub

    ' A filter of -1 leaves the parameter off, so every row matches.
    <Fact>
    Public Sub Retrieves_AFilterOfMinusOneMatchesAll()
        Dim spots As New AreaSpotsDAL()
        ' Two spots in two different areas.
        Dim a As New AreaSpot With {.AreaID = NewId(), .SpotNumber = "M1" & U}, b As New AreaSpot With {.AreaID = NewId(), .SpotNumber = "M2" & U}
        Assert.True(spots.AddUpdateOrDeleteAreaSpot(a, 1, T))
        Assert.True(spots.AddUpdateOrDeleteAreaSpot(b, 1, T))
        ' With no arguments, every spot comes back, including both of these.
        Assert.Equal(2, spots.RetrieveAreaSpots().Where(Function(x) x.AreaSpotID = a.AreaSpotID OrElse x.AreaSpotID = b.AreaSpotID).Count())
        ' RetrieveAreaSpotsByAreaId with no area lists spots of every area.
        Assert.Equal(2, spots.RetrieveAreaSpotsByAreaId().Where(Function(x) x.SpotNumber.EndsWith(U)).Count())
        ' Reading areas with no ID returns existing rows with positive IDs.
        Assert.Contains(New AreasDAL().RetrieveAreas(), Function(x) x.AreaID > 0)
    End Sub

End Class
