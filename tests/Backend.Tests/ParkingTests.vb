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

    ' J3.21
    <Fact>
    Public Sub TicketRequests_IssueTheRangeInTurn_ThenMinus110_AndAreMarkedGenerated()
        Dim g As New GuestType With {.GuestTypeDesc = "Kiosk " & U, .SystemGuestTypeID = 1, .TicketPrefix = "T" & U, .TicketStart = "0098", .TicketEnd = "0099"}
        Dim errorId As Integer
        Assert.True(New GuestTypesDAL().AddUpdateOrDeleteGuestType(g, 1, "tester", errorId))
        Dim dal As New GuestTypesDAL()
        Dim device = NewId(), ticket As String = Nothing, first As Long, second As Long
        Assert.True(dal.AddGenerateTicketRequest(device, g.GuestTypeID, ticket, "tester", errorId, first))
        Assert.Equal("T" & U & "0098", ticket)
        Assert.True(dal.AddGenerateTicketRequest(device, g.GuestTypeID, ticket, "tester", errorId, second, Cs))
        Assert.Equal("T" & U & "0099", ticket)
        Assert.True(second > first)
        Assert.False(dal.AddGenerateTicketRequest(device, g.GuestTypeID, ticket, "tester", errorId, second))
        Assert.Equal(-110, errorId)

        Assert.True(dal.AddGenerateTicketRequest_Generate())
        Assert.Equal(0L, CLng(Sql("SELECT count(*) FROM prk.GenerateTicketRequests WHERE NOT IsGenerated AND DeviceID = " & device)))
        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddGenerateTicketRequest_Generate("", conn))
        End Using
    End Sub

    ' J3.22
    <Fact>
    Public Sub HotelInterfaceLog_Pending_Answered_ByTransaction_AndStatusEntry()
        Dim dal As New HotelInterfaceDAL()
        Dim hotel = NewId()
        Dim t As New HotelInterfaceBatchTransaction With {.HotelID = hotel, .Message = "CHECKIN " & U, .MessageReceivedDateTime = New DateTime(2031, 1, 1, 9, 0, 0), .Port = 5001}
        Assert.True(dal.AddUpdateOrDeleteHotelInterfaceBatchTransaction(t, Enums.ActionType.Add))
        Assert.Equal(t.TransactionID, Assert.Single(dal.RetrieveHotelInterfaceBatchTransactions(1, hotel)).TransactionID)
        t.Response = "ACK"
        t.ResponseDateTime = New DateTime(2031, 1, 1, 9, 0, 5)
        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddUpdateOrDeleteHotelInterfaceBatchTransaction(t, Enums.ActionType.Update, conn))
        End Using
        Assert.Empty(dal.RetrieveHotelInterfaceBatchTransactions(1, hotel))
        Assert.Equal("ACK", Assert.Single(dal.RetrieveHotelInterfaceBatchTransactions(0, hotel)).Response)
        Assert.Equal("CHECKIN " & U, Assert.Single(dal.RetrieveHotelInterfaceBatchTransactions(2, 0, t.TransactionID, Cs)).Message)
        Assert.True(dal.AddUpdateOrDeleteHotelInterfaceBatchTransaction(t, Enums.ActionType.Delete))
        Assert.Empty(dal.RetrieveHotelInterfaceBatchTransactions(0, hotel))

        Assert.True(dal.AddInterfaceStatus("Interface up " & U))
        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddInterfaceStatus("Interface down " & U, conn))
        End Using
        Assert.Equal(2L, CLng(Sql(String.Format("SELECT count(*) FROM htl.InterfaceStatus WHERE ResultText LIKE '% {0}'", U))))
    End Sub

    ' J3.23
    <Fact>
    Public Sub Hotels_Add_Read_Update_Delete()
        Dim dal As New HotelsDAL()
        Dim h As New Hotel With {.HotelDesc = "Inn " & U, .InterfaceType = "FIAS", .HotelIPAddress = "10.0.0.5", .HotelPort = "5010", .InterfacePort = 0}
        Assert.True(dal.AddUpdateOrDeleteHotel(h, 1))
        Assert.True(h.HotelID > 0)
        Dim back = Assert.Single(dal.RetrieveHotels(h.HotelID, Cs))
        Assert.Equal("FIAS", back.InterfaceType)
        Assert.Equal(0, back.InterfacePort)
        h.InterfacePort = 6020
        h.ArrivalListURL = "http://arrivals/" & U
        Assert.True(dal.AddUpdateOrDeleteHotel(h, 2, 0, Cs))
        Assert.Equal(6020, dal.RetrieveHotels(h.HotelID)(0).InterfacePort)
        Assert.Contains(dal.RetrieveHotels(), Function(x) x.ArrivalListURL = "http://arrivals/" & U)
        Assert.True(dal.AddUpdateOrDeleteHotel(h, 3))
        Assert.Empty(dal.RetrieveHotels(h.HotelID))
    End Sub

    ' J3.24, J3.28, J3.33
    <Fact>
    Public Sub KronosRows_Members_AndTextFilePlayers_AreRead()
        Sql(String.Format("INSERT INTO prk.KronosPunches (EmployeeNumber, PunchDateTime, PunchType, PayCode) VALUES " &
            "('K{0}', '2031-09-09 07:58', 'IN', 'REG'), ('K{0}', '2031-09-09 16:02', 'OUT', 'REG'), ('K{0}', '2031-09-10 08:00', 'IN', 'REG')", U))
        Dim kronos = New KronosDAL().RetrieveKronosFileRecords("2031-09-09").Where(Function(k) k.EmployeeNumber = "K" & U).ToList()
        Assert.Equal({"07:58", "16:02"}, kronos.Select(Function(k) k.PunchTime))
        Using conn As New SqlConnection(Cs)
            Assert.Single(New KronosDAL().RetrieveKronosFileRecords("2031-09-10", conn).Where(Function(k) k.EmployeeNumber = "K" & U))
        End Using
        Assert.Equal(2, New KronosDAL().RetrieveKronosFileRecords("2031-09-09", Nothing, Cs).Where(Function(k) k.EmployeeNumber = "K" & U).Count())

        Sql(String.Format("INSERT INTO prk.MemberRecords (MemberNumber, FirstName, LastName, MemberLevel) VALUES ('N{0}', 'Ann', 'Lee', 'Gold')", U))
        Assert.Equal("Gold", New MemberDAL().RetrieveMemberRecords().Single(Function(m) m.MemberNumber = "N" & U).MemberLevel)
        Using conn As New SqlConnection(Cs)
            Assert.Contains(New MemberDAL().RetrieveMemberRecords(conn), Function(m) m.MemberNumber = "N" & U)
        End Using
        Assert.Contains(New MemberDAL().RetrieveMemberRecords(Nothing, Cs), Function(m) m.LastName = "Lee")

        Sql(String.Format("INSERT INTO prk.PlayersFromTextFile (PlayerCard, FirstName, LastName, Tier) VALUES ('X{0}', 'Bo', 'Ng', 'Gold')", U))
        Assert.Equal("Ng", New PlayerCardTextDAL().RetrievePlayersFromTextFile().Single(Function(p) p.PlayerCard = "X" & U).LastName)
    End Sub

    ' J3.25
    <Fact>
    Public Sub States_Add_ReadByIdAndAbbreviation_ValidatePlates_Duplicates_Delete()
        Dim dal As New LicensePlatesDAL()
        Dim abbrev = U.Substring(0, 5).ToUpper()
        Dim st As New State With {.StateDesc = "State " & U, .StateAbbrev = abbrev, .OrderBy = "1"}
        Assert.True(dal.AddUpdateOrDeleteState(st, 1, User()))
        Assert.Equal("State " & U, Assert.Single(dal.RetrieveStates(st.StateID)).StateDesc)
        Assert.Equal(st.StateID, dal.RetrieveStateByAbbrev(abbrev, Cs).StateID)
        Assert.True(dal.IsValidLicensePlate("ABC.123", abbrev))
        Assert.False(dal.IsValidLicensePlate("AB-123", abbrev))
        Assert.False(dal.IsValidLicensePlate("ABC123", "Q" & U.Substring(4, 4)))

        Dim errNo As Integer, errMsg As String = ""
        Assert.False(dal.AddUpdateOrDeleteState(New State With {.StateDesc = "Other " & U, .StateAbbrev = abbrev}, 1, User(), errNo, errMsg))
        Assert.Equal(2601, errNo)
        Assert.Equal("This State Abbreviation already exists", errMsg)
        Assert.False(dal.AddUpdateOrDeleteState(New State With {.StateDesc = "State " & U, .StateAbbrev = "Z" & abbrev.Substring(1)}, 1, User(), errNo, errMsg))
        Assert.Equal(2627, errNo)
        Assert.Equal("This State already exists", errMsg)

        st.StateDesc = "Renamed " & U
        Assert.True(dal.AddUpdateOrDeleteState(st, 2, User()))
        Assert.Equal("Renamed " & U, dal.RetrieveStateByAbbrev(abbrev).StateDesc)
        Assert.True(dal.AddUpdateOrDeleteState(st, 3, User()))
        Assert.Null(dal.RetrieveStateByAbbrev(abbrev))
    End Sub

    ' J3.26
    <Fact>
    Public Sub Locations_Add_ReadOneOrAll_Update_Delete()
        Dim dal As New LocationsDAL()
        Dim l As New Location With {.LocationDesc = "Lobby " & U, .LocationCode = "L" & U.Substring(0, 3), .LocationColor = "#fff", .HotelID = -1, .GroupArea = 2}
        Assert.True(dal.AddUpdateOrDeleteLocation(l, 1, "tester"))
        Assert.Equal(2, Assert.Single(dal.RetrieveLocations(l.LocationID)).GroupArea)
        Assert.Contains(dal.RetrieveAllLocations(Cs), Function(x) x.LocationID = l.LocationID)
        l.LocationPrinter = "P1"
        Assert.True(dal.AddUpdateOrDeleteLocation(l, 2, "tester"))
        Using conn As New SqlConnection(Cs)
            Assert.Equal("P1", Assert.Single(dal.RetrieveLocations(l.LocationID, "", conn)).LocationPrinter)
        End Using
        Assert.True(dal.AddUpdateOrDeleteLocation(l, 3, "tester"))
        Assert.Empty(dal.RetrieveLocations(l.LocationID, Cs))
    End Sub

    ' J3.27
    <Fact>
    Public Sub ManagersEventLog_IsRecorded()
        Dim emp = NewId()
        Assert.True(New ManagersLogEventDAL().AddManagersEventLog(3, emp, "M" & U, "Key handed over"))
        Using conn As New SqlConnection(Cs)
            Assert.True(New ManagersLogEventDAL().AddManagersEventLog(4, emp, "M" & U, "Key returned", conn))
        End Using
        Assert.Equal("3,4", CStr(Sql("SELECT string_agg(EventTypeID::text, ',' ORDER BY EventTypeID) FROM prk.ManagersEventLog WHERE EventEmployeeID = " & emp)))
    End Sub

    ' J3.29
    <Fact>
    Public Sub MobilePayments_Add_Lookups_Taxes_Prepaid_Update_Delete()
        Dim dal As New MobilePaymentTransactionDAL()
        Dim ptid = NewId(), ticket = "W" & U, last4 = CStr(NewId() Mod 10000).PadLeft(4, "0"c)
        Dim paid = New DateTime(2031, 2, 6, 13, 0, 0)
        Dim tx As New MobilePaymentTransaction With {.TransactionType = "S", .Comment = "app", .Amount = 8D, .ConvenienceFee = 0.5, .Approval = "OK",
            .StatusCode = "A", .TransactionDateTime = paid, .ParkingTransID = CStr(ptid), .MobilePaymentTypeID = "1", .CustomerName = "Kim",
            .TicketNumber = ticket, .TransactionNumber = "MP" & U, .CardType = "VISA", .ExpirationDate = "1231", .CardLast4Numbers = last4,
            .ReferenceNumber = "R", .TipAmount = 1.5, .LocationID = 1}
        Assert.True(dal.AddUpdateOrDeleteMobilePaymentTransaction(tx, 1, User()))
        Assert.True(tx.TransactionID > 0)
        Assert.Equal(7, Assert.Single(dal.RetrieveMobilePaymentTransactionByParkingTransID(ptid)).UserID)
        Assert.Equal(tx.TransactionID, dal.RetrieveMobilePaymentTransactionByTransactionNumber("MP" & U, Cs).TransactionID)
        Using conn As New SqlConnection(Cs)
            Assert.Equal(0.5, Assert.Single(dal.RetrieveMobilePaymentTransactionByTicketNumber(ticket, "", conn)).ConvenienceFee)
        End Using
        Assert.Contains(dal.RetrieveMobilePaymentTransactionByLast4Numbers(last4, Cs), Function(m) m.TransactionID = tx.TransactionID)
        Assert.True(dal.UpdateMobilePaymentTaxes(tx.TransactionID, New List(Of TicketTaxesInformation) From {
            New TicketTaxesInformation With {.TaxID = 5, .Amount = 0.4D, .ApplyOrder = 1}}, Cs))
        Assert.Equal(0.4D, Assert.Single(New TaxesDAL().RetrieveMobilePaymentTaxes(tx.TransactionID)).Amount)
        Assert.Equal(8D, dal.GetPrepaidMobilePaymentAmount(ticket, paid, Cs))

        tx.Amount = 9D
        Using conn As New SqlConnection(Cs)
            Assert.True(dal.AddUpdateOrDeleteMobilePaymentTransaction(tx, 2, User(), conn))
            Assert.Equal(9D, dal.GetPrepaidMobilePaymentAmount(ticket, paid, "", conn))
        End Using
        Assert.True(dal.AddUpdateOrDeleteMobilePaymentTransaction(tx, 3, User(), Nothing, Cs))
        Assert.Empty(dal.RetrieveMobilePaymentTransactionByTicketNumber(ticket))
    End Sub

    ' J3.30
    <Fact>
    Public Sub GateOpenings_Add_ReadByIdAndDevice_Update_Delete()
        Dim dal As New OpenGateDAL()
        Dim device = NewId()
        Dim o As New OpenGate With {.DeviceID = device, .COMPort = 3, .OpenGateDateTime = New DateTime(2031, 3, 3, 3, 3, 0), .IsGateOpen = True, .EmployeeID = 12}
        Assert.True(dal.AddUpdateOrDeleteOpenGate(o, ActionType.Insert, "tester"))
        Assert.Equal(3, Assert.Single(dal.RetrieveOpenGate(o.OpenGateID)).COMPort)
        o.IsGateOpen = False
        Assert.True(dal.AddUpdateOrDeleteOpenGate(o, ActionType.Update, "tester"))
        Assert.False(Assert.Single(dal.RetrieveOpenGate(-1, device)).IsGateOpen)
        Assert.True(dal.AddUpdateOrDeleteOpenGate(o, ActionType.Delete, "tester"))
        Assert.Empty(dal.RetrieveOpenGate(-1, device))
    End Sub

    ' J3.31
    <Fact>
    Public Sub Parties_Add_GetListAvailable_DuplicateNameGives1030_Delete()
        Dim dal As New PartiesDAL()
        Dim p As New Party With {.PartyDesc = "Gala " & U, .Size = 40, .RateID = 2, .StartDateTime = "2031-08-01 18:00", .EndDateTime = "2031-08-01 23:00",
            .Notes = "VIP", .HostedAmount = 150D}
        Dim errorId As Integer
        Assert.True(dal.AddUpdateOrDeleteParties(p, enumAction.Add, "tester", errorId))
        Assert.Equal(150D, dal.RetrieveParty(p.PartyID).HostedAmount)
        Assert.Equal(40, dal.RetrieveParty(p.PartyID, Cs).Size)
        Using conn As New SqlConnection(Cs)
            Assert.Equal("VIP", dal.RetrieveParty(p.PartyID, "", conn).Notes)
        End Using
        Assert.Contains(dal.RetrieveParties(), Function(x) x.PartyID = p.PartyID)
        Assert.Contains(dal.RetrieveAvailableParties(New DateTime(2031, 8, 1, 19, 0, 0)), Function(x) x.PartyID = p.PartyID)
        Assert.DoesNotContain(dal.RetrieveAvailableParties(New DateTime(2031, 8, 2, 19, 0, 0)), Function(x) x.PartyID = p.PartyID)

        Assert.False(dal.AddUpdateOrDeleteParties(New Party With {.PartyDesc = "Gala " & U, .StartDateTime = "2031-09-01", .EndDateTime = "2031-09-02"}, enumAction.Add, "tester", errorId))
        Assert.Equal(1030, errorId)
        Assert.True(dal.AddUpdateOrDeleteParties(p, enumAction.Delete, "tester", errorId))
        Assert.Null(dal.RetrieveParty(p.PartyID))
    End Sub

    ' J3.32, J3.35
    <Fact>
    Public Sub PlayerCardEntries_CountTodaysVisits_AndTheTierAllowance()
        Dim dal As New PlayerCardEntryDAL()
        Dim card = "PC" & U, tier = "Gold" & U
        Sql(String.Format("INSERT INTO prk.PlayerCardTiers (Tier, VisitsPerDay) VALUES ('{0}', 1)", tier))
        Dim tiers As New PlayerCardTransactionDAL()
        Assert.True(tiers.AllowToUsePlayerCardBasisOnTheTier(card, tier))

        Dim e As New PlayerCardEntry With {.EntryEmployeeID = 4, .PlayerCard = card, .GuestName = "Lou", .EntryType = "V", .Direction = "IN", .LocationID = 1}
        Assert.True(dal.AddUpdateOrDeletePlayerCardEntry(e, ActionType.Insert, "tester"))
        Assert.Equal("Lou", Assert.Single(dal.RetrievePlayerCardEntry(e.PlayerCardEntryID)).GuestName)
        Assert.Equal(1, dal.RetrieveNumberOfDailyVisits(card))
        Assert.False(tiers.AllowToUsePlayerCardBasisOnTheTier(card, tier))
        Assert.False(tiers.AllowToUsePlayerCardBasisOnTheTier(card, "None" & U))

        Dim second As New PlayerCardEntry With {.EntryEmployeeID = 4, .PlayerCard = card, .EntryType = "V", .Direction = "IN", .LocationID = 1}
        Assert.True(dal.AddUpdateOrDeletePlayerCardEntry(second, ActionType.Insert, "tester"))
        Assert.Equal(2, dal.RetrieveNumberOfDailyVisits(card, "12:00 AM"))
        second.GuestName = "Sam"
        Assert.True(dal.AddUpdateOrDeletePlayerCardEntry(second, ActionType.Update, "tester"))
        Assert.Equal("Sam", dal.RetrievePlayerCardEntry(second.PlayerCardEntryID)(0).GuestName)
        Assert.True(dal.AddUpdateOrDeletePlayerCardEntry(second, ActionType.Delete, "tester"))
        Assert.Equal(1, dal.RetrieveNumberOfDailyVisits(card))
    End Sub

    ' J3.34
    <Fact>
    Public Sub PlayerCardPayments_Add_Lookups_Taxes_Prepaid_Delete()
        Dim dal As New PlayerCardTransactionDAL()
        Dim ptid = NewId(), ticket = "Y" & U
        Dim paid = New DateTime(2031, 2, 7, 14, 0, 0)
        Dim tx As New PlayerCardTransaction With {.Notes = "n", .PlayerCard = "PC" & U, .PlayerCardLevel = "Gold", .DiscountID = 1, .Amount = 6D,
            .ParkingTransID = CStr(ptid), .CustomerName = "Lou", .TicketNumber = ticket, .TransactionDateTime = paid, .PointsRedeemed = "60", .LocationID = 1}
        Assert.True(dal.AddUpdateOrDeletePlayerCardTransaction(tx, BaseObject.ActionType.AddValue, User()))
        Assert.True(tx.TransactionID > 0)
        Assert.Equal("60", Assert.Single(dal.RetrievePlayerCardTransactionByParkingTransID(ptid, Cs)).PointsRedeemed)
        Assert.Equal(tx.TransactionID, Assert.Single(dal.RetrievePlayerCardTransactionByTicketNumber(ticket)).TransactionID)
        Using conn As New SqlConnection(Cs)
            Assert.Single(dal.RetrievePlayerCardTransactionByParkingTransIDUsingConn(ptid, conn))
            Assert.Equal(6D, dal.GetPrepaidPlayerCardAmount(ticket, paid, "", conn))
        End Using
        Assert.True(dal.UpdatePlayerCardTaxes(tx.TransactionID, New List(Of TicketTaxesInformation) From {
            New TicketTaxesInformation With {.TaxID = 6, .Amount = 0.3D, .ApplyOrder = 1}}))
        Assert.Equal(6, Assert.Single(New TaxesDAL().RetrievePlayerCardTaxes(tx.TransactionID, Cs)).TaxID)
        Assert.Equal(0D, dal.GetPrepaidPlayerCardAmount(ticket, paid.AddHours(-1), Cs))
        Assert.True(dal.AddUpdateOrDeletePlayerCardTransaction(tx, BaseObject.ActionType.DeleteValue, User()))
        Assert.Empty(dal.RetrievePlayerCardTransactionByParkingTransID(ptid))
    End Sub

    ' J3.36, J3.39
    <Fact>
    Public Sub PlayerInterests_AndClaimTypes_Add_Read_Update_Delete()
        Dim pi As New PlayerInterestDAL()
        Dim i As New PlayerInterest With {.InterestNumber = "I" & U, .PlayerInterestDesc = "Slots", .TransientRateID = 1, .OvernightRateID = 2}
        Assert.True(pi.AddUpdateOrDeletePlayerInterest(i, BaseObject.ActionType.AddValue, "tester"))
        Assert.Equal("Slots", Assert.Single(pi.RetrievePlayerInterest(i.PlayerInterestID)).PlayerInterestDesc)
        i.OvernightRateID = 3
        Assert.True(pi.AddUpdateOrDeletePlayerInterest(i, BaseObject.ActionType.UpdateValue, "tester"))
        Assert.Equal(3, pi.RetrievePlayerInterest().Single(Function(x) x.PlayerInterestID = i.PlayerInterestID).OvernightRateID)
        Assert.True(pi.AddUpdateOrDeletePlayerInterest(i, BaseObject.ActionType.DeleteValue, "tester"))
        Assert.Empty(pi.RetrievePlayerInterest(i.PlayerInterestID))

        Dim tc As New TypeClaimsDAL()
        Dim c As New TypeClaim With {.TypeClaimDesc = "Scratch " & U}
        Assert.True(tc.AddUpdateOrDeleteTypeClaim(c, enumAction.Add, "tester"))
        Assert.Equal("Scratch " & U, Assert.Single(tc.RetrieveTypeClaims(c.TypeClaimID)).TypeClaimDesc)
        c.TypeClaimDesc = "Dent " & U
        Assert.True(tc.AddUpdateOrDeleteTypeClaim(c, enumAction.Update, "tester"))
        Assert.Contains(tc.RetrieveTypeClaims(), Function(x) x.TypeClaimDesc = "Dent " & U)
        Assert.True(tc.AddUpdateOrDeleteTypeClaim(c, enumAction.Delete, "tester"))
        Assert.Empty(tc.RetrieveTypeClaims(c.TypeClaimID))
    End Sub

    ' J3.37
    <Fact>
    Public Sub Taxes_Add_Read_Update_Delete_AndTheBracketAmount()
        Dim dal As New TaxesDAL()
        Dim t As New Tax With {.TaxDesc = "City " & U, .TaxRate = 7.5D, .IsPercentage = True, .TaxPerDay = True}
        Assert.True(dal.AddUpdateOrDeleteTax(t, 1, "tester"))
        Assert.True(Assert.Single(dal.RetreiveTaxes(t.TaxID)).IsPercentage)
        t.TaxRate = 8.25D
        Assert.True(dal.AddUpdateOrDeleteTax(t, 2, "tester"))
        Using conn As New SqlConnection(Cs)
            Assert.Equal(8.25D, Assert.Single(dal.RetreiveTaxes(t.TaxID, conn)).TaxRate)
        End Using
        Assert.True(dal.AddUpdateOrDeleteTax(t, 3, "tester"))
        Assert.Empty(dal.RetreiveTaxes(t.TaxID))

        Dim rate = 1000D + NewId() Mod 100000
        Sql(String.Format(Globalization.CultureInfo.InvariantCulture, "INSERT INTO prk.TaxBrackets VALUES ({0}, 0, 9.99, 0.5), ({0}, 10, 19.99, 1.25)", rate))
        Assert.Equal(1.25D, dal.RetrieveTaxAmountFromBracket(rate, 12D))
        Assert.Equal(0.5D, dal.RetrieveTaxAmountFromBracket(rate, 3D, Cs))
        Using conn As New SqlConnection(Cs)
            Assert.Equal(0D, dal.RetrieveTaxAmountFromBracket(rate, 50D, "", conn))
        End Using
    End Sub

    ' J3.38
    <Fact>
    Public Sub TicketAndPaymentTaxes_WrittenAndRead_AndPrepaidTaxesSummed()
        Dim dal As New TaxesDAL()
        Dim ptid As Long = NewId()
        Dim taxes As New List(Of TicketTaxesInformation) From {
            New TicketTaxesInformation With {.TaxID = 1, .Amount = 1.1D, .ApplyOrder = 1}, New TicketTaxesInformation With {.TaxID = 2, .Amount = 2.2D, .ApplyOrder = 2}}
        Assert.True(dal.UpdateTicketTaxes(ptid, taxes))
        Assert.Equal({1.1D, 2.2D}, dal.RetrieveTicketTaxes(ptid).Select(Function(x) x.Amount))
        Using conn As New SqlConnection(Cs)
            Assert.Equal(2, dal.RetrieveTicketTaxesUsingConn(ptid, conn).Count)
        End Using
        Assert.Equal(2, dal.RetrieveTicketTaxes(ptid, Cs).Count)

        Dim ticket = "Q" & U, paid = New DateTime(2031, 4, 4, 10, 0, 0)
        Dim cash As New CashTransaction With {.Amount = 5D, .StatusCode = "A", .TransactionDateTime = paid, .TicketNumber = ticket}
        Assert.True(New CashTransactionDAL().AddUpdateOrDeleteCashTransaction(cash, 1, User()))
        Assert.True(New CashTransactionDAL().UpdateCashTaxes(cash.TransactionID, taxes))
        Dim comp As New CompTransaction With {.Amount = 3D, .StatusCode = "A", .TransactionDateTime = paid.AddHours(2), .TicketNumber = ticket}
        Assert.True(New CompTransactionDAL().AddUpdateOrDeleteCompTransaction(comp, 1, User()))
        Assert.True(New CompTransactionDAL().UpdateCompTaxes(comp.TransactionID, taxes.Take(1).ToList()))
        Assert.Equal({2.2D, 2.2D}, dal.RetrievePrepaidTaxes(ticket, paid.AddHours(3)).Select(Function(x) x.Amount))
        Assert.Equal({1.1D, 2.2D}, dal.RetrievePrepaidTaxes(ticket, paid.AddHours(1), Cs).Select(Function(x) x.Amount))

        Dim tid = NewId()
        Sql(String.Format("INSERT INTO prk.CreditCard_Taxes VALUES ({0}, 3, 0.7, 1); INSERT INTO htl.Posting_Taxes VALUES ({0}, 4, 0.9, 1)", tid))
        Assert.Equal(0.7D, Assert.Single(dal.RetrieveCreditCardTaxes(tid)).Amount)
        Assert.Equal(4, Assert.Single(dal.RetrievePostingTaxes(tid, Cs)).TaxID)
    End Sub

    ' J3.40
    <Fact>
    Public Sub Vehicles_MakesModelsColours_Validate_CheckAndAdd_Delete()
        Dim dal As New VehiclesDAL()
        Dim mk As New VehicleMake With {.MakeDesc = "Make " & U, .ImageFileName = "m.png"}
        Assert.True(dal.AddUpdateOrDeleteMake(mk, 1, User()))
        Assert.Equal("m.png", Assert.Single(dal.RetrieveVehicleMakes(mk.MakeID, Cs)).ImageFileName)
        Assert.True(dal.IsValidVehicleMake(mk.MakeID))
        Assert.False(dal.IsValidVehicleMake(-NewId()))

        Dim md As New VehicleModel With {.MakeID = mk.MakeID, .ModelDesc = "Model " & U, .OversizedRateID = 0}
        Assert.True(dal.AddUpdateOrDeleteModel(md, 1, User()))
        Assert.Equal(0, Assert.Single(dal.RetrieveVehicleModels(md.ModelID)).OversizedRateID)
        Assert.True(dal.IsValidVehicleModel(md.ModelID, Cs))
        md.OversizedRateID = 5
        Assert.True(dal.AddUpdateOrDeleteModel(md, 2, User()))
        Assert.Equal(5, Assert.Single(dal.RetrieveVehicleModesByMake(mk.MakeID)).OversizedRateID)

        Assert.True(dal.CheckAndAddMakeAndModel("Make " & U, "Other " & U))
        Assert.True(dal.CheckAndAddMakeAndModel("MAKE " & U, "other " & U))
        Assert.Equal(2, dal.RetrieveVehicleModesByMake(mk.MakeID, Cs).Count)
        Assert.True(dal.CheckAndAddMakeAndModel("New make " & U, "New model " & U))
        Assert.Contains(dal.RetrieveVehicleMakes(), Function(m) m.MakeDesc = "New make " & U)

        Dim col As New VehicleColor With {.ColorDesc = "Teal " & U, .ColorHex = "#008080", .LabelColorHex = "#fff"}
        Assert.True(dal.AddUpdateOrDeleteColors(col, 1, User()))
        Assert.Equal("#008080", Assert.Single(dal.RetrieveVehicleColors(col.ColorID)).ColorHex)
        Assert.True(dal.IsValidVehicleColor(col.ColorID))
        Assert.True(dal.AddUpdateOrDeleteColors(col, 3, User()))
        Assert.False(dal.IsValidVehicleColor(col.ColorID, Cs))
        Assert.True(dal.AddUpdateOrDeleteModel(md, 3, User()))
        Assert.True(dal.AddUpdateOrDeleteMake(mk, 3, User()))
        Assert.Empty(dal.RetrieveVehicleMakes(mk.MakeID))
    End Sub

    ' J3.41
    <Fact>
    Public Sub VinData_Add_LookUpByPartAndYear_DuplicateGivesFalse()
        Dim dal As New VINDataDAL()
        Dim vin = "1HG" & U.ToUpper()
        Assert.True(dal.AddVINData(vin, "Honda", "Civic", "2019"))
        Assert.Equal("Civic", Assert.Single(dal.RetrieveVINData(vin, "2019")).Model)
        Assert.Empty(dal.RetrieveVINData(vin, "2020"))
        Assert.False(dal.AddVINData(vin, "Honda", "Civic", "2019"))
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
