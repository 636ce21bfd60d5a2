Imports ZenlaFen.ALRIRIX.RatesHandler

''' <summary>
''' Group 2, RatesHandler (jobs J2.15 to J2.29): rates, schedules, switch rules, hotel groups,
''' discounts, validations, ticket discounts, hotel postings and registrations, against the SQL
''' Server stand-in. Every value a test writes carries a fresh suffix, so reruns on the same
''' database pass.
''' </summary>
Public Class G2RatesTests

    ''' <summary>
    ''' User is the acting user name handed to each Rates, switch-rule and Discounts write that
    ''' takes one. PostingDAL writes and the ticket-discount save take no user name.
    ''' </summary>
    Private Const User As String = "g2-tests"

    ''' <summary>
    ''' NewRate builds an enabled, manually selectable rate with charges from 2 to 40 and up to 30
    ''' days. Callers put the fresh suffix in desc because a second rate whose description differs
    ''' only in letter case is refused with ErrorID 1030, as J2_15 shows.
    ''' </summary>
    Private Shared Function NewRate(ByVal desc As String) As Rate
        Return New Rate With {.RateDesc = desc, .IsEnabled = True, .IsManuallySelectable = True, .NumberOfReceipts = 1,
            .MinimumCharge = 2D, .MaximumCharge = 40D, .MaximumDays = 30, .PlayerCardRanking = ""}
    End Function

    ''' <summary>
    ''' AddRate uses action 1 (add) and checks two things: that the DAL returned True and that it
    ''' wrote the new RateID back into the same object. It returns that object so a caller can use
    ''' the ID in the same expression. The errorId it receives is ignored.
    ''' </summary>
    Private Shared Function AddRate(ByVal rate As Rate) As Rate
        Dim errorId As Integer
        Assert.True(New RatesDAL().AddUpdateOrDeleteRates(rate, 1, User, errorId))
        Assert.True(rate.RateID > 0)
        Return rate
    End Function

    ''' <summary>
    ''' AddDiscount makes an active, selectable 25 percent discount with scan code "SC" plus desc.
    ''' J2_24 uses that scan code to look the discount up. Discount writes take Enums.Actions
    ''' values, while RatesDAL writes take the integer codes 1, 2 and 3.
    ''' </summary>
    Private Shared Function AddDiscount(ByVal desc As String) As Discount
        Dim d As New Discount With {.DiscountDesc = desc, .DiscountPercentage = 25D, .IsActive = True,
            .IsManuallySelectable = True, .ScanCode = "SC" & desc}
        Assert.True(New DiscountsDAL().AddUpdateOrDeleteDiscounts(d, Enums.Actions.Add, User))
        Assert.True(d.DiscountID > 0)
        Return d
    End Function

    ''' <summary>
    ''' SellBatch sells the sequential validation numbers first to last, both ends included, with no
    ''' company set. J2_26 relies on the sale claiming that range, so that GetNextValidationNumber
    ''' moves past last afterwards.
    ''' </summary>
    Private Shared Function SellBatch(ByVal discountId As Integer, ByVal first As Integer, ByVal last As Integer) As DiscountSold
        Dim sold As New DiscountSold With {.DiscountID = discountId, .UseSequentialRange = True,
            .SequentialNumberStart = first, .SequentialNumberEnd = last, .IsActive = True, .SoldByUserID = 7}
        Assert.True(New DiscountsDAL().AddUpdateOrDeleteDiscountSold(sold, Enums.Actions.Add, User))
        Return sold
    End Function

