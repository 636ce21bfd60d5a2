Imports System.IO
Imports ZenlaFen.ALRIRIX.ValetHandler

''' <summary>
''' Group 6, ValetHandler (jobs J6.1-J6.29): each DAL called as a caller would, against the SQL
''' Server stand-in (and, for J6.23, the SMTP server named by SMTPServer/SMTPPort). Values carry a
''' Guid fragment so that reruns on the same database pass.
''' </summary>
Public Class ValetTests

#Region "Helpers"
    ''' <summary>
    ''' Builds an unsaved parker with a vehicle, a driver and two access groups. Every ID is -1, so
    ''' the insert has to assign new keys, and every text value carries the tag so that rows from
    ''' separate runs stay apart. Groups 4 and 7 are given in that order so that J6.9 can check that
    ''' both come back in that order.
    ''' </summary>
    Private Shared Function NewParker(ByVal tag As String) As ContractParker
        Return New ContractParker With {.ContractParkerID = -1, .VehicleID = -1, .DriverID = -1, .TicketNumber = "CP" & tag,
            .ValidThroughDate = New DateTime(2027, 1, 31), .Active = True, .GarageStatus = "OUT",
            .Vehicle = New Vehicle With {.VehicleID = -1, .License = "L" & tag, .LicenseStateAbbrev = "NV", .MakeID = 3},
            .Driver = New Driver With {.DriverID = -1, .LastName = "Ln" & tag, .FirstName = "Fn" & tag, .PlayerCard = "PC" & tag, .VIPNumber = "V" & tag},
            .AccessGroups = New List(Of AccessGroup) From {New AccessGroup With {.AccessGroupID = 4}, New AccessGroup With {.AccessGroupID = 7}}}
    End Function

    ''' <summary>
    ''' Inserts through the DAL, fails the test if the insert reports False, and returns the same
    ''' object. Later tests read ContractParkerID, VehicleID and DriverID from it, and J6.9 shows
    ''' that the insert writes the new keys back onto it.
    ''' </summary>
    Private Shared Function AddParker(ByVal tag As String) As ContractParker
        Dim cp = NewParker(tag)
        Assert.True(New ContractParkerDAL().AddUpdateOrDeleteContractParker(cp, Enums.Actions.Insert, "tester", 0))
        Return cp
    End Function

    ''' <summary>
    ''' Searches parkers by license and status only: page 1, ten rows, no sort, and every other
    ''' filter empty. In the tests, status "1" finds active parkers, "0" inactive ones and ""
    ''' either. The table comes back as Nothing, not empty, when nothing matches, so callers test
    ''' with Assert.Null.
    ''' </summary>
    Private Shared Function SearchByLicense(ByVal license As String, ByVal status As String) As DataTable
        Dim rc As Integer = -5, dt As DataTable = Nothing
        Assert.True(New ContractParkerDAL().RetrieveContractParkers("", "", license, "", "", "", status, 1, 10, "", "", rc, dt))
        Return dt
    End Function

    ''' <summary>
    ''' Lists the alerts of one module and picks one by name. SingleOrDefault gives Nothing when
    ''' none matches and throws when two share the name, which is why every alert name carries a
    ''' tag.
    ''' </summary>
    Private Shared Function AlertByName(ByVal moduleId As String, ByVal name As String) As Alert
        Return New AlertsDAL().RetreiveAlerts(moduleId).SingleOrDefault(Function(a) a.AlertName = name)
    End Function
#End Region

#Region "J6.1-J6.2 Access time zones and their ranges"
    <Fact>
    Public Sub J6_1_AccessTimeZones_AddUpdateDelete_SeenInRetrieve()
        Dim dal As New AccessTimeZonesDAL(), tag = NewTag(8)
        Dim z As New AccessTimeZone With {.AccessTimeZoneName = "Night " & tag, .TimeStart = "22:00", .TimeEnd = "06:00", .TimeEndNextDay = True}
        ' The integer action codes used across these DALs are 1 to insert, 2 to update and 3 to
        ' delete. The insert writes the new AccessTimeZoneID back onto z, which the later calls
        ' need.
        Assert.True(dal.AddUpdateOrDeleteAccessTimeZones(z, 1))
        Assert.True(z.AccessTimeZoneID > 0)
        Assert.Contains(dal.RetreiveAccessTimeZones(), Function(x) x.AccessTimeZoneID = z.AccessTimeZoneID)   ' -1: no filter
        ' Passing an ID narrows the list to that zone, so Single also proves that exactly one row
        ' matches.
        Dim got = dal.RetreiveAccessTimeZones(z.AccessTimeZoneID).Single()
        Assert.Equal("Night " & tag, got.AccessTimeZoneName)
        Assert.True(got.TimeEndNextDay)

        z.TimeEnd = "07:30"
        ' Same object, action 2: only TimeEnd changed, and the next line checks that the change
        ' was stored.
        Assert.True(dal.AddUpdateOrDeleteAccessTimeZones(z, 2))
        Assert.Equal("07:30", dal.RetreiveAccessTimeZones(z.AccessTimeZoneID).Single().TimeEnd)
        ' After the delete, a lookup by the old ID gives an empty list. The last update, on a row
        ' that is gone, then affects nothing.
        Assert.True(dal.AddUpdateOrDeleteAccessTimeZones(z, 3))
        Assert.Empty(dal.RetreiveAccessTimeZones(z.AccessTimeZoneID))
        ' a write that touches no row (ErrorNumber 0, RowCount 0) gives False
        Assert.False(dal.AddUpdateOrDeleteAccessTimeZones(z, 2))
    End Sub

    <Fact>
    Public Sub J6_2_AccessTimeZoneRanges_ListedByZoneInSequence_UpdatedAndDeleted()
        Dim dal As New AccessTimeZonesDAL()
        Dim z As New AccessTimeZone With {.AccessTimeZoneName = "Week " & NewTag(8), .TimeStart = "08:00", .TimeEnd = "18:00"}
        Dim other As New AccessTimeZone With {.AccessTimeZoneName = "Other " & NewTag(8), .TimeStart = "00:00", .TimeEnd = "23:59"}
        ' And, not AndAlso, so both inserts run even when the first fails. Both IDs are needed
        ' below.
        Assert.True(dal.AddUpdateOrDeleteAccessTimeZones(z, 1) And dal.AddUpdateOrDeleteAccessTimeZones(other, 1))
        Dim r2 As New AccessTimeZoneRange With {.AccessTimeZoneID = z.AccessTimeZoneID, .StartDayOfWeek = "Sat", .StartTimeOfDay = "09:00", .EndDayOfWeek = "Sun", .EndTimeOfDay = "17:00", .SequenceNumber = 2}
        Dim r1 As New AccessTimeZoneRange With {.AccessTimeZoneID = z.AccessTimeZoneID, .StartDayOfWeek = "Mon", .StartTimeOfDay = "08:00", .EndDayOfWeek = "Fri", .EndTimeOfDay = "18:00", .SequenceNumber = 1}
        ' r2 is inserted before r1, so r1 gets the higher ID. The ordered check below can then
        ' pass only if ranges are listed by SequenceNumber and not by ID.
        Assert.True(dal.AddUpdateOrDeleteAccessTimeZoneRanges(r2, 1, "tester"))
        Assert.True(dal.AddUpdateOrDeleteAccessTimeZoneRanges(r1, 1, "tester"))
        ' A range on the other zone, so that the listing by zone is shown to leave it out.
        Assert.True(dal.AddUpdateOrDeleteAccessTimeZoneRanges(New AccessTimeZoneRange With {.AccessTimeZoneID = other.AccessTimeZoneID, .SequenceNumber = 1}, 1, "tester"))
        Assert.True(r1.AccessTimeZoneRangeID > 0 AndAlso r2.AccessTimeZoneRangeID > 0)

        Dim list = dal.RetrieveAccessTimeZoneRanges(z.AccessTimeZoneID)
        Assert.Equal({r1.AccessTimeZoneRangeID, r2.AccessTimeZoneRangeID}, list.Select(Function(x) x.AccessTimeZoneRangeID).ToArray())

        r2.EndTimeOfDay = "20:00"
        Assert.True(dal.AddUpdateOrDeleteAccessTimeZoneRanges(r2, 2, "tester"))
        ' Deleting r1 leaves only r2, so Single below also proves that the delete removed exactly
        ' one range.
        Assert.True(dal.AddUpdateOrDeleteAccessTimeZoneRanges(r1, 3, "tester"))
        Assert.Equal("20:00", dal.RetrieveAccessTimeZoneRanges(z.AccessTimeZoneID).Single().EndTimeOfDay)
    End Sub
#End Region

#Region "J6.3-J6.6 Alerts"
    <Fact>
    Public Sub J6_3_Alerts_AddUpdateDelete_SeenInRetrieve()
        Dim dal As New AlertsDAL(), moduleId = "M" & NewTag(8), name = "Alert " & NewTag(8)
        Dim a As New Alert With {.AlertName = name, .AlertDescription = "d", .ValueToCompare = "5", .Operator = ">", .CurrentValue = 2.5D,
            .IsByEmail = True, .IsActive = True, .MinutesToNextAlert = 15, .ModuleId = moduleId, .ApplicationID = 2, .TemplateID = 3,
            .AlertTypeID = 1, .HoursToCheck = 4, .HoursOrDays = "H"}
        Assert.True(dal.AddOrDeleteAlert(a, 1, "tester"))
        Dim got = AlertByName(moduleId, name)
        Assert.Equal(5D, CDec(got.ValueToCompare))
        Assert.Equal(4, got.HoursToCheck)

        got.AlertDescription = "changed"
        got.NextSendDatetime = New DateTime(2030, 1, 2, 3, 4, 0)
        got.LastSendDatetime = New DateTime(2030, 1, 1)
        ' The fourth argument True is passed on this update, and the next-send time set above is
        ' then checked to come back unchanged.
        Assert.True(dal.AddOrDeleteAlert(got, 2, "tester", True))
        ' An empty module ID together with an alert ID selects that one alert.
        Dim again = dal.RetreiveAlerts("", got.AlertID).Single()
        Assert.Equal("changed", again.AlertDescription)
        Assert.Equal(New DateTime(2030, 1, 2, 3, 4, 0), again.NextSendDatetime)

        ' After the delete, the module, whose ID is unique to this run, has no alerts left.
        Assert.True(dal.AddOrDeleteAlert(again, 3, "tester"))
        Assert.Empty(dal.RetreiveAlerts(moduleId))
    End Sub

    <Fact>
    Public Sub J6_4_AlertRecipient_Link_MakesTheAlertsLogVisibleToTheRecipient_UntilUnlinked()
        Dim dal As New AlertsDAL(), moduleId = "M" & NewTag(8), name = "Alert " & NewTag(8), text = "Sent " & NewTag(8)
        Assert.True(dal.AddOrDeleteAlert(New Alert With {.AlertName = name, .ModuleId = moduleId, .ValueToCompare = "1", .IsActive = True}, 1, "tester"))
        Dim alertId = AlertByName(moduleId, name).AlertID
        ' The recipient row is written directly with SQL. The values after the statement fill @p0
        ' and @p1 in order, and the generated RecipientId comes back as the only cell.
        Dim rid = CInt(Table("INSERT INTO syst.Recipients (FullName, EmailAddress) VALUES (@p0, @p1) RETURNING RecipientId", "R " & text, "r@valet.example").Rows(0)(0))
        ' The log entry exists before the recipient is linked. Whether it is visible to the
        ' recipient therefore depends only on the link made and removed below.
        Assert.True(dal.AddOrDeleteAlertLogEntry(New AlertLogEntry With {.AlertId = alertId, .RegisteredValue = "1", .SendDateTime = Now, .SendText = text}, 1))

        ' Linked (action 1): the recipient filter now reaches this alert's log entries.
        Assert.True(dal.AddOrDeleteAlertRecipient(alertId, rid, 1, "tester"))
        Assert.Contains(dal.RetrieveAlertLogs(RecipientID:=rid), Function(l) l.SendText = text)
        ' Action 3 removes the link, and the same entry drops out of the recipient's log.
        Assert.True(dal.AddOrDeleteAlertRecipient(alertId, rid, 3, "tester"))
        Assert.DoesNotContain(dal.RetrieveAlertLogs(RecipientID:=rid), Function(l) l.SendText = text)
    End Sub

    <Fact>
    Public Sub J6_5_AlertLog_AddUpdateDelete_AndTheOnScreenFilter()
        Dim dal As New AlertsDAL(), text = "Log " & NewTag(8)
        ' AlertId is fixed at 1. Only the unique SendText is used to find the entry again.
        Dim e As New AlertLogEntry With {.AlertId = 1, .ByEmail = True, .IsActive = True, .RecipientList = "a@valet.example",
            .RegisteredValue = "12.5", .SendDateTime = New DateTime(2026, 5, 6, 7, 8, 0), .SendText = text}
        Assert.True(dal.AddOrDeleteAlertLogEntry(e, 1))
        Dim got = dal.RetrieveAlertLogs().Single(Function(l) l.SendText = text)
        ' RegisteredValue goes in as text "12.5" and must convert back to 12.5.
        Assert.Equal(12.5D, CDec(got.RegisteredValue))
        ' ByOnScreen was not set on insert, so the on-screen filter must leave this entry out.
        Assert.DoesNotContain(dal.RetrieveAlertLogs(ByOnScreen:=True), Function(l) l.SendText = text)

        got.ByOnScreen = True
        got.SendText = text & " again"
        Assert.True(dal.AddOrDeleteAlertLogEntry(got, 2))
        ' The ID is followed by True. The entry, now flagged on-screen with its new text, must be
        ' found this way.
        Assert.Equal(text & " again", dal.RetrieveAlertLogs(got.AlertLogId, True).Single().SendText)
        Assert.True(dal.AddOrDeleteAlertLogEntry(got, 3))
        Assert.Empty(dal.RetrieveAlertLogs(got.AlertLogId))
    End Sub

    <Fact>
    Public Sub J6_6_AlertMonitor_ListsTheAlertsDue_AndMarksATicketAlertSentOnce()
        Dim dal As New AlertsDAL(), moduleId = "M" & NewTag(8)
        ' Next send an hour ago: due. The alert below is not due until tomorrow. Both are saved
        ' with the fourth argument True, and the monitor then lists the first and not the second.
        Dim due As New Alert With {.AlertName = "Due " & NewTag(8), .ModuleId = moduleId, .ValueToCompare = "1", .IsActive = True,
            .LastSendDatetime = Now.AddHours(-2), .NextSendDatetime = Now.AddHours(-1)}
        Dim later As New Alert With {.AlertName = "Later " & NewTag(8), .ModuleId = moduleId, .ValueToCompare = "1", .IsActive = True,
            .LastSendDatetime = Now, .NextSendDatetime = Now.AddDays(1)}
        Assert.True(dal.AddOrDeleteAlert(due, 1, "tester", True) And dal.AddOrDeleteAlert(later, 1, "tester", True))
        Dim toSend = dal.RetrieveAlertsToBeSend()
        Assert.Contains(toSend, Function(a) a.AlertName = due.AlertName)
        Assert.DoesNotContain(toSend, Function(a) a.AlertName = later.AlertName)

        Dim alertId = AlertByName(moduleId, due.AlertName).AlertID, ticket = "T" & NewTag(8), ptid = NewId()
        ' Marks the ticket, transaction and alert as sent. A second call with the same three
        ' values returns False, so each combination is marked only once.
        Assert.True(dal.UpdateAlertsTicketSend(ticket, ptid, alertId, 1))
        Assert.False(dal.UpdateAlertsTicketSend(ticket, ptid, alertId, 1))   ' already marked: "0"
    End Sub
#End Region

#Region "J6.7-J6.8 Arrival list, audio"
    <Fact>
    Public Sub J6_7_ArrivalList_ClearedThenLoaded_OnTheCallersConnection()
        Dim dal As New ArrivalClientDAL(), res = "RS" & NewTag(8)
        ' The test opens one connection and hands it to every clear and add call, so they all work
        ' on the same connection.
        Using conn = ConnectionHelper.GetConnection()
            conn.Open()
            Assert.True(dal.ClearArrivalListData(conn))
            Assert.True(dal.AddArrivalListData(New ArrivalClient With {.Name = "Smith,John", .Roomnumber = "101", .Arrival = "20260510",
                .Departure = "20260512", .ReservationNumber = res, .Rate = "GRP1", .Vip = "Y"}, conn))
            Assert.True(dal.AddArrivalListData(New ArrivalClient With {.Name = "Doe,", .Roomnumber = "102", .ReservationNumber = res & "b"}, conn))
            ' Rows are read back in ArrivalListID order, so row 0 is the first add.
            Dim rows = Table("SELECT GuestLastName, GuestFirstName, RoomNumber, RegistrationNumber, GroupCode, VIP FROM prk.ArrivalList ORDER BY ArrivalListID")
            Assert.Equal(2, rows.Rows.Count)
            Assert.Equal({"Smith", "John", "101", res, "GRP1", "Y"}, rows.Rows(0).ItemArray.Select(Function(x) CStr(x)).ToArray())
            Assert.Equal("Doe", rows.Rows(1)("GuestLastName"))
            Assert.True(IsDBNull(rows.Rows(1)("GuestFirstName")))   ' nothing after the comma: no @GuestFirstName
            Assert.True(dal.ClearArrivalListData(conn))
            ' A count of 0 after the second clear shows that clear empties the whole list, not
            ' just this run's rows.
            Assert.Equal(0L, CLng(Table("SELECT count(*) FROM prk.ArrivalList").Rows(0)(0)))
        End Using
        ' without a connection of the caller's, ExecuteNonQuery has none: logged and rethrown
        Assert.ThrowsAny(Of Exception)(Function() dal.ClearArrivalListData())
    End Sub

    <Fact>
    Public Sub J6_8_Audio_StoredThenListedByTransaction_AndReadById()
        ' The clip is arbitrary text with a tag. It is stored and read back unchanged.
        Dim dal As New AudioDAL(), ptid = NewId(), clip = "UklGRi" & NewTag(8)
        Assert.True(dal.InsertAudio(New Audio With {.Audio = clip, .ParkingTransID = ptid}))
        Dim list = dal.RetrieveAudioByPTID(ptid)
        Assert.Equal(clip, list.Single().Audio)
        Assert.Equal(clip, dal.RetrieveAudioByAudioID(list(0).AudioID).Audio)
        ' An unknown transaction gives an empty list here, not Nothing.
        Assert.Empty(dal.RetrieveAudioByPTID(NewId()))
    End Sub
#End Region

#Region "J6.9-J6.12 Contract parkers and their payments"
    <Fact>
    Public Sub J6_9_ContractParker_SavedWithVehicleDriverAndGroups_InOneTransaction_ThenLoadedAndFound()
        Dim tag = NewTag(8), cp = AddParker(tag)
        ' All three keys are written back by the single insert, which also saved the vehicle and
        ' the driver.
        Assert.True(cp.ContractParkerID > 0 AndAlso cp.VehicleID > 0 AndAlso cp.DriverID > 0)
        Dim dal As New ContractParkerDAL()
        Dim got = dal.RetrieveContractParker(cp.ContractParkerID)
        Assert.Equal("CP" & tag, got.TicketNumber)
        Assert.Equal(New DateTime(2027, 1, 31), got.ValidThroughDate)
        Assert.Equal("L" & tag, got.Vehicle.License)
        Assert.Equal(cp.VehicleID, got.Driver.VehicleID)   ' the driver saved with the new vehicle's ID
        ' Scalar reads one value. Here it is the UserName column of the new vehicle row.
        Assert.Equal("tester", CStr(Scalar("SELECT UserName FROM val.Vehicles WHERE VehicleID = @p0", cp.VehicleID)))   ' the new vehicle keeps who saved it
        ' The groups come back as 4 then 7, matching the order NewParker gave them.
        Assert.Equal({4, 7}, got.AccessGroups.Select(Function(g) g.AccessGroupID).ToArray())
        ' ID 0 with a ticket number selects the parker by ticket.
        Assert.Equal(cp.ContractParkerID, dal.RetrieveContractParker(0, "CP" & tag).ContractParkerID)   ' by ticket number
        ' ID 0 and an empty ticket with a VIP number selects the parker by VIP.
        Assert.Equal("Fn" & tag, dal.RetrieveContractParker(0, "", "V" & tag).Driver.FirstName)   ' by VIP number
        Dim rc As Integer, byDriver As DataTable = Nothing
        ' Every driver field filled and the status left empty. Exactly one row must match.
        Assert.True(dal.RetrieveContractParkers("Ln" & tag, "Fn" & tag, "", "PC" & tag, "V" & tag, "", "", 1, 10, "", "", rc, byDriver))
        Assert.Equal(cp.ContractParkerID, CInt(byDriver.Rows.Cast(Of DataRow).Single()("ContractParkerID")))

        Dim dt = SearchByLicense("L" & tag, "1")
        Assert.Equal(cp.ContractParkerID, CInt(dt.Rows.Cast(Of DataRow).Single()("ContractParkerID")))
        ' The parker is active, so the inactive filter "0" finds nothing and the table is Nothing.
        Assert.Null(SearchByLicense("L" & tag, "0"))

        got.GarageStatus = "IN"
        got.Vehicle.Notes = "dented"
        ' An Edit saves the vehicle's notes and the parker's garage status in one call. Both are
        ' read back below.
        Assert.True(dal.AddUpdateOrDeleteContractParker(got, Enums.Actions.Edit, "tester", 0))
        Dim edited = dal.RetrieveContractParker(cp.ContractParkerID)
        Assert.Equal("IN", edited.GarageStatus)
        Assert.Equal("dented", edited.Vehicle.Notes)
    End Sub

    <Fact>
    Public Sub ContractParker_DeleteUndeleteInactivate_ByIdOrTicketRange()
        Dim dal As New ContractParkerDAL(), tag = NewTag(8), a = AddParker(tag & "a"), b = AddParker(tag & "b")
        ' After Delete the parker is gone from searches even with status "", yet the next line
        ' still loads it by ID. The row is kept and hidden, and Undelete brings it back into
        ' searches.
        Assert.True(dal.AddUpdateOrDeleteContractParker(a, Enums.Actions.Delete, "tester", 0))
        Assert.Null(SearchByLicense("L" & tag & "a", ""))
        Assert.NotNull(dal.RetrieveContractParker(a.ContractParkerID))
        Assert.True(dal.AddUpdateOrDeleteContractParker(a, Enums.Actions.Undelete, "tester", 0))
        Assert.NotNull(SearchByLicense("L" & tag & "a", ""))
        ' with Start and End, every parker whose ticket lies in the range
        Assert.True(dal.AddUpdateOrDeleteContractParker(New ContractParker, Enums.Actions.Inactivate, "tester", 0, "CP" & tag & "a", "CP" & tag & "b"))
        ' The licenses are "L"&tag&"a" and "L"&tag&"b", and searching "L"&tag finds both. The
        ' license search therefore matches on part of the value. After Inactivate, none is active
        ' and both are inactive.
        Assert.Null(SearchByLicense("L" & tag, "1"))
        Assert.Equal(2, SearchByLicense("L" & tag, "0").Rows.Count)
    End Sub

    <Fact>
    Public Sub ContractParker_TicketAlreadyHeld_GivesErrorId100_AndRollsBackTheVehicleAndDriver()
        Dim tag = NewTag(8), first = AddParker(tag)
        ' Same ticket number as the parker already saved, with a different license so that the
        ' vehicle it would add can be counted afterwards.
        Dim dup = NewParker(tag)
        dup.Vehicle.License = "X" & tag
        Dim errorId As Integer, message As String = ""
        ' errorId and message are filled by the call. The empty strings are the ticket range,
        ' which is not used for Insert.
        Assert.False(New ContractParkerDAL().AddUpdateOrDeleteContractParker(dup, Enums.Actions.Insert, "tester", errorId, "", "", message))
        Assert.Equal(100, errorId)
        Assert.Equal("Registration ContractParker Falied", message)
        ' No vehicle with the duplicate's license remains, so the vehicle written before the
        ' ticket check was undone with the rest.
        Assert.Equal(0L, CLng(Table("SELECT count(*) FROM val.Vehicles WHERE License = @p0", "X" & tag).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub J6_10_ExistsContractParkers_FlagsAnotherParkerWithTheSameKey_NotTheParkerItself()
        Dim tag = NewTag(8), cp = AddParker(tag), dal As New ContractParkerDAL(), copy As New ContractParkerPaymentsDAL()
        ' The arguments are the parker to leave out, an unused text, ticket, vehicle ID, license
        ' and state. Leaving out the parker itself gives False. Passing 0 in its place gives True
        ' for the same ticket.
        Assert.False(dal.ExistsContractParkers(cp.ContractParkerID, "", "CP" & tag, 0, "", ""))
        Assert.True(dal.ExistsContractParkers(0, "", "CP" & tag, 0, "", ""))
        ' The license alone is not enough: it matches only together with its state, NV here, and
        ' CA gives False.
        Assert.True(dal.ExistsContractParkers(0, "", "", 0, "L" & tag, "NV"))
        Assert.False(dal.ExistsContractParkers(0, "", "", 0, "L" & tag, "CA"))
        Assert.True(dal.ExistsContractParkers(0, "", "", CInt(cp.VehicleID), "", ""))
        Assert.False(dal.ExistsContractParkers(0, "", "CP" & NewTag(8), 0, "", ""))
        ' The payments DAL has the same check and gives the same answers for the same inputs.
        Assert.True(copy.ExistsContractParkers(0, "", "CP" & tag, 0, "", ""))
        Assert.False(copy.ExistsContractParkers(cp.ContractParkerID, "", "CP" & tag, 0, "", ""))
    End Sub

    <Fact>
    Public Sub J6_11_ContractParkerGarageStatus_SetThenReset()
        Dim cp = AddParker(NewTag(8)), dal As New ContractParkerDAL()
        Assert.True(dal.UpdateContractParkerGarageStatus(cp.ContractParkerID, "IN"))
        Assert.Equal("IN", dal.RetrieveContractParker(cp.ContractParkerID).GarageStatus)
        ' After the reset, the garage status loads as Nothing, not as an empty string.
        Assert.True(dal.ResetContractParkerGarageStatus(cp.ContractParkerID))
        Assert.Null(dal.RetrieveContractParker(cp.ContractParkerID).GarageStatus)
        Assert.False(dal.UpdateContractParkerGarageStatus(NewId(), "IN"))   ' RowCount 0
    End Sub

    <Fact>
    Public Sub J6_12_ContractParkerPayments_AddMovesValidThrough_UpdateDelete()
        Dim cp = AddParker(NewTag(8)), dal As New ContractParkerPaymentsDAL(), errorId As Integer
        Dim p As New ContractParkerPayments With {.ContractParkerID = cp.ContractParkerID, .PaidDateTime = New DateTime(2026, 6, 1, 9, 30, 0),
            .NewValidThroughDate = New DateTime(2027, 6, 30), .SubTotal = 100.5D, .Taxes = 8.04D, .Comments = "June"}
        Assert.True(dal.AddUpdateOrDeleteContractParkerPayments(p, Enums.Actions.Add, "tester", errorId))
        Assert.True(p.ContractParkerPaymentID > 0)
        ' Returns one payment object for the parker, not a list, and Nothing once the payment is
        ' deleted.
        Dim got = dal.RetrieveContractParkerPayments(cp.ContractParkerID)
        Assert.Equal(100.5D, got.SubTotal)
        Assert.Equal("June", got.Comments)
        Assert.Equal(New DateTime(2027, 6, 30), New ContractParkerDAL().RetrieveContractParker(cp.ContractParkerID).ValidThroughDate)

        p.Comments = "June, card"
        Assert.True(dal.AddUpdateOrDeleteContractParkerPayments(p, Enums.Actions.Edit, "tester", errorId))
        Assert.Equal("June, card", dal.RetrieveContractParkerPayments(cp.ContractParkerID).Comments)
        Assert.True(dal.AddUpdateOrDeleteContractParkerPayments(p, Enums.Actions.Delete, "tester", errorId))
        Assert.Null(dal.RetrieveContractParkerPayments(cp.ContractParkerID))

        ' A parker ID that no parker has. The add fails with errorId 100.
        Dim orphan As New ContractParkerPayments With {.ContractParkerID = NewId(), .SubTotal = 1D}
        Assert.False(dal.AddUpdateOrDeleteContractParkerPayments(orphan, Enums.Actions.Add, "tester", errorId))
        Assert.Equal(100, errorId)
    End Sub
#End Region

#Region "J6.13-J6.15, J6.17, J6.19 Garage entry/exit, gate vends, photos"
    Private Shared Function SeedEmployee(ByVal tag As String) As Integer
        Dim id = NewId()
        Table("INSERT INTO prk.Employees (EmployeeID, FirstName, LastName, EmployeeNumber) VALUES (@p0, @p1, 'Valet', @p2)", id, "Ann" & tag, "E" & tag)
        Return id
    End Function

    <Fact>
    Public Sub J6_13_StaffGarageEntryExit_Recorded_Listed_AndInsideTracked_InBothCopies()
        Dim tag = NewTag(8), emp = SeedEmployee(tag), ptid = NewId(), dal As New GarageEntryExitDAL(), copy As New GateVendDAL()
        ' Before any row, the employee is not inside.
        Assert.False(dal.IsEmployeeInGarage(emp))
        Assert.True(dal.AddGarageEntryExit(New GarageEntryExit With {.EmployeeID = emp, .Direction = "IN", .AreaID = 2, .ParkingTransID = ptid}))
        ' An IN row puts the employee inside for both DALs, and the later OUT row takes them out
        ' again. Both read the same rows.
        Assert.True(dal.IsEmployeeInGarage(emp) And copy.IsEmployeeInGarage(emp))
        Assert.True(dal.AddGarageEntryExit(New GarageEntryExit With {.EmployeeID = emp, .Direction = "OUT", .ParkingTransID = ptid}))
        Assert.False(copy.IsEmployeeInGarage(emp))

        Dim rc As Integer, dt As DataTable = Nothing
        ' "ann" in lower case still finds "Ann" & tag, so the name filter ignores case. A range
        ' from today to today covers both rows just written.
        Assert.True(dal.RetrieveGarageEntryExit("ann" & tag, "E" & tag, "", Today.ToString("yyyy-MM-dd"), Today.ToString("yyyy-MM-dd"), 1, 10, "", "", rc, dt))
        Assert.Equal(2, rc)
        Assert.Equal({"IN", "OUT"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Direction"))).ToArray())
        ' The direction filter "OUT" with no dates leaves one row of this employee.
        Assert.True(copy.RetrieveGarageEntryExit("", "E" & tag, "OUT", "", "", 1, 10, "", "", rc, dt))
        Assert.Equal(1, rc)
        Assert.Equal("Ann" & tag & " Valet", dt.Rows(0)("EmployeeName"))
        ' A date range with no rows gives a Nothing table, not an empty one.
        Assert.True(dal.RetrieveGarageEntryExit("", "E" & tag, "", "2001-01-01", "2001-01-02", 1, 10, "", "", rc, dt))
        Assert.Null(dt)
        ' a direction the procedure refuses comes back as an error row
        Assert.False(dal.AddGarageEntryExit(New GarageEntryExit With {.EmployeeID = emp, .Direction = "UP"}))
    End Sub

    <Fact>
    Public Sub Paging_CountComesOnlyWithPageOne_LaterPagesKeepTheCallersCount_AndSortFieldsApply()
        Dim tag = NewTag(8), emp = SeedEmployee(tag), dal As New GarageEntryExitDAL()
        ' Three rows, IN, OUT, IN, for one employee, so sorting and paging can be traced.
        For Each d In {"IN", "OUT", "IN"}
            Assert.True(dal.AddGarageEntryExit(New GarageEntryExit With {.EmployeeID = emp, .Direction = d}))
        Next
        Dim rc As Integer, dt As DataTable = Nothing
        ' Sorted by Direction descending, the rows are OUT, IN, IN. Page 1 with size 2 gives OUT,
        ' IN, and the count is 3.
        Assert.True(dal.RetrieveGarageEntryExit("", "E" & tag, "", "", "", 1, 2, "Direction", "DESC", rc, dt))
        Assert.Equal(3, rc)
        Assert.Equal({"OUT", "IN"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Direction"))).ToArray())
        rc = 99
        ' Page 2 holds the last IN only. The count is set only on page one, so the 99 put in rc
        ' before the call is still there.
        Assert.True(dal.RetrieveGarageEntryExit("", "E" & tag, "", "", "", 2, 2, "Direction", "DESC", rc, dt))
        Assert.Equal(99, rc)
        Assert.Equal(1, dt.Rows.Count)
        Assert.True(dal.RetrieveGarageEntryExit("", "E" & tag, "", "", "", 1, -1, "", "", rc, dt))   ' -1: no page size
        Assert.Equal(3, dt.Rows.Count)
    End Sub

    <Fact>
    Public Sub J6_14_GateVends_Recorded_LastOneOfAParkerRead_AndVendTypesListed()
        Dim dal As New GateVendDAL(), cpid = NewId(), typeDesc = "Type " & NewTag(8)
        ' The vend type is written straight to its table, and its new ID is returned by the
        ' insert.
        Dim typeId = CInt(Table("INSERT INTO prk.GateVendTypes (GateVendTypeDesc) VALUES (@p0) RETURNING GateVendTypeID", typeDesc).Rows(0)(0))
        Assert.Contains(dal.RetrieveGateVendTypes(), Function(t) t.GateVendTypeID = typeId AndAlso t.GateVendTypeDesc = typeDesc)
        Assert.True(dal.AddGateVend(New GateVend With {.EmployeeID = 5, .DeviceID = 9, .ReasonID = 1, .TypeID = typeId, .ContractParkerID = cpid, .IsGateOpen = True, .CustomerName = "First"}))
        ' The second vend has no DeviceID and IsGateOpen is not set. It is the one read back as
        ' the last vend of this parker.
        Assert.True(dal.AddGateVend(New GateVend With {.EmployeeID = 5, .ReasonID = 2, .TypeID = typeId, .ContractParkerID = cpid, .CustomerName = "Second", .Credentials = "card"}))
        Dim last = dal.RetrieveLastContractParkerGateVend(cpid)
        Assert.Equal("Second", last.CustomerName)
        Assert.Equal(typeId, last.TypeID)
        ' A parker with no vends gives Nothing.
        Assert.Null(dal.RetrieveLastContractParkerGateVend(NewId()))
    End Sub

    <Fact>
    Public Sub J6_15_ValetAppPhotos_StoredWithTheirId_ListedByTransaction_ReadById()
        Dim dal As New ImagesDAL(), ptid = NewId()
        ' InsertImage returns the new image ID. id2 > id1 shows that IDs rise in insert order, and
        ' the listing below follows that order.
        Dim id1 = dal.InsertImage(New VehicleImage With {.ImageName = "front.jpg", .ParkingTransID = ptid, .IsMain = True})
        Dim id2 = dal.InsertImage(New VehicleImage With {.ImageName = "rear.jpg", .ParkingTransID = ptid})
        Assert.True(id1 > 0 AndAlso id2 > id1)
        Assert.Equal({"front.jpg", "rear.jpg"}, dal.RetrieveImagesByPTID(ptid).Select(Function(i) i.ImageName).ToArray())
        Assert.Equal("rear.jpg", dal.RetrieveImageByImageID(id2).ImageName)
        Assert.Equal(0, dal.InsertImage(New VehicleImage With {.ParkingTransID = ptid}))   ' nothing stored: 0
    End Sub

    <Fact>
    Public Sub J6_17_ParcsGarageEntryExit_Recorded_AndListedByPropertyDirectionAndDay()
        Dim dal As New ParcsGarageEntryExitDAL(), prop = "Prop " & NewTag(8)
        Assert.True(dal.AddParcsGarageEntryExit(New ParcsGarageEntryExit With {.TicketNumber = "T" & NewTag(8), .Direction = "IN", .MovementDatetime = New DateTime(2026, 5, 5, 10, 0, 0), .PropertyDesc = prop}))
        Assert.True(dal.AddParcsGarageEntryExit(New ParcsGarageEntryExit With {.TicketNumber = "T" & NewTag(8), .Direction = "OUT", .MovementDatetime = New DateTime(2026, 5, 6, 10, 0, 0), .PropertyDesc = prop}))
        Dim rc As Integer, dt As DataTable = Nothing
        ' From and to are both 2026-05-05. The 10:00 row of that day is included and the next
        ' day's row is not.
        Assert.True(dal.RetrieveParcsGarageEntryExit("", prop, "2026-05-05", "2026-05-05", 1, 10, "", "", rc, dt))
        Assert.Equal(1, rc)
        Assert.Equal("IN", dt.Rows(0)("Direction"))
        Assert.True(dal.RetrieveParcsGarageEntryExit("OUT", prop, "", "", 1, 10, "", "", rc, dt))
        ' With no date filter, "OUT" finds only the second row. The column is named
        ' MovementDateTime.
        Assert.Equal(New DateTime(2026, 5, 6, 10, 0, 0), dt.Rows.Cast(Of DataRow).Single()("MovementDateTime"))
    End Sub

    <Fact>
    Public Sub J6_19_GarageEntryExitRows_OfOneParkingTransaction()
        Dim emp = SeedEmployee(NewTag(8)), ptid = NewId(), gee As New GarageEntryExitDAL()
        Assert.True(gee.AddGarageEntryExit(New GarageEntryExit With {.EmployeeID = emp, .Direction = "IN", .ParkingTransID = ptid}))
        Assert.True(gee.AddGarageEntryExit(New GarageEntryExit With {.EmployeeID = emp, .Direction = "OUT", .ParkingTransID = ptid}))
        ' A row of another transaction, which the listing by transaction must leave out.
        Assert.True(gee.AddGarageEntryExit(New GarageEntryExit With {.EmployeeID = emp, .Direction = "IN", .ParkingTransID = NewId()}))
        ' Reads, through a second DAL, the rows written by GarageEntryExitDAL, in the order IN
        ' then OUT.
        Dim list = New ParkingGarageEntryExitDAL().RetrieveParkingGarageEntryExit(ptid)
        Assert.Equal({"IN", "OUT"}, list.Select(Function(x) x.Direction).ToArray())
        Assert.All(list, Sub(x) Assert.Equal(emp, x.EmployeeID))
        ' An unknown transaction gives Nothing, not an empty list.
        Assert.Null(New ParkingGarageEntryExitDAL().RetrieveParkingGarageEntryExit(NewId()))
    End Sub
#End Region

#Region "J6.16 Incident reports"
    <Fact>
    Public Sub J6_16_IncidentReport_SavedWithImages_Committed_LoadedAndFound_ThenDeleted()
        Dim dal As New IncidentReportDAL(), tag = NewTag(8), ptid = NewId(), ticket = "T" & tag, errorId As Integer
        Table("INSERT INTO prk.ParkingTransactions (ParkingTransID, TicketNumber, License) VALUES (@p0, @p1, @p2)", ptid, ticket, "PL" & tag)
        Dim images As New DataTable()
        images.Columns.Add("ImageName", GetType(String))
        images.Columns.Add("ImagePath", GetType(String))
        images.Rows.Add("door.jpg", "/claims/door.jpg")
        ' only the incident date is set: it must be sent although the report date is empty
        Dim r As New IncidentReport With {.IncidentDate = New DateTime(2026, 3, 1), .ParkingTransID = ptid, .CustomerLastName = "Smith" & tag,
            .ClaimsNumber = "C" & tag, .Question1 = "Photos taken?", .Answer1 = True, .WhatHappenedCustomerVersion = "Scratch", .Images = images}
        Assert.True(dal.AddUpdateOrDeleteIncidentReport(r, Enums.Actions.Add, "tester", errorId))
        Assert.True(r.IncidentReportID > 0)

        Dim got = dal.RetrieveIncidentReport(r.IncidentReportID)
        Assert.Equal(New DateTime(2026, 3, 1), got.IncidentDate)
        Assert.Equal("Smith" & tag, got.CustomerLastName)
        Assert.Equal("door.jpg", got.Images.Rows(0)("ImageName"))

        Dim rc As Integer, dt As DataTable = Nothing
        ' A customer filter of "mith" & tag finds "Smith" & tag, so that filter matches part of
        ' the name. The day 2026-03-01 covers the incident date.
        Assert.True(dal.RetrieveIncidentReports("2026-03-01", "2026-03-01", ticket, "", "", "", "", "", "mith" & tag, "", "", "PL" & tag, 1, 10, "", "", rc, dt))
        Assert.Equal(1, rc)
        Assert.Equal(r.IncidentReportID, CInt(dt.Rows(0)("IncidentReportID")))
        ' A from-date one day after the incident gives a Nothing table.
        Assert.True(dal.RetrieveIncidentReports("2026-03-02", "", ticket, "", "", "", "", "", "", "", "", "", 1, 10, "", "", rc, dt))
        Assert.Null(dt)

        got.FollowUpResolution = "Paid"
        ' The report date, empty on the add, is set on the edit and must come back to the minute.
        got.ReportDateTime = New DateTime(2026, 3, 2, 14, 30, 0)
        Assert.True(dal.AddUpdateOrDeleteIncidentReport(got, Enums.Actions.Edit, "tester", errorId))
        Dim edited = dal.RetrieveIncidentReport(r.IncidentReportID)
        Assert.Equal("Paid", edited.FollowUpResolution)
        Assert.Equal(New DateTime(2026, 3, 2, 14, 30, 0), edited.ReportDateTime)
        Assert.True(dal.AddUpdateOrDeleteIncidentReport(got, Enums.Actions.Delete, "tester", errorId))
        Assert.Null(dal.RetrieveIncidentReport(r.IncidentReportID))
    End Sub
#End Region

#Region "J6.18, J6.20-J6.22 Receipts, movements, field log, pagers"
    <Fact>
    Public Sub J6_18_ParkingEmailReceipt_StoredThenRead()
        Dim dal As New ParkingEmailReceiptsDAL(), ptid = NewId(), body = "<p>Receipt " & NewTag(8) & "</p>"
        Assert.True(dal.AddParkingEMailReceipt(ptid, body))
        ' The stored body comes back as the same text. An unknown transaction gives "" instead of
        ' Nothing.
        Assert.Equal(body, dal.RetrievParkingEmailReceiptByParkingTransID(ptid))
        Assert.Equal("", dal.RetrievParkingEmailReceiptByParkingTransID(NewId()))
    End Sub

    <Fact>
    Public Sub J6_20_CarMovements_AddedThenListedByTicketAndByTransaction()
        Dim dal As New ParkingMovementDAL(), ptid = NewId(), ticket = "T" & NewTag(8)
        Table("INSERT INTO prk.ParkingTransactions (ParkingTransID, TicketNumber) VALUES (@p0, @p1)", ptid, ticket)
        Assert.True(dal.AddParkingMovement(New ParkingMovement With {.ParkingTransID = ptid, .ParkedSpace = "A12", .ParkedBy_EmployeeID = 7, .AreaID = 3, .Reason = "VIP row"}, "tester"))
        Assert.True(dal.AddParkingMovement(New ParkingMovement With {.ParkingTransID = ptid, .ParkedSpace = "B01", .AreaID = 4, .Reason = "Re-park"}, "tester"))
        Assert.Equal({"A12", "B01"}, dal.RetrievParkingMovementsByTicketNumber(ticket).Select(Function(m) m.ParkedSpace).ToArray())
        Assert.Equal(7, dal.RetrievParkingMovementsByParkingTransID(ptid)(0).ParkedBy_EmployeeID)
        Assert.Empty(dal.RetrievParkingMovementsByTicketNumber("T" & NewTag(8)))
    End Sub

    <Fact>
    Public Sub J6_21_ParkingFieldChangeLog_Added()
        Dim ptid = NewId()
        ' OldValue and NewValue are given as 1 and 2 and read back as the text "1" and "2". The
        ' UserName column gets the second argument, "tester".
        Assert.True(New ParkingMovementDAL().AddParkingLog(New ParkingLog With {.ParkingTransID = ptid, .FieldChanged = "AreaID", .OldValue = 1, .NewValue = 2, .Reason = "moved"}, "tester"))
        ' The transaction ID is passed as CLng so that the parameter is a 64-bit integer.
        Dim row = Table("SELECT FieldChanged, OldValue, NewValue, Reason, UserName FROM val.ParkingLog WHERE ParkingTransID = @p0", CLng(ptid)).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"AreaID", "1", "2", "moved", "tester"}, row.ItemArray.Select(Function(x) CStr(x)).ToArray())
    End Sub

    <Fact>
    Public Sub J6_22_ParkingPager_AddUpdateDelete_AndADuplicateGivesItsErrorNumber()
        Dim dal As New ParkingPagerDAL(), ptid = NewId(), errorId As Integer
        Dim p As New ParkingPager With {.ParkingTransID = ptid, .RequestDateTime = New DateTime(2026, 7, 1, 12, 0, 0), .PagerNumber = "17"}
        Assert.True(dal.AddUpdateOrDeleteParkingPager(p, Enums.Actions.Add, errorId))
        ' Reads the pager by transaction with a first argument of 1. Single shows that one pager
        ' exists.
        Dim got = dal.RetrieveParkingPager(1, ptid).Single()
        Assert.Equal("17", got.PagerNumber)
        ' No delivery time was given, so it comes back as DateTime.MinValue.
        Assert.Equal(DateTime.MinValue, got.DeliveryDateTime)

        p.DeliveryDateTime = New DateTime(2026, 7, 1, 12, 9, 0)
        Assert.True(dal.AddUpdateOrDeleteParkingPager(p, Enums.Actions.Edit, errorId))
        Assert.Equal(p.DeliveryDateTime, dal.RetrieveParkingPager(1, ptid).Single().DeliveryDateTime)
        ' Adding the same pager again fails. errorId then holds the database's error number, which
        ' the test expects to be 2627.
        Assert.False(dal.AddUpdateOrDeleteParkingPager(p, Enums.Actions.Add, errorId))
        Assert.Equal(2627, errorId)
        Assert.True(dal.AddUpdateOrDeleteParkingPager(p, Enums.Actions.Delete, errorId))
        Assert.Null(dal.RetrieveParkingPager(1, ptid))
    End Sub
#End Region

#Region "J6.23 Player-card usage with its alert e-mail"
    <Fact>
    Public Sub J6_23_PlayerCardUsage_AlertMailedToTheRecipients_OnceTheUsagesReachTheThreshold()
        Dim tag = NewTag(8), card = "PC" & tag, address = "pit-" & tag & "@valet.example", subject = "Card watch " & tag
        Dim rid = CInt(Table("INSERT INTO syst.Recipients (FullName, EmailAddress) VALUES (@p0, @p1) RETURNING RecipientId", "Pit " & tag, address.ToUpper()).Rows(0)(0))
        Dim tid = CInt(Table("INSERT INTO syst.AlertTemplates (TemplateEmail, EmailSubject) VALUES (@p0, @p1) RETURNING TemplateID", "Usages:" & vbCrLf & "#USAGES_INFO#", subject).Rows(0)(0))
        Dim alerts As New AlertsDAL(), name = "Card alert " & tag
        ' Module "PlayerCardUsage", not a tagged one, because the usage calls below act on that
        ' module's alerts. The threshold is 2 usages within 24 hours ("H").
        Assert.True(alerts.AddOrDeleteAlert(New Alert With {.AlertName = name, .ModuleId = "PlayerCardUsage", .IsActive = True, .IsByEmail = True,
            .ValueToCompare = "2", .HoursToCheck = 24, .HoursOrDays = "H", .TemplateID = tid}, 1, "tester"))
        Dim alert = AlertByName("PlayerCardUsage", name)
        Try
            ' Linking the recipient is what makes the mail go to this address.
            Assert.True(alerts.AddOrDeleteAlertRecipient(alert.AlertID, rid, 1, "tester"))
            ' The mail log path comes from the config key SmtpLogForTests, with "" as the default.
            Dim dal As New ParkingPlayerCardUsageDAL(), logPath = ConfigHandler.GetConfigValue("SmtpLogForTests", "")
            ' The first usage is below the threshold of 2, so no mail may follow it. The second
            ' usage, on the next call, reaches 2.
            Assert.True(dal.AddParkingPlayerCardUsageAndRetrieve(New ParkingPlayercardUsage With {.PlayerCard = card, .ParkingTransID = NewId(),
                .ArrivalOrRequest = "Arrival", .ArrivalOrRequestDatetime = "2026-05-05 10:00", .TicketNumber = "T1" & tag}))
            Assert.True(dal.AddParkingPlayerCardUsageAndRetrieve(New ParkingPlayercardUsage With {.PlayerCard = card, .ParkingTransID = NewId(),
                .ArrivalOrRequest = "Request", .ArrivalOrRequestDatetime = "2026-05-05 18:00", .TicketNumber = "T2" & tag}))
            Dim log = ""
            ' Polls the log file up to 50 times at 100 ms, about five seconds, because the mail
            ' can land in the log after the call has returned.
            For i = 1 To 50
                log = If(File.Exists(logPath), File.ReadAllText(logPath), "")
                If log.Contains(subject) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' Cuts the log at the last message header before the first occurrence of the subject,
            ' so the checks below read only this mail.
            Dim message = log.Substring(log.LastIndexOf("---------- MESSAGE FOLLOWS ----------", log.IndexOf(subject)))
            Assert.Contains(" - " & subject, message)
            Assert.Contains(address, message)   ' lower-cased
            Assert.Contains("Playercard Used at: Arrival, 2026-05-05 10:00. TicketNumber : T1" & tag, message)
            Assert.Contains("Playercard Used at: Request, 2026-05-05 18:00. TicketNumber : T2" & tag, message)
            ' Counts occurrences of the subject. Removing every copy shortens the log by count ×
            ' length: with two mails the difference is 2 × subject.Length, giving 2. The test
            ' expects 1.
            Assert.Equal(1, (log.Length - log.Replace(subject, "").Length) \ subject.Length)   ' the first usage sent nothing
        Finally
            ' The alert is deleted in Finally, whether the test passes or fails, so that it does
            ' not fire for card usages in later runs.
            alerts.AddOrDeleteAlert(alert, 3, "tester")
        End Try
    End Sub
#End Region

#Region "J6.24-J6.26 Reservation types and reservations"
    <Fact>
    Public Sub J6_24_ReservationType_FoundByIdPrefixAndServiceVendor()
        ' The prefix is "P" and six tag characters, seven in all. vendor is a fresh ID that only
        ' this type has.
        Dim prefix = "P" & NewTag(8).Substring(0, 6), vendor = NewId(), dal As New ReservationTypeDAL()
        Dim id = CLng(Table("INSERT INTO res.ReservationTypes (ReservationTypeDesc, ReservationPrefix, ServiceVendorID) VALUES ('Airport', @p0, @p1) RETURNING ReservationTypeID", prefix, vendor).Rows(0)(0))
        Assert.Equal(prefix, dal.RetrieveReservationTypeByTypeID(id).ReservationPrefix)
        ' Spaces around the prefix are trimmed before the lookup.
        Assert.Equal(id, dal.RetrieveReservationTypeByPrefix(" " & prefix & " ").ReservationTypeID)
        Assert.Equal(id, dal.RetrieveReservationTypeByServiceVendorID(vendor).ReservationTypeID)
        ' An unknown prefix gives Nothing.
        Assert.Null(dal.RetrieveReservationTypeByPrefix("Q" & NewTag(8)))
        Assert.Null(dal.RetrieveReservationTypeByPrefix(Nothing))   ' Nothing.Trim throws: logged, Nothing
    End Sub

    <Fact>
    Public Sub J6_25_Reservations_CentralAndLocalSaves_LookedUpByIdNumberBarcodeMasterAndLot()
        Dim dal As New ReservationsDAL(), tag = NewTag(8), errorId As Integer, localError As String = ""
        Dim r As New Reservation With {.ReservationNumber = "R" & tag, .ReservationDate = New DateTime(2026, 8, 1), .ReturnDate = New DateTime(2026, 8, 5),
            .CustomerFirstName = "Ada", .CustomerLastName = "King" & tag, .License = "K" & tag.Substring(0, 6), .IsPrePaid = True, .PrePaidAmount = 42.5D,
            .LotID = "LOT" & tag, .BarCode = "B" & tag, .CompanyName = "Acme"}
        ' Create writes ReservationID back onto r, and the lookups below use it.
        Assert.True(dal.AddUpdateOrDeleteReservation(r, Enums.Actions.Create, "tester", errorId))
        Assert.True(r.ReservationID > 0)
        Assert.Equal(42.5D, dal.RetrieveReservations(r.ReservationID).Single().PrePaidAmount)
        ' -1 as the ID means no ID filter, so the lookup is by reservation number alone.
        Assert.Equal(r.ReservationID, dal.RetrieveReservations(-1, "R" & tag).Single().ReservationID)
        Assert.Equal("King" & tag, dal.RetrieveReservationByBarcode("B" & tag).CustomerLastName)
        ' The lot lookup returns a DataSet. Its first table has this run's single reservation.
        Assert.Equal(1, dal.RetrieveReservationsByLotID("LOT" & tag).Tables(0).Rows.Count)

        ' A local reservation tied to the central one through MasterReservationID.
        Dim local As New Reservation With {.ReservationNumber = "LOCAL-" & tag, .CustomerLastName = "Lo" & tag, .MasterReservationID = r.ReservationID, .Status = "Booked"}
        Assert.True(dal.AddUpdateOrDeleteReservationLocal(local, Enums.Actions.Create, "tester", localError))
        ' Looking up by the central reservation's ID returns the local reservation that names it
        ' as master.
        Assert.Equal(local.ReservationID, dal.RetrieveReservation(r.ReservationID).ReservationID)
        local.Status = "Arrived"
        local.ParkingTransID = NewId()
        ' An Edit sets the status and a new transaction ID. The status is read back through the
        ' plain lookup.
        Assert.True(dal.AddUpdateOrDeleteReservationLocal(local, Enums.Actions.Edit, "tester", localError))
        Assert.Equal("Arrived", dal.RetrieveReservations(local.ReservationID).Single().Status)

        ' A second reservation with the same number fails with errorId 100.
        Assert.False(dal.AddUpdateOrDeleteReservation(New Reservation With {.ReservationNumber = "R" & tag}, Enums.Actions.Create, "tester", errorId))
        Assert.Equal(100, errorId)
        Assert.True(dal.AddUpdateOrDeleteReservation(r, Enums.Actions.Delete, "tester", errorId))
        Assert.Empty(dal.RetrieveReservations(r.ReservationID))
    End Sub

    <Fact>
    Public Sub J6_26_ReservationSync_MarksTheReservation()
        Dim dal As New ReservationsDAL(), errorId As Integer
        Dim r As New Reservation With {.ReservationNumber = "S" & NewTag(8), .CustomerLastName = "Sync"}
        Assert.True(dal.AddUpdateOrDeleteReservation(r, Enums.Actions.Create, "tester", errorId))
        ' A newly created reservation is not marked as synced until UpdateReservationsWithSync
        ' runs on it.
        Assert.False(dal.RetrieveReservations(r.ReservationID).Single().IsSynced)
        Assert.True(dal.UpdateReservationsWithSync(r.ReservationID, errorId))
        Assert.True(dal.RetrieveReservations(r.ReservationID).Single().IsSynced)
    End Sub
#End Region

#Region "J6.27-J6.29 Retrieval times, service locations, shared accounts"
    <Fact>
    Public Sub J6_27_RetrievalAndDeliveryAverages_OverTheLastRecords_OverallAndByLocation()
        ' two transactions later than any other, so that they are the last two
        Dim b = CDate(Table("SELECT COALESCE(max(RequestDateTime), localtimestamp) + interval '10 years' FROM prk.ParkingTransactions").Rows(0)(0)), loc = NewId()
        ' @p0 and @p1 are the two transaction IDs and @p2 the shared location. @p3 to @p5 are the
        ' request, retrieval and delivery times of the first row, and @p6 to @p8 those of the
        ' second.
        Table("INSERT INTO prk.ParkingTransactions (ParkingTransID, RequestLocationID, RequestDateTime, RetrievalDateTime, DeliveryDateTime) VALUES " &
            "(@p0, @p2, @p3, @p4, @p5), (@p1, @p2, @p6, @p7, @p8)", CLng(NewId()), CLng(NewId()), loc,
            b, b.AddMinutes(6), b.AddMinutes(8), b.AddSeconds(1), b.AddSeconds(1).AddMinutes(10), b.AddSeconds(1).AddMinutes(13))
        ' With False, the average is from request to retrieval: the first row takes 6 minutes and
        ' the second 10, so (6 + 10) / 2 = 8 over 2 records.
        Dim overall = New RetrievalsDAL().RetrievalDeliveryAverageTime(2, False).Single()
        Assert.Equal(8D, overall.AverageMinutes)
        Assert.Equal(2, overall.NumberOfRecords)
        ' With True, the average is from retrieval to delivery: 8 − 6 = 2 and 13 − 10 = 3, so (2 +
        ' 3) / 2 = 2.5.
        Assert.Equal(2.5D, New RetrievalsDAL().RetrievalDeliveryAverageTime(2, True).Single().AverageMinutes)
        ' Both rows share location loc, so the one group is that location, with the same 2.5.
        Dim byLoc = New RetrievalsLocationDAL().RetrievalDeliveryAverageTimeByLocation(2, True).Single()
        Assert.Equal(loc, byLoc.LocationID)
        Assert.Equal(2.5D, byLoc.AverageMinutes)
        ' Without a count, at least the two rows above are averaged.
        Assert.True(New RetrievalsDAL().RetrieveAverageTime().Single().NumberOfRecords >= 2)
    End Sub

    <Fact>
    Public Sub J6_28_ServiceLocations_Listed()
        Dim desc = "Front door " & NewTag(8)
        Table("INSERT INTO val.ServiceLocations (ServiceLocationDesc) VALUES (@p0)", desc)
        ' The new location is listed with an ID assigned by the database.
        Assert.Contains(New ServiceLocationDAL().RetrieveServiceLocation(), Function(s) s.ServiceLocationDesc = desc AndAlso s.ServiceLocationID > 0)
    End Sub

    <Fact>
    Public Sub J6_29_SharedAccounts_AddUpdateDelete_SeenInRetrieve()
        Dim dal As New SharedAccountDAL(), tag = NewTag(8)
        Dim a As New SharedAccount With {.SharedAccountDesc = "Fleet " & tag, .FirstName = "Fay", .LastName = "Fleet", .City = "Reno", .StateAbbrev = "NV",
            .Email = "fleet@valet.example", .MaximumConcurrentVehiclesOnProperty = 3}
        ' Action 1 inserts and writes SharedAccountID back onto a.
        Assert.True(dal.AddUpdateOrDeleteSharedAccount(a, 1, "tester"))
        Assert.True(a.SharedAccountID > 0)
        Dim got = dal.RetrieveSharedAccounts(a.SharedAccountID).Single()
        Assert.Equal(3, got.MaximumConcurrentVehiclesOnProperty)
        ' Without an ID, every account is listed, this one among them.
        Assert.Contains(dal.RetrieveSharedAccounts(), Function(x) x.SharedAccountDesc = "Fleet " & tag)

        got.SharedAccountDesc = ""   ' left off: the description stays
        got.City = "Sparks"
        ' The city changes while the blank description leaves the stored one in place. Both are
        ' checked below.
        Assert.True(dal.AddUpdateOrDeleteSharedAccount(got, 2, "tester"))
        Dim edited = dal.RetrieveSharedAccounts(a.SharedAccountID).Single()
        Assert.Equal("Sparks", edited.City)
        Assert.Equal("Fleet " & tag, edited.SharedAccountDesc)
        ' After the delete, a lookup by ID gives an empty list.
        Assert.True(dal.AddUpdateOrDeleteSharedAccount(got, 3, "tester"))
        Assert.Empty(dal.RetrieveSharedAccounts(a.SharedAccountID))
    End Sub
#End Region

#Region "Error paths"
    <Fact>
    Public Sub AFailedCall_GivesNothingWhereTheCodeSwallows_AndThrowsWhereItRethrows()
        ' DeadConnection is used as the connection string. The lookup and the vend-type listing
        ' return Nothing, and the insert returns False, instead of throwing.
        Assert.Null(New ContractParkerDAL().RetrieveContractParker(1, ConnectionString:=DeadConnection))
        Assert.Null(New GateVendDAL().RetrieveGateVendTypes(DeadConnection))
        Assert.False(New ContractParkerDAL().AddUpdateOrDeleteContractParker(NewParker(NewTag(8)), Enums.Actions.Insert, "tester", 0, ConnectionString:=DeadConnection))
        ' The time-zone listing lets the exception through instead.
        Assert.ThrowsAny(Of Exception)(Function() New AccessTimeZonesDAL().RetreiveAccessTimeZones(-1, DeadConnection))
    End Sub
#End Region

End Class
