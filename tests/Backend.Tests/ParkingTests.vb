Imports ZenlaFen.ALRIRIX.ParkingHandler

''' <summary>
''' The parking jobs (group 3, ParkingHandler) called as a caller would, against the SQL Server
''' stand-in. Each test uses its own values (a Guid fragment, random IDs) so reruns pass.
''' </summary>
Public Class ParkingTests

    Private Shared ReadOnly Rnd As New Random()
    Private ReadOnly U As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    Private Shared ReadOnly Cs As String = ConfigHandler.GetConfigValue("ConnectionString", "")
    Private Const BadCs As String = "Data Source=127.0.0.1,1;Initial Catalog=ALRIRIX;User ID=x;Password=x;Encrypt=False;Connect Timeout=2"

    Private Shared Function NewId() As Integer
        SyncLock Rnd
            Return Rnd.Next(100000, 2000000000)
        End SyncLock
    End Function

    ''' <summary>Seeds or reads rows that no DAL call of these jobs writes, through SQL text.</summary>
    Private Shared Function Sql(ByVal text As String) As Object
        Using conn As New SqlConnection(Cs), cmd As New SqlCommand(text, conn)
            conn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Function User() As AuthenticatedUserInformation
        Return New AuthenticatedUserInformation With {.UserID = 7, .Username = "tester"}
    End Function

    ' J3.1
    <Fact>
    Public Sub AccessGroups_AddWithDevices_ReadBack_Update_ContractParkerCheck_Delete()
        Dim dal As New AccessGroupDAL()
        Dim d1 = NewId(), d2 = NewId(), cp As Long = NewId()
        Dim g As New AccessGroup With {.AccessGroupDesc = "Group " & U,
            .Devices = New List(Of Device) From {New Device With {.DeviceID = d1}, New Device With {.DeviceID = d2}}}
        Assert.True(dal.AddUpdateOrDeleteAccessGroup(g, 1, "tester"))
        Assert.True(g.AccessGroupID > 0)

        Dim one = dal.RetrieveAccessGroups(g.AccessGroupID)
        Assert.Equal("Group " & U, Assert.Single(one).AccessGroupDesc)
        Assert.Equal({d1, d2}.OrderBy(Function(x) x), one(0).Devices.Select(Function(d) d.DeviceID).OrderBy(Function(x) x))
        Assert.Contains(dal.RetrieveAccessGroups(), Function(x) x.AccessGroupID = g.AccessGroupID AndAlso x.Devices Is Nothing)

        g.AccessGroupDesc = "Renamed " & U
        g.Devices = New List(Of Device) From {New Device With {.DeviceID = d2}}
        Assert.True(dal.AddUpdateOrDeleteAccessGroup(g, 2, "tester"))
        Dim viaCs = dal.RetrieveAccessGroups(g.AccessGroupID, Cs)
        Assert.Equal("Renamed " & U, viaCs(0).AccessGroupDesc)
        Assert.Equal(d2, Assert.Single(viaCs(0).Devices).DeviceID)

        Sql(String.Format("INSERT INTO val.ContractParkerAccessGroups VALUES ({0}, {1})", cp, g.AccessGroupID))
        Assert.True(dal.IsDeviceInContractParkerAccessGroups(cp, d2))
        Assert.False(dal.IsDeviceInContractParkerAccessGroups(cp, d1, Cs))

        Assert.True(dal.AddUpdateOrDeleteAccessGroup(g, 3, "tester"))
        Using conn As New SqlConnection(Cs)
            Assert.Empty(dal.RetrieveAccessGroups(g.AccessGroupID, "", conn))
        End Using
        Assert.False(dal.IsDeviceInContractParkerAccessGroups(cp, d2))
    End Sub

    ' J3.2
    <Fact>
    Public Sub AlaskaMileage_ReturnsTheRecordsOfTheDateRange()
        Sql(String.Format("INSERT INTO prk.AlaskaMileageRecords (MileagePlanNumber, TicketNumber, Miles, RecordDateTime) VALUES " &
            "('M{0}', 'T1{0}', 120, '2031-03-10 18:30'), ('M{0}', 'T2{0}', 80, '2031-03-12 09:00')", U))
        Dim list = New AlaskaMileageDAL().RetrieveAlaskaMileageRecords("2031-03-10", "2031-03-11")
        Dim mine = Assert.Single(list.Where(Function(m) m.MileagePlanNumber = "M" & U))
        Assert.Equal("T1" & U, mine.TicketNumber)
        Assert.Equal(120, mine.Miles)
        Assert.Equal(2, New AlaskaMileageDAL().RetrieveAlaskaMileageRecords("2031-03-01", "2031-03-31").Where(Function(m) m.MileagePlanNumber = "M" & U).Count())
    End Sub

    ' J3.3
    <Fact>
    Public Sub AreaSpots_Add_ReadByIdAreaAndNumber_SetStatusByNumber_Validate_Delete()
        Dim dal As New AreaSpotsDAL()
        Dim area = NewId()
        Dim s As New AreaSpot With {.AreaID = area, .SpotNumber = "S" & U, .MaxHeight = 7, .MaxLength = 18, .Proximity = 3, .Top = "10px", .Left = 20}
        Assert.True(dal.AddUpdateOrDeleteAreaSpot(s, 1, "tester"))
        Assert.Equal("S" & U, Assert.Single(dal.RetrieveAreaSpots(s.AreaSpotID)).SpotNumber)
        Assert.Equal(s.AreaSpotID, Assert.Single(dal.RetrieveAreaSpotsByAreaId(area)).AreaSpotID)
        Assert.Equal(s.AreaSpotID, Assert.Single(dal.RetrieveAreaSpotsByAreaIDAndSpotNumber(area, "S" & U)).AreaSpotID)
        Assert.Empty(dal.RetrieveAreaSpotsByAreaIDAndSpotNumber(area, "other"))

        Assert.True(dal.UpdateAreaSpotStatusBySpotNumber(2, "S" & U, area, "tester"))
        Dim back = dal.RetrieveAreaSpots(s.AreaSpotID)(0)
        Assert.Equal(2, back.Status)
        Assert.Equal(20, back.Left)
        Assert.True(dal.IsValidSpot("S" & U))
        Assert.False(dal.IsValidSpot("none" & U))

        s.Notes = "kept clear"
        Assert.True(dal.AddUpdateOrDeleteAreaSpot(s, 2, "tester"))
        Assert.Equal("kept clear", dal.RetrieveAreaSpots(s.AreaSpotID)(0).Notes)
        Assert.True(dal.AddUpdateOrDeleteAreaSpot(s, 3, "tester"))
        Assert.Empty(dal.RetrieveAreaSpots(s.AreaSpotID))
        Assert.False(dal.UpdateAreaSpotStatusBySpotNumber(1, "S" & U, area, "tester"))
    End Sub

    ' J3.4
    <Fact>
    Public Sub ClosestSpots_AreTheOnesThatFitTheVehicle_NearestFirst()
        Dim spots As New AreaSpotsDAL()
        Dim area = NewId()
        For Each t In {Tuple.Create("A", 10, 10), Tuple.Create("B", 13, 10), Tuple.Create("C", 11, 5), Tuple.Create("E", 8, 10)}
            Dim s As New AreaSpot With {.AreaID = area, .SpotNumber = t.Item1 & U, .Proximity = t.Item2, .MaxHeight = t.Item3, .MaxLength = t.Item3}
            Assert.True(spots.AddUpdateOrDeleteAreaSpot(s, 1, "tester"))
        Next
        Dim closest = New AreaSpotsDistanceDAL().GetClosestSpots(area, "A" & U, 6, 6)
        Assert.Equal({"E" & U, "B" & U}, closest.Select(Function(c) c.SpotNumber))
        Assert.Equal({2, 3}, closest.Select(Function(c) c.Distance))
    End Sub

    ' J3.5
    <Fact>
    Public Sub AreaThresholds_Add_ListByAreaAndKey_AsObjectsAndTable_Update_Delete()
        Dim area As New Area With {.AreaDesc = "Thresholds " & U, .TotalSpaces = 10}
        Assert.True(New AreasDAL().AddUpdateOrDeleteArea(area, 1, "tester"))
        Dim dal As New AreaThresholdsDAL()
        Dim t As New AreaThreshold With {.AreaID = CStr(area.AreaID), .ThresholdKey = "Full" & U, .ThresholdValue = 5}
        Assert.True(dal.AddUpdateOrDeleteAreaThreshold(t, 1, "tester"))
        Assert.True(t.ThresholdID > 0)

        Assert.Equal(5, Assert.Single(dal.RetrieveAreaThresholds(area.AreaID)).ThresholdValue)
        Assert.Equal(t.ThresholdID, Assert.Single(dal.RetrieveAreaThresholds(area.AreaID, "Full" & U, False, Cs)).ThresholdID)
        Assert.Null(dal.RetrieveAreaThresholds(area.AreaID, "Empty" & U))
        Dim dt = dal.RetrieveAreaThresholdsDT(area.AreaID, "Full" & U)
        Assert.Equal(5, CInt(dt.Rows(0)("ThresholdValue")))

        t.ThresholdValue = 9
        Assert.True(dal.AddUpdateOrDeleteAreaThreshold(t, 2, "tester"))
        Assert.Equal(9, dal.RetrieveAreaThresholds(area.AreaID)(0).ThresholdValue)
        Assert.True(dal.AddUpdateOrDeleteAreaThreshold(t, 3, "tester"))
        Assert.Null(dal.RetrieveAreaThresholdsDT(area.AreaID, "", False, Cs))
    End Sub

    <Fact>
    Public Sub AreaThresholds_OfAnAreaNoLongerThere_ShowOnlyForMaintenance()
        Dim dal As New AreaThresholdsDAL()
        Dim ghost = NewId()
        Dim t As New AreaThreshold With {.AreaID = CStr(ghost), .ThresholdKey = "Old" & U, .ThresholdValue = 1}
        Assert.True(dal.AddUpdateOrDeleteAreaThreshold(t, 1, "tester"))
        Assert.Null(dal.RetrieveAreaThresholds(ghost))
        Assert.Equal(t.ThresholdID, Assert.Single(dal.RetrieveAreaThresholds(ghost, "", True)).ThresholdID)
    End Sub

    ' J3.6
    <Fact>
    Public Sub Areas_Add_Read_Update_AdjustCount_Delete()
        Dim dal As New AreasDAL()
        Dim a As New Area With {.AreaDesc = "Deck " & U, .AreaCode = "D" & U.Substring(0, 3), .TotalSpaces = 50, .TotalOccupied = 4}
        Assert.True(dal.AddUpdateOrDeleteArea(a, 1, "tester"))
        Assert.True(a.AreaID > 0)
        Assert.Equal(50, Assert.Single(dal.RetrieveAreas(a.AreaID)).TotalSpaces)
        Assert.Contains(dal.RetrieveAreas(), Function(x) x.AreaID = a.AreaID)

        a.TotalSpaces = 60
        Assert.True(dal.AddUpdateOrDeleteArea(a, 2, "tester"))
        Assert.True(dal.UpdateAreaCount(a.AreaID, Enums.AreaCountType.Current, 3))
        Dim back = dal.RetrieveAreas(a.AreaID, Cs)(0)
        Assert.Equal(60, back.TotalSpaces)
        Assert.Equal(7, back.TotalOccupied)
        Assert.False(dal.UpdateAreaCount(-5, Enums.AreaCountType.Current, 1))

        Assert.True(dal.AddUpdateOrDeleteArea(a, 3, "tester"))
        Assert.Empty(dal.RetrieveAreas(a.AreaID))
    End Sub

    ' J3.7
    <Fact>
    Public Sub AriaMessages_FilterByIdAndLaneType()
        Dim id = CInt(Sql(String.Format("INSERT INTO prk.AriaMessages (LaneType, MessageText) VALUES ('IN{0}', 'Welcome {0}'), " &
            "('OUT{0}', 'Goodbye {0}') RETURNING MessageID", U)))
        Dim dal As New AriaMessageDAL()
        Assert.Equal("Goodbye " & U, Assert.Single(dal.RetrieveAriaMessages(-1, "OUT" & U)).MessageText)
        Assert.Equal("IN" & U, Assert.Single(dal.RetrieveAriaMessages(id)).LaneType)
        Assert.Equal(2, dal.RetrieveAriaMessages().Where(Function(m) m.MessageText.EndsWith(U)).Count())
    End Sub

    ' J3.8, J3.9
    <Fact>
    Public Sub ArrivalListLog_AndCashDrawerOpening_AreRecorded()
        Assert.True(New ArrivalListDAL().AddArrivalListLog("2031-05-06 07:08 " & U))
        Using conn As New SqlConnection(Cs)
            Assert.True(New ArrivalListDAL().AddArrivalListLog("caller " & U, conn))
        End Using
        Assert.Equal(2L, CLng(Sql(String.Format("SELECT count(*) FROM prk.ArrivalListLog WHERE CreatedDatetime LIKE '%{0}'", U))))

        Dim userId = NewId()
        Assert.True(New CashDrawerDAL().AddOpenCashDrawer(userId, "No sale " & U))
        Assert.Equal("No sale " & U, CStr(Sql("SELECT Message FROM prk.OpenCashDrawerLog WHERE UserID = " & userId)))
    End Sub

    ' J3.10
    <Fact>
    Public Sub CashMachineActivity_Add_ThenList_AllOrOne()
        Dim dal As New CashMachineActivityDAL()
        Dim device = NewId()
        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddCashMachineActivity(New CashMachineActivity With {.DeviceID = device, .CashMachineActivityTypeID = 2,
                .CashMachineActivityDescription = "Bills loaded " & U}, conn))
        End Using
        Dim mine = Assert.Single(dal.RetrieveCashMachineActivity().Where(Function(a) a.DeviceID = device))
        Assert.Equal("Bills loaded " & U, mine.CashMachineActivityDescription)
        Assert.Equal(2, Assert.Single(dal.RetrieveCashMachineActivity(mine.CashMachineActivityID, Cs)).CashMachineActivityTypeID)
        Using conn As New SqlConnection(Cs)
            Assert.Equal(device, Assert.Single(dal.RetrieveCashMachineActivity(mine.CashMachineActivityID, "", conn)).DeviceID)
        End Using
    End Sub

    ' J3.11
    <Fact>
    Public Sub CashPayments_Add_Lookups_Taxes_Prepaid_Update_Delete()
        Dim dal As New CashTransactionDAL()
        Dim ptid = NewId(), ticket = "C" & U
        Dim paid = New DateTime(2031, 2, 3, 10, 0, 0)
        Dim tx As New CashTransaction With {.Amount = 12.5D, .StatusCode = "A", .TransactionDateTime = paid, .ParkingTransID = CStr(ptid),
            .TicketNumber = ticket, .LocationID = 1, .TipAmount = 1D, .AmountTendered = 20D, .ReferenceNumber = "R" & U, .RateID = "3", .CashTypeID = 2}
        Assert.True(dal.AddUpdateOrDeleteCashTransaction(tx, 1, User()))
        Assert.True(tx.TransactionID > 0)

        Assert.Equal(12.5D, Assert.Single(dal.RetrieveCashTransactionByParkingTransID(ptid)).Amount)
        Assert.Equal(tx.TransactionID, Assert.Single(dal.RetrieveCashTransactionByTicketNumber(ticket, Cs)).TransactionID)
        Using conn As New SqlConnection(Cs)
            Assert.Equal(2, Assert.Single(dal.RetrieveCashTransactionByParkingTransIDUsingConn(ptid, conn)).CashTypeID)
            Assert.Equal(ticket, Assert.Single(dal.RetrieveCashTransactionByParkingTransID(ptid, "", conn)).TicketNumber)
        End Using

        Dim taxes As New List(Of TicketTaxesInformation) From {
            New TicketTaxesInformation With {.TaxID = 1, .Amount = 0.75D, .ApplyOrder = 1},
            New TicketTaxesInformation With {.TaxID = 2, .Amount = 0.25D, .ApplyOrder = 2}}
        Assert.True(dal.UpdateCashTaxes(tx.TransactionID, taxes))
        Assert.Equal({0.75D, 0.25D}, New TaxesDAL().RetrieveCashTaxes(tx.TransactionID).Select(Function(x) x.Amount))

        Assert.Equal(12.5D, dal.GetPrepaidCashAmount(ticket, paid.AddMinutes(5)))
        Assert.Equal(0D, dal.GetPrepaidCashAmount(ticket, paid.AddMinutes(-5), Cs))

        tx.Amount = 15D
        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddUpdateOrDeleteCashTransaction(tx, 2, User(), conn))
            Assert.Equal(15D, dal.GetPrepaidCashAmount(ticket, paid, "", conn))
        End Using
        Assert.True(dal.AddUpdateOrDeleteCashTransaction(tx, 3, User(), Nothing, Cs))
        Assert.Empty(dal.RetrieveCashTransactionByParkingTransID(ptid, Cs))
    End Sub

    ' J3.12
    <Fact>
    Public Sub CompPayments_Add_Lookups_Taxes_Prepaid_Delete()
        Dim dal As New CompTransactionDAL()
        Dim ptid = NewId(), ticket = "P" & U
        Dim paid = New DateTime(2031, 2, 4, 11, 0, 0)
        Dim tx As New CompTransaction With {.Amount = 9D, .StatusCode = "A", .TransactionDateTime = paid, .ParkingTransID = CStr(ptid),
            .TicketNumber = ticket, .LocationID = 1, .PlayerCard = "PC" & U, .ReferenceNumber = "R", .RateID = "2"}
        Assert.True(dal.AddUpdateOrDeleteCompTransaction(tx, 1, User()))
        Assert.True(tx.TransactionID > 0)
        Assert.Equal("PC" & U, Assert.Single(dal.RetrieveCompTransactionByParkingTransID(ptid)).PlayerCard)
        Assert.Equal(tx.TransactionID, Assert.Single(dal.RetrieveCompTransactionByTicketNumber(ticket, Cs)).TransactionID)
        Using conn As New SqlConnection(Cs)
            Assert.Single(dal.RetrieveCompTransactionByParkingTransIDUsingConn(ptid, conn))
            Assert.Equal(9D, dal.GetPrepaidCompAmount(ticket, paid, "", conn))
        End Using
        Assert.True(dal.UpdateCompTaxes(tx.TransactionID, New List(Of TicketTaxesInformation) From {
            New TicketTaxesInformation With {.TaxID = 4, .Amount = 0.5D, .ApplyOrder = 1}}, Cs))
        Assert.Equal(4, Assert.Single(New TaxesDAL().RetrieveCompTaxes(tx.TransactionID)).TaxID)
        Assert.Equal(0D, dal.GetPrepaidCompAmount(ticket, paid.AddDays(-1)))

        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddUpdateOrDeleteCompTransaction(tx, 3, User(), conn))
        End Using
        Assert.Empty(dal.RetrieveCompTransactionByParkingTransID(ptid, Cs))
    End Sub

    ' J3.13
    <Fact>
    Public Sub CardProcessorResponses_Add_GetByResponseAndTransaction_Update_Delete()
        Dim dal As New CreditCardResponseDAL()
        Dim txId = NewId()
        Dim r As New CreditCardResponse With {.TransactionID = txId, .ResponseXML = "<r>" & U & "</r>"}
        Assert.True(dal.AddUpdateOrDeleteCreditCardResponse(r, 1, User()))
        Assert.True(r.ResponseID > 0)
        Assert.Equal("<r>" & U & "</r>", dal.RetrieveCreditCardResponseByResponseID(r.ResponseID).ResponseXML)
        Assert.Equal(r.ResponseID, dal.RetrieveCreditCardResponseByTransactionID(txId).ResponseID)

        r.ResponseXML = "<ok/>"
        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddUpdateOrDeleteCreditCardResponse(r, 2, User(), conn))
        End Using
        Assert.Equal("<ok/>", dal.RetrieveCreditCardResponseByResponseID(r.ResponseID, Cs).ResponseXML)
        Assert.True(dal.AddUpdateOrDeleteCreditCardResponse(r, 3, User(), Nothing, Cs))
        Assert.Null(dal.RetrieveCreditCardResponseByResponseID(r.ResponseID))
    End Sub

    ' J3.14
    <Fact>
    Public Sub DamageTypes_List_AndTheirWriterStoresAGuestType()
        Sql(String.Format("INSERT INTO prk.DamageTypes (DamageTypeDesc) VALUES ('Dent {0}')", U))
        Dim dal As New DamageTypesDAL()
        Assert.Contains(dal.RetrieveDamagesTypes(), Function(d) d.DamageTypeDesc = "Dent " & U AndAlso d.DamageTypeID > 0)

        Dim g As New GuestType With {.GuestTypeDesc = "Via damage " & U, .SystemGuestTypeID = 1, .TicketPrefix = "D" & U,
            .TicketStart = "1", .TicketEnd = "99"}
        Dim errorId As Integer = -1
        Assert.True(dal.AddUpdateOrDeleteDamageType(g, 1, "tester", errorId))
        Assert.Equal(0, errorId)
        Assert.Equal("Via damage " & U, New GuestTypesDAL().RetrieveGuestType(g.GuestTypeID).GuestTypeDesc)
    End Sub

    ' J3.15
    <Fact>
    Public Sub EftposPayments_Add_Lookups_Taxes_Prepaid_Update_Delete()
        Dim dal As New EftposTransactionDAL()
        Dim ptid = NewId(), ticket = "E" & U
        Dim paid = New DateTime(2031, 2, 5, 12, 0, 0)
        Dim tx As New EftposTransaction With {.TransactionType = "S", .Comment = "c", .CardLast4Numbers = "4242", .ExpirationDate = "1231",
            .Amount = 30D, .Approval = "OK", .ZipCode = "99501", .Address = "1 Main", .StatusCode = "A", .TransactionDateTime = paid,
            .ParkingTransID = CStr(ptid), .CardToken = "tok", .CustomerName = "Pat", .TicketNumber = ticket, .TransactionNumber = "N" & U,
            .LocationID = 1, .TipAmount = 0D, .ReferenceNumber = "R", .RateID = "1"}
        Assert.True(dal.AddUpdateOrDeleteEftposTransaction(tx, 1, User()))
        Assert.True(tx.TransactionID > 0)
        Assert.Equal("4242", Assert.Single(dal.RetrieveEftposTransactionByParkingTransID(ptid, Cs)).CardLast4Numbers)
        Assert.Equal(tx.TransactionID, dal.RetrieveEftposTransactionByTransactionNumber("N" & U).TransactionID)
        Assert.Equal("Pat", Assert.Single(dal.RetrieveEftposTransactionByTicketNumber(ticket, Cs)).CustomerName)
        Assert.Null(dal.RetrieveEftposTransactionByTransactionNumber("none" & U))

        Assert.True(dal.UpdateEftposTaxes(tx.TransactionID, New List(Of TicketTaxesInformation) From {
            New TicketTaxesInformation With {.TaxID = 3, .Amount = 2.1D, .ApplyOrder = 1}}))
        Assert.Equal(2.1D, Assert.Single(New TaxesDAL().RetrieveEftposTaxes(tx.TransactionID)).Amount)
        Assert.Equal(30D, dal.GetPrepaidEftposAmount(ticket, paid, Cs))

        tx.Amount = 31D
        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddUpdateOrDeleteEftposTransaction(tx, 2, User(), conn))
            Assert.Equal(31D, dal.GetPrepaidEftposAmount(ticket, paid, "", conn))
        End Using
        Assert.True(dal.AddUpdateOrDeleteEftposTransaction(tx, 3, User()))
        Assert.Empty(dal.RetrieveEftposTransactionByTicketNumber(ticket))
    End Sub

    ' J3.16
    <Fact>
    Public Sub FrequentParker_Add_Search_Update_AtMaster_Delete()
        Dim dal As New FrequentParkerDAL()
        Dim driver As Long = NewId(), ptid As Long = NewId()
        Dim checkIn = New DateTime(2031, 6, 1, 8, 0, 0)
        Dim f As New FrequentParkerActivity With {.MasterDriverID = driver, .MasterVehicleID = 5, .CheckIn_DateTime = checkIn,
            .PaidDateTime = checkIn.AddHours(3), .LotId = "L1", .Points = 10, .TotalFee = 25D, .Status = 1, .TicketNumber = "F" & U, .ParkingTransID = ptid}
        Assert.True(dal.AddUpdateOrDeleteFrequentParkerActivity(f, 1, User()))
        Assert.True(f.FrequentParkerActivityID > 0)

        Dim dt As DataTable = Nothing
        Assert.True(dal.RetrieveFrequentParkerActivity(0, 0, "", driver, checkIn.AddDays(-1), checkIn.AddDays(1), dt))
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(checkIn, CDate(dt.Rows(0)("CheckIn_DateTime")))
        Assert.Equal(10, CInt(dt.Rows(0)("Points")))
        dt = Nothing
        Assert.True(dal.RetrieveFrequentParkerActivity(0, 0, "", driver, checkIn.AddDays(1), DateTime.MinValue, dt))
        Assert.Null(dt)

        f.Points = 12
        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddUpdateOrDeleteFrequentParkerActivity(f, 2, User(), conn))
        End Using
        Assert.True(dal.RetrieveFrequentParkerActivity(f.FrequentParkerActivityID, 0, "", 0, DateTime.MinValue, DateTime.MinValue, dt))
        Assert.Equal(12, CInt(dt.Rows(0)("Points")))

        ' The master database is the caller's connection; the master's new ID is kept apart.
        Dim localId = f.FrequentParkerActivityID
        Using master As New SqlConnection(Cs)
            Assert.True(dal.AddUpdateOrDeleteFrequentParkerActivityAtMaster(f, 1, User(), master))
        End Using
        Assert.Equal(localId, f.FrequentParkerActivityID)
        Assert.NotEqual(0L, f.MasterFrequentParkerActivityID)
        Assert.True(dal.RetrieveFrequentParkerActivity(0, ptid, "F" & U, 0, DateTime.MinValue, DateTime.MinValue, dt))
        Assert.Equal(2, dt.Rows.Count)

        Assert.True(dal.AddUpdateOrDeleteFrequentParkerActivity(f, 3, User(), Nothing, Cs))
        dt = Nothing
        Assert.True(dal.RetrieveFrequentParkerActivity(localId, 0, "", 0, DateTime.MinValue, DateTime.MinValue, dt))
        Assert.Null(dt)
    End Sub

    ' J3.17
    <Fact>
    Public Sub FrontingAreas_Add_Read_Update_Delete()
        Dim dal As New FrontingAreaDAL()
        Dim f As New FrontingArea With {.AreaID = NewId(), .GroupAValets = 2, .GroupAMinutes = 5, .GroupBValets = 4, .GroupBMinutes = 10,
            .GroupCValets = 6, .GroupCMinutes = 15, .FrontsWaiting = 3, .ValetsLoggedIn = 8}
        Assert.True(dal.AddUpdateOrDeleteFrontingArea(f, 1, "tester"))
        Assert.Equal(15, Assert.Single(dal.RetrieveFrontingAreas(f.AreaID)).GroupCMinutes)
        f.FrontsWaiting = 1
        Assert.True(dal.AddUpdateOrDeleteFrontingArea(f, 2, "tester"))
        Assert.Equal(1, dal.RetrieveFrontingAreas(f.AreaID)(0).FrontsWaiting)
        Assert.Contains(dal.RetrieveFrontingAreas(), Function(x) x.AreaID = f.AreaID)
        Assert.True(dal.AddUpdateOrDeleteFrontingArea(f, 3, "tester"))
        Assert.Empty(dal.RetrieveFrontingAreas(f.AreaID))
    End Sub

    ' J3.18
    <Fact>
    Public Sub FrontingValets_InQueueOrder_FilteredByBalanceBreakAndEmployee_AndForTheMonitor()
        Dim area = NewId(), e1 = NewId(), e2 = NewId(), e3 = NewId()
        Sql(String.Format("INSERT INTO prk.FrontingValets (AreaID, EmployeeID, Balance, IsOnBreak, QueuedDateTime) VALUES " &
            "({0}, {1}, 2, false, now() - interval '30 minutes'), ({0}, {2}, 0, false, now() - interval '20 minutes'), " &
            "({0}, {3}, 1, true, now() - interval '10 minutes')", area, e1, e2, e3))
        Dim dal As New FrontingEmployeeDAL()
        Assert.Equal({e1, e2, e3}, dal.RetrieveFrontingEmployees(area).Select(Function(v) v.EmployeeID))
        Assert.Equal({e1, e3}, dal.RetrieveFrontingEmployees(area, GreaterBalance:=True).Select(Function(v) v.EmployeeID))
        Assert.Equal({e1, e2}, dal.RetrieveFrontingEmployees(area, NotOnBreak:=True).Select(Function(v) v.EmployeeID))
        Assert.Equal(0, Assert.Single(dal.RetrieveFrontingEmployees(area, e2)).Balance)

        Dim monitor = New FrontingMonitorEmployeeDAL().RetrieveFrontingMonitorEmployees(area, NotOnBreak:=True, ForMonitor:=True)
        Assert.Equal({1, 2}, monitor.Select(Function(v) v.QueuePosition))
        Assert.InRange(monitor(0).MinutesWaiting, 29, 31)
        Assert.Equal(0, New FrontingMonitorEmployeeDAL().RetrieveFrontingMonitorEmployees(area)(0).MinutesWaiting)
    End Sub

    ' J3.19
    <Fact>
    Public Sub GarageAccess_Add_ReadByIdAndDevice_Update_Delete()
        Dim dal As New GarageAccessDAL()
        Dim device = NewId()
        Dim at = New DateTime(2031, 7, 8, 9, 10, 0)
        Dim g As New GarageAccess With {.DeviceID = device, .EmployeeNumber = "E" & U, .TicketNumber = "G" & U, .GarageAccessDateTime = at,
            .IsSuccess = True, .Message = "Gate opened"}
        Assert.True(dal.AddUpdateOrDeleteGarageAccess(g, 1, "tester"))
        Assert.True(g.GarageAccessID > 0)
        Assert.Equal(at, Assert.Single(dal.RetrieveGarageAccess(g.GarageAccessID)).GarageAccessDateTime)
        Assert.Equal(g.GarageAccessID, Assert.Single(dal.RetrieveGarageAccess(-1, device)).GarageAccessID)

        g.IsSuccess = False
        g.Message = "Denied"
        Assert.True(dal.AddUpdateOrDeleteGarageAccess(g, 2, "tester"))
        Dim back = dal.RetrieveGarageAccess(g.GarageAccessID)(0)
        Assert.False(back.IsSuccess)
        Assert.Equal("Denied", back.Message)
        Assert.True(dal.AddUpdateOrDeleteGarageAccess(g, 3, "tester"))
        Assert.Empty(dal.RetrieveGarageAccess(-1, device))
    End Sub

    ' J3.20
    <Fact>
    Public Sub GuestTypes_Add_ListGetByRangeAndDefault_SystemTypes_Update_Delete()
        Dim dal As New GuestTypesDAL()
        Dim g As New GuestType With {.GuestTypeDesc = "Hotel guest " & U, .SystemGuestTypeID = 2, .TicketPrefix = "H" & U, .TicketStart = "1000",
            .TicketEnd = "1999", .DefaultRateID = 4, .RequestPriority = 2, .AllowSMSRequest = True, .UseAsDefault = True, .Shift4AuthToken = "a"}
        Dim errorId As Integer = -1
        Assert.True(dal.AddUpdateOrDeleteGuestType(g, 1, "tester", errorId, Cs))
        Assert.Equal(0, errorId)
        Assert.True(g.GuestTypeID > 0)

        Dim one = dal.RetrieveGuestType(g.GuestTypeID)
        Assert.Equal("Hotel", one.SystemGuestTypeDesc)
        Assert.True(one.AllowSMSRequest)
        Assert.Equal("1000", one.TicketNext)
        Assert.Contains(dal.RetrieveGuestTypes(Cs), Function(x) x.GuestTypeID = g.GuestTypeID)
        Assert.Equal(g.GuestTypeID, dal.RetrieveGuestTypeByTicketRange(1500, "H" & U).GuestTypeID)
        Assert.Null(dal.RetrieveGuestTypeByTicketRange(2500, "H" & U, Cs))
        Assert.Equal(g.GuestTypeID, dal.RetrieveDefaultGuestType().GuestTypeID)
        Assert.Contains(dal.RetrieveSystemGuestTypes(), Function(s) s.SystemGuestTypeID = 2)
        Assert.Equal("Monthly", dal.RetrieveSystemGuestType(3).SystemGuestTypeDesc)

        g.TicketEnd = "2999"
        g.UseAsDefault = False
        Assert.True(dal.AddUpdateOrDeleteGuestType(g, 2, "tester", errorId))
        Assert.Equal(g.GuestTypeID, dal.RetrieveGuestTypeByTicketRange(2500, "H" & U).GuestTypeID)
        Assert.True(dal.AddUpdateOrDeleteGuestType(g, 3, "tester", errorId))
        Assert.Null(dal.RetrieveGuestType(g.GuestTypeID, Cs))
    End Sub

    ' The write protocol: ErrorNumber not 0 or RowCount 0 give False; the identity comes back on insert only.
    <Fact>
    Public Sub Writes_AReportedErrorOrNoRowGiveFalse_AndOnlyAnInsertTakesTheIdentity()
        Dim spots As New AreaSpotsDAL()
        Dim area = NewId()
        Dim s As New AreaSpot With {.AreaID = area, .SpotNumber = "X" & U}
        Assert.True(spots.AddUpdateOrDeleteAreaSpot(s, 1, "tester"))
        Dim dup As New AreaSpot With {.AreaID = area, .SpotNumber = "X" & U}
        Assert.False(spots.AddUpdateOrDeleteAreaSpot(dup, 1, "tester"))   ' duplicate key: ErrorNumber 2627
        Assert.Equal(0, dup.AreaSpotID)

        Dim missing As New GarageAccess With {.GarageAccessID = -NewId(), .Message = "none"}
        Assert.False(New GarageAccessDAL().AddUpdateOrDeleteGarageAccess(missing, 2, "tester"))   ' RowCount 0
        Assert.False(New AreasDAL().AddUpdateOrDeleteArea(New Area With {.AreaID = -1}, 3, "tester"))

        Dim id = s.AreaSpotID
        s.Notes = "n"
        Assert.True(spots.AddUpdateOrDeleteAreaSpot(s, 2, "tester"))
        Assert.Equal(id, s.AreaSpotID)
    End Sub

    <Fact>
    Public Sub GuestTypes_AnOverlappingTicketRangeGivesFalseWithErrorNumber1030()
        Dim dal As New GuestTypesDAL()
        Dim errorId As Integer
        Dim first As New GuestType With {.GuestTypeDesc = "First " & U, .SystemGuestTypeID = 1, .TicketPrefix = "O" & U, .TicketStart = "1", .TicketEnd = "50"}
        Assert.True(dal.AddUpdateOrDeleteGuestType(first, 1, "tester", errorId))
        Dim second As New GuestType With {.GuestTypeDesc = "Second " & U, .SystemGuestTypeID = 1, .TicketPrefix = "O" & U, .TicketStart = "40", .TicketEnd = "90"}
        Assert.False(dal.AddUpdateOrDeleteGuestType(second, 1, "tester", errorId))
        Assert.Equal(1030, errorId)
        errorId = 0
        Assert.False(New DamageTypesDAL().AddUpdateOrDeleteDamageType(second, 1, "tester", errorId))
        Assert.Equal(1030, errorId)
        second.TicketStart = "51"
        Assert.True(dal.AddUpdateOrDeleteGuestType(second, 1, "tester", errorId))
        Assert.Equal(0, errorId)
    End Sub

    ' A failure inside a retrieve: the swallowing methods give Nothing, the others rethrow.
    <Fact>
    Public Sub Retrieves_AFailureGivesNothingWhereSwallowed_AndThrowsElsewhere()
        Assert.Null(New AlaskaMileageDAL().RetrieveAlaskaMileageRecords("not a date", "2031-01-01"))
        Assert.Null(New CashTransactionDAL().RetrieveCashTransactionByTicketNumber("T", BadCs))
        Assert.Null(New CashMachineActivityDAL().RetrieveCashMachineActivity(0, BadCs))
        Assert.Null(New GuestTypesDAL().RetrieveGuestTypes(BadCs))
        Assert.Null(New CreditCardResponseDAL().RetrieveCreditCardResponseByResponseID(-1))
        Assert.ThrowsAny(Of Exception)(Sub() Call New AreaThresholdsDAL().RetrieveAreaThresholds(-1, "", False, BadCs))
        Assert.ThrowsAny(Of Exception)(Sub() Call New AreasDAL().RetrieveAreas(-1, BadCs))
        Assert.ThrowsAny(Of Exception)(Sub() Call New AccessGroupDAL().IsDeviceInContractParkerAccessGroups(1, 1, BadCs))
    End Sub

    ' A filter of -1 leaves the parameter off, so every row matches.
    <Fact>
    Public Sub Retrieves_AFilterOfMinusOneMatchesAll()
        Dim spots As New AreaSpotsDAL()
        Dim a As New AreaSpot With {.AreaID = NewId(), .SpotNumber = "M1" & U}
        Dim b As New AreaSpot With {.AreaID = NewId(), .SpotNumber = "M2" & U}
        Assert.True(spots.AddUpdateOrDeleteAreaSpot(a, 1, "tester"))
        Assert.True(spots.AddUpdateOrDeleteAreaSpot(b, 1, "tester"))
        Dim all = spots.RetrieveAreaSpots()
        Assert.Contains(all, Function(x) x.AreaSpotID = a.AreaSpotID)
        Assert.Contains(all, Function(x) x.AreaSpotID = b.AreaSpotID)
        Assert.Equal(2, spots.RetrieveAreaSpotsByAreaId().Where(Function(x) x.SpotNumber.EndsWith(U)).Count())
    End Sub

End Class