#Region "Rates (RatesDAL)"

    ''' <summary>
    ''' J2_15 saves a rate with taxes, schedules and display text in one add, then checks that one
    ''' read by ID brings it all back.
    ''' </summary>
    <Fact>
    Public Sub J2_15_FullRate_SavedWithTaxesSchedulesAndDisplayText_ComesBackWhole_AndListsByEventType()
        Dim u = NewTag()
        Dim dal As New RatesDAL()
        ' The two taxes go straight into the table: one is a percentage (8.5) and one is not
        ' (1.25). Each INSERT hands back its new TaxID through RETURNING.
        Dim taxA = CInt(Scalar($"INSERT INTO prk.Taxes (TaxDesc, TaxRate, IsPercentage) VALUES ('City {u}', 8.5, true) RETURNING TaxID"))
        Dim taxB = CInt(Scalar($"INSERT INTO prk.Taxes (TaxDesc, TaxRate, IsPercentage) VALUES ('Flat {u}', 1.25, false) RETURNING TaxID"))
        ' The schedule must be added before its timeframe, because the add fills
        ' day.RateScheduleID and the timeframe needs that ID.
        Dim day As New RateSchedule With {.RateScheduleTypeID = 1, .FlatAmount = 12D, .RateScheduleDesc = "Day " & u}
        Assert.True(dal.AddUpdateOrDeleteRateSchedules(day, 1, User))
        Dim tf As New RateScheduleTimeframe With {.RateScheduleID = day.RateScheduleID, .RateScheduleTimeframeTypeID = 1,
            .TimeframeStart = "00:00", .TimeframeEnd = "01:00", .Amount = 5D, .SequenceNumber = 1}
        Assert.True(dal.AddUpdateOrDeleteRateSchedulesTimeFrames(tf, 1, User))

        Dim rate = NewRate("Rate " & u)
        rate.MondayRateScheduleID = day.RateScheduleID
        rate.SaturdayRateScheduleID = day.RateScheduleID
        rate.Taxes = New List(Of Tax) From {New Tax With {.TaxID = taxA, .ApplyOrder = 2}, New Tax With {.TaxID = taxB, .ApplyOrder = 1}}
        rate.AriaDisplayRate = New AriaDisplayRate With {.Line1Label = "1 hour", .Line1Value = "$5", .Line2Label = "Max " & u, .Line2Value = "$40"}
        AddRate(rate)

        ' Reading by ID returns a list holding at most one rate. The rate carries its taxes with
        ' their rates filled in, the schedules and timeframes of its days, and its display lines.
        Dim found = dal.RetrieveRates(rate.RateID)
        Assert.Single(found)
        Dim got = found(0)
        Assert.Equal("Rate " & u, got.RateDesc)
        Assert.Equal(40D, got.MaximumCharge)
        Assert.Equal(day.RateScheduleID, got.MondayRateScheduleID)
        Assert.Equal(New Integer() {taxB, taxA}, got.Taxes.Select(Function(t) t.TaxID).ToArray())
        Assert.Equal(8.5D, got.Taxes(1).TaxRate)
        ' Monday and Saturday point at the same schedule, yet RateSchedules holds it once, so each
        ' schedule is listed only once per rate.
        Assert.Equal("Day " & u, Assert.Single(got.RateSchedules).RateScheduleDesc)
        Assert.Equal(5D, Assert.Single(got.RateScheduleTimeframes).Amount)
        Assert.Equal("Max " & u, got.AriaDisplayRate.Line2Label)

        ' With no argument every rate is listed. EventType "EVENT" keeps only event rates, and
        ' NewRate leaves IsEventRate unset, so this rate is absent there. An ID that matches
        ' nothing gives an empty list, not Nothing.
        Assert.Contains(dal.RetrieveRates(), Function(r) r.RateID = rate.RateID)
        Assert.DoesNotContain(dal.RetrieveRates(EventType:="EVENT"), Function(r) r.RateID = rate.RateID)
        Assert.Empty(dal.RetrieveRates(Integer.MaxValue))
    End Sub

    <Fact>
    Public Sub J2_15_Rate_UpdateAndDelete_AreSeenOnTheNextRead_AndADuplicateDescriptionGivesErrorID1030()
        Dim u = NewTag()
        Dim dal As New RatesDAL()
        ' A plain rate, read and saved back: its days without a schedule stay without one.
        Dim rate = dal.RetrieveRates(AddRate(New Rate With {.RateDesc = "Upd " & u}).RateID)(0)
        Dim errorId As Integer

        rate.Notes = "changed " & u
        rate.IsEventRate = True
        rate.AriaDisplayRate = Nothing
        ' Action 2 updates the rate read back above. Its day schedule IDs are still the unset
        ' markers, and the update keeps them unset.
        Assert.True(dal.AddUpdateOrDeleteRates(rate, 2, User, errorId))
        Dim got = dal.RetrieveRates(rate.RateID)(0)
        Assert.Equal("changed " & u, got.Notes)
        ' A day without a schedule reads back as Integer.MinValue, not 0, and RateSchedules is
        ' then empty.
        Assert.Equal(Integer.MinValue, got.SundayRateScheduleID)
        Assert.Empty(got.RateSchedules)
        ' With IsEventRate now True, the rate appears in the EVENT list, the reverse of J2_15.
        Assert.Contains(dal.RetrieveRates(EventType:="EVENT"), Function(r) r.RateID = rate.RateID)

        ' The twin's description differs only by case ("UPD" against "Upd"), yet the add fails
        ' with 1030. The refused object keeps RateID 0.
        Dim twin = NewRate("UPD " & u)
        Assert.False(dal.AddUpdateOrDeleteRates(twin, 1, User, errorId))
        Assert.Equal(1030, errorId)
        Assert.Equal(0, twin.RateID)

        ' Action 3 deletes. After it, a read by the ID gives an empty list.
        Assert.True(dal.AddUpdateOrDeleteRates(rate, 3, User, errorId))
        Assert.Empty(dal.RetrieveRates(rate.RateID))
        ' Nothing left to update: no error, but RowCount 0.
        Assert.False(dal.AddUpdateOrDeleteRates(rate, 2, User, errorId))
    End Sub

    <Fact>
    Public Sub J2_16_RateSchedulesAndTimeframes_AddListUpdateDelete()
        Dim u = NewTag()
        Dim dal As New RatesDAL()
        ' A type 2 schedule with flat amount 0, a cap of 30, and an early-bird entry window from
        ' 06:00 to 09:00. The window times are stored and read back as strings.
        Dim sched As New RateSchedule With {.RateScheduleTypeID = 2, .FlatAmount = 0D, .MaxAmount = 30D,
            .EarlyBirdEntryStart = "06:00", .EarlyBirdEntryEnd = "09:00", .RateScheduleDesc = "Sched " & u}
        Assert.True(dal.AddUpdateOrDeleteRateSchedules(sched, 1, User))
        ' first is inserted before second but carries SequenceNumber 2, and second carries 1.
        Dim first As New RateScheduleTimeframe With {.RateScheduleID = sched.RateScheduleID, .RateScheduleTimeframeTypeID = 1,
            .TimeframeStart = "00:00", .TimeframeEnd = "02:00", .Amount = 4D, .SequenceNumber = 2, .ChargePartialInterval = True}
        Dim second As New RateScheduleTimeframe With {.RateScheduleID = sched.RateScheduleID, .RateScheduleTimeframeTypeID = 1,
            .TimeframeStart = "02:00", .TimeframeEnd = "24:00", .Amount = 9D, .SequenceNumber = 1}
        Assert.True(dal.AddUpdateOrDeleteRateSchedulesTimeFrames(first, 1, User))
        Assert.True(dal.AddUpdateOrDeleteRateSchedulesTimeFrames(second, 1, User))

        Dim got = Assert.Single(dal.RetrieveRateSchedules(sched.RateScheduleID))
        Assert.Equal("06:00", got.EarlyBirdEntryStart)
        Assert.Equal(30D, got.MaxAmount)
        Assert.Contains(dal.RetrieveRateSchedules(), Function(s) s.RateScheduleID = sched.RateScheduleID)
        Dim tfs = dal.RetrieveRateScheduleTimeframes(sched.RateScheduleID)
        ' Timeframes come back sorted by SequenceNumber, not by insert order. So second leads, and
        ' tfs(1) is first, the one with ChargePartialInterval set.
        Assert.Equal(New Integer() {second.RateScheduleTimeFrameID, first.RateScheduleTimeFrameID}, tfs.Select(Function(t) t.RateScheduleTimeFrameID).ToArray())
        Assert.True(tfs(1).ChargePartialInterval)

        ' Updating first (action 2) and deleting second (action 3) leaves exactly one timeframe,
        ' with amount 6.5.
        first.Amount = 6.5D
        Assert.True(dal.AddUpdateOrDeleteRateSchedulesTimeFrames(first, 2, User))
        Assert.True(dal.AddUpdateOrDeleteRateSchedulesTimeFrames(second, 3, User))
        Assert.Equal(6.5D, Assert.Single(dal.RetrieveRateScheduleTimeframes(sched.RateScheduleID)).Amount)

        Assert.True(dal.AddUpdateOrDeleteRateSchedules(sched, 3, User))
        Assert.Empty(dal.RetrieveRateSchedules(sched.RateScheduleID))
        Assert.Empty(dal.RetrieveRateScheduleTimeframes(sched.RateScheduleID))
        Assert.False(dal.AddUpdateOrDeleteRateSchedules(sched, 2, User))
    End Sub

    <Fact>
    Public Sub J2_17_SwitchRates_AreTheTargetsOfTheActiveRulesFromTheRate()
        Dim u = NewTag()
        Dim fromRate = AddRate(NewRate("From " & u))
        Dim toRate = AddRate(NewRate("To " & u))
        Dim offRate = AddRate(NewRate("Off " & u))
        Dim rules As New RateSwitchRuleDAL()
        Dim errorId As Integer
        ' Both rules start at fromRate: the active one goes to toRate, the inactive one to
        ' offRate.
        Assert.True(rules.AddUpdateOrDeleteRateSwitchRule(New RateSwitchRule With {.RateSwitchName = "On " & u, .IsActive = True,
            .RateIDFrom = fromRate.RateID, .RateIDTo = toRate.RateID}, enumAction.Add, User, errorId))
        Assert.True(rules.AddUpdateOrDeleteRateSwitchRule(New RateSwitchRule With {.RateSwitchName = "Off " & u, .IsActive = False,
            .RateIDFrom = fromRate.RateID, .RateIDTo = offRate.RateID}, enumAction.Add, User, errorId))

        ' RetrieveSwitchRates lists the targets of active rules leaving the given rate, with the
        ' target's own description in RateDesc. The inactive rule to offRate is dropped. toRate
        ' has no outgoing rule, so asking for it gives an empty list.
        Dim switches = New RatesDAL().RetrieveSwitchRates(fromRate.RateID)
        Dim only = Assert.Single(switches)
        Assert.Equal(toRate.RateID, only.RateIDTo)
        Assert.Equal("To " & u, only.RateDesc)
        Assert.Empty(New RatesDAL().RetrieveSwitchRates(toRate.RateID))
    End Sub

    <Fact>
    Public Sub J2_18_RateDisplayText_ListsTheRatesLines_AndGetsOneByID()
        Dim u = NewTag()
        Dim rate = NewRate("Aria " & u)
        rate.AriaDisplayRate = New AriaDisplayRate With {.Line1Label = "Daily " & u, .Line1Value = "$20", .Line6Label = "Lost", .Line6Value = "$50"}
        AddRate(rate)
        Dim dal As New RatesDAL()

        ' The full list holds this rate's row, found by RateID. That row's AriaDisplayRateID then
        ' fetches the same row alone, as a one-item list.
        Dim line = Assert.Single(dal.RetrieveAriaDisplayRates(), Function(a) a.RateID = rate.RateID)
        Assert.Equal("Daily " & u, line.Line1Label)
        Assert.Equal("$50", line.Line6Value)
        Dim byId = Assert.Single(dal.RetrieveAriaDisplayRates(line.AriaDisplayRateID))
        Assert.Equal(rate.RateID, byId.RateID)
    End Sub

    <Fact>
    Public Sub J2_19_HotelGroups_AddFindByCodeOrID_UpdateDelete()
        Dim u = NewTag()
        Dim rateA = AddRate(NewRate("HG A " & u))
        Dim rateB = AddRate(NewRate("HG B " & u))
        Dim dal As New RatesDAL()
        ' The group code carries the suffix, so a lookup by code matches only this group.
        Dim grp As New HotelGroup With {.GroupCode = "G" & u, .RateID = rateA.RateID}
        Assert.True(dal.AddUpdateOrDeleteHotelGroups(grp, 1, User))
        Assert.True(grp.GroupID > 0)

        Assert.Contains(dal.RetrieveHotelGroups(), Function(g) g.GroupID = grp.GroupID)
        Assert.Equal(grp.GroupID, dal.RetrieveHotelGroup(GroupCode:="G" & u).GroupID)
        grp.RateID = rateB.RateID
        Assert.True(dal.AddUpdateOrDeleteHotelGroups(grp, 2, User))
        Assert.Equal(rateB.RateID, dal.RetrieveHotelGroup(grp.GroupID).RateID)

        ' After action 3, a lookup by ID gives Nothing. A call with neither ID nor code also gives
        ' Nothing rather than some arbitrary group.
        Assert.True(dal.AddUpdateOrDeleteHotelGroups(grp, 3, User))
        Assert.Null(dal.RetrieveHotelGroup(grp.GroupID))
        Assert.Null(dal.RetrieveHotelGroup())
    End Sub

#End Region

#Region "Rate switch rules (RateSwitchRuleDAL)"

    <Fact>
    Public Sub J2_20_RateSwitchRules_AddGetFilterUpdateDelete_AndADuplicateNameGivesErrorID1030()
        Dim u = NewTag()
        Dim fromRate = AddRate(NewRate("RS From " & u))
        Dim toRate = AddRate(NewRate("RS To " & u))
        Dim dal As New RateSwitchRuleDAL()
        Dim errorId As Integer
        Dim rule As New RateSwitchRule With {.RateSwitchName = "Rule " & u, .RateSwitchDescription = "after 4 hours",
            .IsActive = True, .RateIDFrom = fromRate.RateID, .RateIDTo = toRate.RateID, .RateSwitchType = "TIME",
            .[Operator] = ">", .RateSwitchValue1 = "4", .DaysOrHours = "H", .ValidDays = "1111100",
            .BeginDateTime = New DateTime(2026, 5, 1, 6, 30, 15, 500)}
        Assert.True(dal.AddUpdateOrDeleteRateSwitchRule(rule, enumAction.Add, User, errorId))
        Assert.True(rule.RateSwitchID > 0)

        Dim got = Assert.Single(dal.RetrieveRateSwitchRule(rule.RateSwitchID))
        Assert.Equal("Rule " & u, got.RateSwitchName)
        Assert.Equal(">", got.[Operator])
        Assert.Equal(New DateTime(2026, 5, 1, 6, 30, 15), got.BeginDateTime)
        Assert.Equal(DateTime.MinValue, got.EndDateTime)
        ' IsActive is passed as 1 or 0 together with a RateID. This gives one active rule from
        ' fromRate and no inactive one.
        Assert.Single(dal.RetrieveRateSwitchRule(IsActive:=1, RateID:=fromRate.RateID))
        Assert.Empty(dal.RetrieveRateSwitchRule(IsActive:=0, RateID:=fromRate.RateID))

        ' After the update, the same rule is listed under IsActive 0.
        rule.IsActive = False
        Assert.True(dal.AddUpdateOrDeleteRateSwitchRule(rule, enumAction.Update, User, errorId))
        Assert.Single(dal.RetrieveRateSwitchRule(IsActive:=0, RateID:=fromRate.RateID))

        ' The twin shares only the name; its rates run the other way. It still gets 1030, so the
        ' name must be unique whatever the rates are.
        Dim twin As New RateSwitchRule With {.RateSwitchName = "Rule " & u, .RateIDFrom = toRate.RateID, .RateIDTo = fromRate.RateID}
        Assert.False(dal.AddUpdateOrDeleteRateSwitchRule(twin, enumAction.Add, User, errorId))
        Assert.Equal(1030, errorId)

        Assert.True(dal.AddUpdateOrDeleteRateSwitchRule(rule, enumAction.Delete, User, errorId))
        Assert.Empty(dal.RetrieveRateSwitchRule(rule.RateSwitchID))
    End Sub

#End Region

#Region "Discounts (DiscountsDAL)"

    <Fact>
    Public Sub J2_21_DiscountCompanies_AddListGetUpdateDelete()
        Dim u = NewTag()
        Dim dal As New DiscountsDAL()
        ' Only some company fields are set. IsPayAtActivation is set so it can be checked after
        ' the round trip.
        Dim co As New DiscountCompany With {.CompanyName = "Acme " & u, .City = "Reno", .Email = u & "@example.com", .IsPayAtActivation = True}
        Assert.True(dal.AddUpdateOrDeleteDiscountCompany(co, Enums.Actions.Add, User))
        Assert.True(co.DiscountCompanyID > 0)

        Assert.Contains(dal.RetrieveDiscountCompanies(), Function(c) c.DiscountCompanyID = co.DiscountCompanyID)
        Dim got = dal.RetrieveDiscountCompany(co.DiscountCompanyID)
        Assert.Equal("Reno", got.City)
        Assert.True(got.IsPayAtActivation)
        ' CreationDateTime is filled by the store on add, not by the test. So it is only checked
        ' to be within the last day.
        Assert.True(got.CreationDateTime > DateTime.Now.AddDays(-1))

        got.City = "Sparks"
        ' The edit is sent with the object read back and the delete with the original co. Both
        ' carry the same DiscountCompanyID, and both calls succeed.
        Assert.True(dal.AddUpdateOrDeleteDiscountCompany(got, Enums.Actions.Edit, User))
        Assert.Equal("Sparks", dal.RetrieveDiscountCompany(co.DiscountCompanyID).City)
        Assert.True(dal.AddUpdateOrDeleteDiscountCompany(co, Enums.Actions.Delete, User))
        ' A deleted or unknown company reads back as Nothing, not as an empty object.
        Assert.Null(dal.RetrieveDiscountCompany(co.DiscountCompanyID))
    End Sub

    <Fact>
    Public Sub J2_22_DiscountGroups_AddListGetUpdateDelete()
        Dim u = NewTag()
        Dim dal As New DiscountsDAL()
        Dim grp As New DiscountGroup With {.DiscountGroupDesc = "Group " & u}
        ' The add fills grp.DiscountGroupID, which the Contains check and every later call rely
        ' on.
        Assert.True(dal.AddUpdateOrDeleteDiscountGroup(grp, Enums.Actions.Add, User))
        Assert.Contains(dal.RetrieveDiscountGroups(), Function(g) g.DiscountGroupID = grp.DiscountGroupID)

        grp.DiscountGroupDesc = "Renamed " & u
        Assert.True(dal.AddUpdateOrDeleteDiscountGroup(grp, Enums.Actions.Edit, User))
        Assert.Equal("Renamed " & u, dal.RetrieveDiscountGroup(grp.DiscountGroupID).DiscountGroupDesc)
        Assert.True(dal.AddUpdateOrDeleteDiscountGroup(grp, Enums.Actions.Delete, User))
        Assert.Null(dal.RetrieveDiscountGroup(grp.DiscountGroupID))
        ' Deleting a group that is already gone returns False, so the result tells whether the
        ' delete removed a row.
        Assert.False(dal.AddUpdateOrDeleteDiscountGroup(grp, Enums.Actions.Delete, User))
    End Sub

    <Fact>
    Public Sub J2_23_DiscountReasons_AddListGetUpdateDelete()
        Dim u = NewTag()
        Dim dal As New DiscountsDAL()
        Dim reason As New DiscountReason With {.DiscountReasonDesc = "Reason " & u}
        ' The add fills reason.DiscountReasonID, which the edit, delete and reads below use.
        Assert.True(dal.AddUpdateOrDeleteDiscountReason(reason, Enums.Actions.Add, User))
        Assert.Contains(dal.RetrieveDiscountReasons(), Function(r) r.DiscountReasonID = reason.DiscountReasonID)

        reason.DiscountReasonDesc = "Other " & u
        Assert.True(dal.AddUpdateOrDeleteDiscountReason(reason, Enums.Actions.Edit, User))
        Assert.Equal("Other " & u, dal.RetrieveDiscountReason(reason.DiscountReasonID).DiscountReasonDesc)
        Assert.True(dal.AddUpdateOrDeleteDiscountReason(reason, Enums.Actions.Delete, User))
        Assert.Null(dal.RetrieveDiscountReason(reason.DiscountReasonID))
    End Sub

    <Fact>
    Public Sub J2_24_Discounts_ListFilters_ByScanCode_ByID_UpdateDelete()
        Dim u = NewTag()
        Dim dal As New DiscountsDAL()
        Dim d = AddDiscount(u)
        ' hidden is inactive and not selectable. It sets flat fee 0 explicitly, 2 complimentary
        ' hours, and a negative ValidHours.
        Dim hidden As New Discount With {.DiscountDesc = "Hidden " & u, .DiscountFlatFee = 0D,
            .DiscountComplimentaryHours = 2D, .IsActive = False, .IsManuallySelectable = False,
            .ValidHours = -3, .ScanCode = "HID" & u}
        Assert.True(dal.AddUpdateOrDeleteDiscounts(hidden, Enums.Actions.Add, User))

        ' With no filters, inactive discounts are listed too. The first string argument "True"
        ' keeps only active ones, and the second keeps only manually selectable ones.
        ' ManuallySelectable "False" leaves d out.
        Assert.Contains(dal.RetrieveDiscounts(), Function(x) x.DiscountID = hidden.DiscountID)
        Assert.DoesNotContain(dal.RetrieveDiscounts("True"), Function(x) x.DiscountID = hidden.DiscountID)
        Assert.Contains(dal.RetrieveDiscounts("True", "True"), Function(x) x.DiscountID = d.DiscountID)
        Assert.DoesNotContain(dal.RetrieveDiscounts(ManuallySelectable:="False"), Function(x) x.DiscountID = d.DiscountID)
        Assert.Equal(d.DiscountID, Assert.Single(dal.RetrieveDiscountByScanCode("SC" & u)).DiscountID)
        Dim got = dal.RetrieveDiscount(hidden.DiscountID)
        Assert.Equal(0D, got.DiscountFlatFee)
        Assert.Equal(2D, got.DiscountComplimentaryHours)
        Assert.Equal(0, got.ValidHours)
        Assert.Equal(Decimal.MinValue, dal.RetrieveDiscount(d.DiscountID).DiscountFlatFee)   ' left unset: not stored

        d.DiscountPercentage = 40D
        ' After the edit, the delete removes d from both lookups. By ID it gives Nothing; by scan
        ' code it gives an empty list.
        Assert.True(dal.AddUpdateOrDeleteDiscounts(d, Enums.Actions.Edit, User))
        Assert.Equal(40D, dal.RetrieveDiscount(d.DiscountID).DiscountPercentage)
        Assert.True(dal.AddUpdateOrDeleteDiscounts(d, Enums.Actions.Delete, User))
        Assert.Null(dal.RetrieveDiscount(d.DiscountID))
        Assert.Empty(dal.RetrieveDiscountByScanCode("SC" & u))
    End Sub

    <Fact>
    Public Sub J2_25_SoldValidationBatch_AndItsPrintedCodes()
        Dim u = NewTag()
        Dim dal As New DiscountsDAL()
        Dim d = AddDiscount(u)
        Dim co As New DiscountCompany With {.CompanyName = "Buyer " & u}
        Assert.True(dal.AddUpdateOrDeleteDiscountCompany(co, Enums.Actions.Add, User))
        ' first is the next unsold validation number. The batch therefore covers ten numbers,
        ' first to first + 9, next to any earlier batch.
        Dim first = dal.GetNextValidationNumber()
        ' The batch may be used up to 3 times per number, on the days marked in ValidDays, between
        ' 08:00 and 18:30, until its expiry.
        Dim sold As New DiscountSold With {.DiscountCompanyID = co.DiscountCompanyID, .DiscountID = d.DiscountID,
            .UseSequentialRange = True, .SequentialNumberStart = first, .SequentialNumberEnd = first + 9,
            .AllowMultipleUse = True, .MaxNumOfUsages = 3, .IsActive = True,
            .SoldByUserID = 7, .SoldDateTime = New DateTime(2026, 2, 3, 9, 0, 0), .ExpirationDateTime = New DateTime(2026, 12, 31),
            .ValidStartTime = "08:00", .ValidEndTime = "18:30", .ValidDays = "0111110", .Notes = "Batch " & u}
        Assert.True(dal.AddUpdateOrDeleteDiscountSold(sold, Enums.Actions.Add, User))
        Assert.True(sold.DiscountIssueID > 0)

        Dim got = dal.RetrieveDiscountSold(sold.DiscountIssueID)
        Assert.Equal("Batch " & u, got.Notes)
        ' Times are read back with seconds added: "18:30" becomes "18:30:00".
        Assert.Equal("18:30:00", got.ValidEndTime)
        Assert.Equal(co.DiscountCompanyID, got.DiscountCompanyID)
        Assert.Equal(Integer.MinValue, got.NonSequentialCount)   ' left unset: not stored
        ' A lookup by ValidationID finds the batch whose range holds the number; first + 4 lies
        ' inside first to first + 9. With no arguments, RetrieveDiscountSold gives Nothing.
        Assert.Equal(sold.DiscountIssueID, dal.RetrieveDiscountSold(ValidationID:=first + 4).DiscountIssueID)
        Assert.Contains(dal.RetrieveDiscountsSold(), Function(s) s.DiscountIssueID = sold.DiscountIssueID)
        Assert.Null(dal.RetrieveDiscountSold())

        ' Printing first + 2 with Add and then Edit, each with True, counts two prints, so
        ' PrintedCount is 2.
        Assert.True(dal.AddUpdateDiscountSoldPrinter(sold.DiscountIssueID, "HX" & u, CStr(first + 2), Enums.Actions.Add, True))
        Assert.True(dal.AddUpdateDiscountSoldPrinter(sold.DiscountIssueID, "HX" & u, CStr(first + 2), Enums.Actions.Edit, True))
        Dim printed = dal.RetrieveDiscountSoldPrinted(sold.DiscountIssueID, first + 2)
        Assert.Equal("HX" & u, printed.HexCode)
        Assert.Equal(2, printed.PrintedCount)
        ' Edit with False takes one print off: 2 becomes 1.
        Assert.True(dal.AddUpdateDiscountSoldPrinter(sold.DiscountIssueID, "HX" & u, CStr(first + 2), Enums.Actions.Edit, False))
        Assert.Equal(1, dal.RetrieveDiscountSoldPrinted(sold.DiscountIssueID, first + 2).PrintedCount)
        ' Editing a hex code and number that were never printed returns False. A number never
        ' printed, first + 3, reads back as Nothing.
        Assert.False(dal.AddUpdateDiscountSoldPrinter(sold.DiscountIssueID, "NONE" & u, "", Enums.Actions.Edit, True))
        Assert.Null(dal.RetrieveDiscountSoldPrinted(sold.DiscountIssueID, first + 3))

        sold.IsActive = False
        ' The edit only clears IsActive. The delete after it removes the batch, so a read by its
        ' ID gives Nothing.
        Assert.True(dal.AddUpdateOrDeleteDiscountSold(sold, Enums.Actions.Edit, User))
        Assert.False(dal.RetrieveDiscountSold(sold.DiscountIssueID).IsActive)
        Assert.True(dal.AddUpdateOrDeleteDiscountSold(sold, Enums.Actions.Delete, User))
        Assert.Null(dal.RetrieveDiscountSold(sold.DiscountIssueID))
    End Sub

    <Fact>
    Public Sub J2_26_ValidationNumbering_RangeCheck_DiscountBehindANumber_AndUse()
        Dim u = NewTag()
        Dim dal As New DiscountsDAL()
        Dim d = AddDiscount(u)
        Dim first = dal.GetNextValidationNumber()
        SellBatch(d.DiscountID, first, first + 9)

        ' The next number is one past the highest number sold: the batch ended at first + 9, so
        ' the next is first + 10.
        Assert.Equal(first + 10, dal.GetNextValidationNumber())
        ' first + 5 to first + 20 overlaps the sold batch and fails. first + 10 to first + 20
        ' starts just past it and passes. first + 30 to first + 20 runs backwards and fails.
        Assert.False(dal.IsValidationRangeValid(first + 5, first + 20))
        Assert.True(dal.IsValidationRangeValid(first + 10, first + 20))
        Assert.False(dal.IsValidationRangeValid(first + 30, first + 20))
        ' RetrieveDiscountValidation maps a number to its batch's discount. The last number, first
        ' + 9, is included, and first + 10 gives Nothing.
        Assert.Equal(d.DiscountID, dal.RetrieveDiscountValidation(first + 9).DiscountID)
        Assert.Null(dal.RetrieveDiscountValidation(first + 10))

        ' A number counts as used once a ticket discount is saved with it as DiscountNumber. Its
        ' neighbour first + 4 stays unused.
        Dim scan = CStr(first + 3)
        Assert.False(dal.IsValidationUsed(scan))
        ' Next yields 100000000 up to Integer.MaxValue - 1, and times 10L makes a Long ending in
        ' 0; for example, 123456789 becomes 1234567890. J2_27 adds 1, so its ticket can never
        ' equal this one.
        Dim ticket = New Random().Next(100000000, Integer.MaxValue) * 10L
        Dim entry As New TicketDiscountInformation With {.DiscountID = d.DiscountID, .ActualAmount = 2D, .DiscountNumber = scan}
        ' The save here passes Nothing for the user information and still succeeds.
        Assert.True(dal.UpdateTicketDiscounts(ticket, New List(Of TicketDiscountInformation) From {entry}, Nothing))
        Assert.True(dal.IsValidationUsed(scan))
        Assert.False(dal.IsValidationUsed(CStr(first + 4)))
    End Sub

    <Fact>
    Public Sub J2_27_TicketDiscounts_SaveCreatesMissingDiscounts_ListsThem_AndAnEmptySaveClears()
        Dim u = NewTag()
        Dim dal As New DiscountsDAL()
        Dim known = AddDiscount(u)
        Dim reason As New DiscountReason With {.DiscountReasonDesc = "Why " & u}
        Assert.True(dal.AddUpdateOrDeleteDiscountReason(reason, Enums.Actions.Add, User))
        Dim ticket = New Random().Next(100000000, Integer.MaxValue) * 10L + 1
        Dim aui As New AuthenticatedUserInformation With {.UserID = 42, .Username = "cashier"}
        ' The first entry points at an existing discount and carries a reason, cash transaction
        ' and recorded time. The second has DiscountID 0 and describes a new discount by
        ' description, flat fee, complimentary hours and scan number.
        Dim entries As New List(Of TicketDiscountInformation) From {
            New TicketDiscountInformation With {.DiscountID = known.DiscountID, .ActualAmount = 3.25D, .DiscountNumber = "N" & u,
                .DiscountReasonID = reason.DiscountReasonID, .Cash_TransactionID = 77, .RecordedDatetime = New DateTime(2026, 3, 4, 10, 11, 12)},
            New TicketDiscountInformation With {.DiscountID = 0, .DiscountDesc = "New " & u, .ConfigFlatFee = 5D,
                .ConfigComplimentaryHours = 1, .ScanNumber = "SN" & u, .ActualAmount = 5D, .IsFromOnlineValidations = True}}

        Assert.True(dal.UpdateTicketDiscounts(ticket, entries, aui))

        ' Rows come back in the order they were saved. The second row now holds the nonzero ID of
        ' the discount the save created, and that discount keeps the entry's ScanNumber.
        Dim saved = dal.RetrieveTicketDiscounts(ticket)
        Assert.Equal(2, saved.Count)
        Assert.Equal(3.25D, saved(0).ActualAmount)
        Assert.Equal(reason.DiscountReasonID, saved(0).DiscountReasonID)
        Assert.Equal(77, saved(0).Cash_TransactionID)
        Assert.Equal(New DateTime(2026, 3, 4, 10, 11, 12), saved(0).RecordedDatetime)
        Assert.Equal("New " & u, saved(1).DiscountDesc)
        Assert.NotEqual(0, saved(1).DiscountID)
        Assert.Equal(5D, saved(1).ConfigFlatFee)
        Assert.True(saved(1).IsFromOnlineValidations)
        Assert.Equal("SN" & u, dal.RetrieveDiscount(saved(1).DiscountID).ScanNumber)
        ' The UsingConn variant sees the same two rows.
        Assert.Equal(2, dal.RetrieveTicketDiscountsUsingConn(ticket).Count)

        ' Saving an empty list leaves the ticket with no discounts, so each save replaces the
        ' ticket's whole set rather than adding to it.
        Assert.True(dal.UpdateTicketDiscounts(ticket, New List(Of TicketDiscountInformation), aui))
        Assert.Empty(dal.RetrieveTicketDiscounts(ticket))
    End Sub

#End Region

#Region "Hotel postings and registrations (PostingDAL)"

    <Fact>
    Public Sub J2_28_HotelPostings_AddListAmountTaxesUpdateDelete_AndASecondPostingOfTheTicketGivesErrorID100()
        Dim u = NewTag()
        Dim dal As New PostingDAL()
        ' The ticket number is the first 10 characters of the suffix, so the suffix must be at
        ' least that long.
        Dim ticket = u.Substring(0, 10)
        Dim posted = New DateTime(2026, 4, 5, 14, 5, 9)
        ' Unlike on Rate, RateID is a string on Posting, and it reads back as "5".
        Dim p As New Posting With {.TicketNumber = ticket, .Posted = 1, .PostedDateTime = posted, .RegistrationNumber = "R" & u,
            .PostedMethod = "A", .GuestName = "Guest " & u, .PostedBy = "clerk", .PostingAmount = 18.75D, .RoomNumber = "1204",
            .ParkingTransID = 991L, .PostedEmployeeID = 3, .LocationID = 2, .TipAmount = 1D, .RateID = "5"}
        Dim errorId As Integer
        Assert.True(dal.AddUpdateOrDeletePosting(p, Enums.Actions.Add, errorId))
        Assert.True(p.PostingID > 0)

        Dim got = Assert.Single(dal.RetrievePostingsByTicketNumber(ticket))
        Assert.Equal(18.75D, got.PostingAmount)
        Assert.Equal("1204", got.RoomNumber)
        Assert.Equal("5", got.RateID)
        Assert.Single(dal.RetrievePostingsByTicketNumberUsingConn(ticket))
        ' The amount is matched on ticket and exact posted time. One minute later gives 0, not an
        ' error.
        Assert.Equal(18.75D, dal.GetHotelPostingAmount(ticket, posted))
        Assert.Equal(0D, dal.GetHotelPostingAmount(ticket, posted.AddMinutes(1)))

        Dim taxes As New List(Of TicketTaxesInformation) From {New TicketTaxesInformation With {.TaxID = 1, .Amount = 1.5D, .ApplyOrder = 1}}
        ' The tax row is checked straight in the table. For posting ID -5, which matches no
        ' posting, the call returns False.
        Assert.True(dal.UpdatePostingTaxes(p.PostingID, taxes))
        Assert.Equal(1.5D, CDec(Scalar($"SELECT Amount FROM htl.PostingTaxes WHERE PostingID = {p.PostingID} AND TaxID = 1")))
        Assert.False(dal.UpdatePostingTaxes(-5, taxes))

        ' A second posting for the same ticket is refused with ErrorID 100, while the first one
        ' still stands.
        Dim again As New Posting With {.TicketNumber = ticket, .Posted = 1, .PostedBy = "clerk", .PostedMethod = "A"}
        Assert.False(dal.AddUpdateOrDeletePosting(again, Enums.Actions.Add, errorId))
        Assert.Equal(100, errorId)

        p.PostingAmount = 20D
        ' Action Edit changes the amount to 20, which the amount lookup then returns. Delete
        ' leaves no posting for the ticket.
        Assert.True(dal.AddUpdateOrDeletePosting(p, Enums.Actions.Edit, errorId))
        Assert.Equal(20D, dal.GetHotelPostingAmount(ticket, posted))
        Assert.True(dal.AddUpdateOrDeletePosting(p, Enums.Actions.Delete, errorId))
        Assert.Empty(dal.RetrievePostingsByTicketNumber(ticket))
    End Sub

    <Fact>
    Public Sub J2_29_HotelRegistrations_FrontAndBellDesk_ListSearchGarageStatus_AndADuplicateGivesErrorID100()
        Dim u = NewTag()
        Dim dal As New PostingDAL()
        Dim hotel = New Random().Next(1000, 1000000)
        Dim reg As New HotelRegistration With {.GuestName = "Ann " & u, .RoomNumber = "R" & u.Substring(0, 6),
            .RegistrationNumber = "REG" & u.Substring(0, 8), .RoomStatus = "I", .GroupCode = "GC", .ArrivalDate = New DateTime(2026, 6, 1, 15, 0, 0),
            .DepartureDate = New DateTime(2026, 6, 4), .RoomKey = "KEY" & u, .GarageStatus = "OUT", .RoomKeyStatus = "A", .HotelID = hotel}
        Dim errorId As Integer
        Assert.True(dal.AddUpdateOrDeleteHotelRegistration(reg, Enums.Actions.Add, errorId))
        Assert.True(reg.RegistrationID > 0)

        Dim got = Assert.Single(dal.RetrieveHotelRegistrations(reg.RegistrationID))
        Assert.Equal("Ann " & u, got.GuestName)
        Assert.Equal(New DateTime(2026, 6, 1), got.ArrivalDate)
        ' Key plus hotel finds the registration. Passing IsRoomKey True makes the same key match
        ' nothing.
        Assert.Single(dal.RetrieveHotelRegistrations(RoomKey:="KEY" & u, HotelID:=hotel))
        Assert.Empty(dal.RetrieveHotelRegistrations(RoomKey:="KEY" & u, IsRoomKey:=True))

        got.ClaimCheck = "CC" & u.Substring(0, 6)
        got.BagsCount = 3
        got.DepartureDate = New DateTime(2026, 6, 5, 11, 0, 0)
        ' The bell-desk edit stores claim check, bag count and departure, and leaves RoomKey as it
        ' was.
        Assert.True(dal.AddUpdateOrDeleteHotelRegistrationBellDesk(got, Enums.Actions.Edit, errorId))
        Dim bell = Assert.Single(dal.RetrieveHotelRegistrations(reg.RegistrationID))
        Assert.Equal(3, bell.BagsCount)
        Assert.Equal(New DateTime(2026, 6, 5, 11, 0, 0), bell.DepartureDate)
        Assert.Equal("KEY" & u, bell.RoomKey)

        ' The search returns a DataTable and matches the guest name whatever its case ("ann"
        ' against "Ann"). With "I" and "Room" it matches the room number. With "O" it finds
        ' nothing, since RoomStatus is "I".
        Dim found = dal.RetrieveHotelRegistrationsForSearch("ann " & u)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal(reg.RegistrationID, CLng(found.Rows(0)("RegistrationID")))
        Assert.Equal(1, dal.RetrieveHotelRegistrationsForSearch("R" & u.Substring(0, 6), "I", "Room").Rows.Count)
        Assert.Equal(0, dal.RetrieveHotelRegistrationsForSearch("Ann " & u, "O").Rows.Count)

        ' The registration ID is converted to Integer because this method takes one. ID 0 matches
        ' no row, so the call returns False.
        Assert.True(dal.UpdateRoomKeyGarageStatus(CInt(reg.RegistrationID), "IN"))
        Assert.Equal("IN", dal.RetrieveHotelRegistrations(reg.RegistrationID)(0).GarageStatus)
        Assert.False(dal.UpdateRoomKeyGarageStatus(0, "IN"))

        ' A second registration with the same number in the same hotel is refused with ErrorID
        ' 100. A bell-desk call with Nothing returns False instead of throwing.
        Dim twin As New HotelRegistration With {.GuestName = "Bob", .RegistrationNumber = reg.RegistrationNumber, .HotelID = hotel}
        Assert.False(dal.AddUpdateOrDeleteHotelRegistration(twin, Enums.Actions.Add, errorId))
        Assert.Equal(100, errorId)
        Assert.False(dal.AddUpdateOrDeleteHotelRegistrationBellDesk(Nothing, Enums.Actions.Add, errorId))

        Assert.True(dal.AddUpdateOrDeleteHotelRegistration(reg, Enums.Actions.Delete, errorId))
        Assert.Empty(dal.RetrieveHotelRegistrations(reg.RegistrationID))
    End Sub

    <Fact>
    Public Sub PostingAndRegistration_WrittenInACallersTransaction_AreGoneAfterItsRollback()
        Dim u = NewTag()
        Dim dal As New PostingDAL()
        Dim errorId As Integer
        Dim p As New Posting With {.TicketNumber = "TX" & u.Substring(0, 8), .Posted = 0, .PostedBy = "clerk", .PostingAmount = 3D, .PostedMethod = "A"}
        Dim reg As New HotelRegistration With {.GuestName = "Tx " & u, .RegistrationNumber = "TX" & u}
        ' With a connection and transaction passed in, both writes join that transaction and get
        ' their IDs inside it. After the rollback, fresh reads find neither row.
        Using cn As New SqlConnection(ConnectionHelper.DefaultConnectionString)
            cn.Open()
            Using tx = cn.BeginTransaction()
                Assert.True(dal.AddUpdateOrDeletePosting(p, Enums.Actions.Add, errorId, cn, tx))
                Assert.True(dal.AddUpdateOrDeleteHotelRegistration(reg, Enums.Actions.Add, errorId, cn, tx))
                Assert.True(p.PostingID > 0 AndAlso reg.RegistrationID > 0)
                tx.Rollback()
            End Using
        End Using
        Assert.Empty(dal.RetrievePostingsByTicketNumber(p.TicketNumber))
        Assert.Empty(dal.RetrieveHotelRegistrations(reg.RegistrationID))
    End Sub

#End Region

#Region "Rules the jobs rest on"

    <Fact>
    Public Sub AFailingCall_GivesNothingOrFalseWhereTheMethodSwallows_AndThrowsWhereItRethrows()
        Dim discounts As New DiscountsDAL()
        ' These readers catch a connection failure and return Nothing, so callers must check for
        ' Nothing.
        Assert.Null(discounts.RetrieveDiscountCompanies(DeadConnection))
        Assert.Null(discounts.RetrieveDiscounts(ConnectionString:=DeadConnection))
        Assert.Null(discounts.RetrieveTicketDiscounts(1L, DeadConnection))
        Assert.Null(discounts.RetrieveDiscountSold(1, conn_str:=DeadConnection))
        Assert.Null(New RateSwitchRuleDAL().RetrieveRateSwitchRule(ConnectionString:=DeadConnection))
        Assert.Null(New PostingDAL().RetrievePostingsByTicketNumber("T", DeadConnection))
        ' The next number hides the failure: it counts from 0.
        Assert.Equal(1, discounts.GetNextValidationNumber(DeadConnection))

        ' These calls let the exception out instead, so callers must catch: both RatesDAL reads,
        ' IsValidationUsed and GetHotelPostingAmount.
        Assert.ThrowsAny(Of Exception)(Function() New RatesDAL().RetrieveRates(ConnectionString:=DeadConnection))
        Assert.ThrowsAny(Of Exception)(Function() New RatesDAL().RetrieveRates(1, DeadConnection))
        Assert.ThrowsAny(Of Exception)(Function() discounts.IsValidationUsed("1", DeadConnection))
        Assert.ThrowsAny(Of Exception)(Function() New PostingDAL().GetHotelPostingAmount("T", Now, DeadConnection))
    End Sub

    <Fact>
    Public Sub ACallersOpenConnection_IsUsedAndLeftOpen()
        Dim u = NewTag()
        Dim rate = AddRate(NewRate("Conn " & u))
        Using cn As New SqlConnection(ConnectionHelper.DefaultConnectionString)
            cn.Open()
            ' A connection passed as conn is used as it is and left open. After three reads on it,
            ' its state is still Open.
            Assert.Contains(New RatesDAL().RetrieveRates(conn:=cn), Function(r) r.RateID = rate.RateID)
            Assert.Single(New RatesDAL().RetrieveRates(rate.RateID, conn:=cn))
            Assert.NotNull(New DiscountsDAL().RetrieveDiscounts(conn:=cn))
            Assert.Equal(ConnectionState.Open, cn.State)
        End Using
    End Sub

#End Region

End Class
