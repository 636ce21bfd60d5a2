Imports System.IO
Imports System.Xml.Serialization
Imports ZenlaFen.ALRIRIX.SystemHandler
Imports AccessLevel = CommonUtilities.Enums.AccessLevel
Imports Actions = CommonUtilities.Enums.Actions

''' <summary>
''' The system jobs (G4: J4.1-J4.35) called as a caller would, against the SQL Server stand-in.
''' Rows no DAL call writes are seeded with SQL text; every test uses values of its own.
''' </summary>
Public Class G4SystemTests

    Private Shared ReadOnly Cs As String = ConnectionHelper.DefaultConnectionString

    ''' <summary>An access list of (key, level) pairs.</summary>
    Private Shared Function Levels(Of K)(ParamArray pairs() As Object) As Dictionary(Of K, AccessLevel)
        ' Builds the access maps that user and profile saves take. Arguments alternate key, then
        ' level, so Levels(Of Long)(appB, AccessLevel.Full) yields the single entry appB → Full.
        ' With no arguments the map is empty, which later tests pass as "none".
        Dim d As New Dictionary(Of K, AccessLevel)
        ' Steps two at a time. An odd argument count leaves the last key without a level, so
        ' pairs(i + 1) runs past the end. A repeated key makes Dictionary.Add throw.
        For i = 0 To pairs.Length - 1 Step 2
            d.Add(CType(pairs(i), K), CType(pairs(i + 1), AccessLevel))
        Next
        Return d
    End Function

    ''' <summary>
    ''' The username, names and e-mail address all derive from the tag. Users built from different
    ''' tags therefore do not collide on the duplicate checks that J4_32 exercises.
    ''' </summary>
    Private Shared Function NewUser(t As String, Optional profileID As Integer = 0) As User
        Return New User With {.Username = "u" & t, .FirstName = "F" & t, .LastName = "L" & t, .PWD = "pw",
                              .EmailAddress = t & "@mail.example", .UserProfileID = profileID, .CreatedBy = "tests"}
    End Function

    ' J4.1 Applications

    <Fact>
    Public Sub J4_01_Applications_AllById_AndThoseAUserMayOpen()
        ' appA gets no grant, so the per-user list can be checked to hold appB alone.
        Dim appA = NewId(), appB = NewId(), t = NewTag()
        Scalar($"INSERT INTO syst.Applications VALUES ({appA}, 'Valet {t}'), ({appB}, 'Cashier {t}')")
        Dim user = NewUser(t)
        ' Action 1 adds the user and writes UserID back onto the object, which the per-user lookup
        ' below needs. In the numeric-action saves of this file, 2 edits and 3 deletes.
        Assert.True(New UserDAL().AddUpdateOrDeleteUser(user, 1, 1, 30,
            AdditionalUserAccessApplications:=Levels(Of Long)(appB, AccessLevel.Full)))
        Dim dal As New ApplicationsDAL()

        ' Filtering by ID still returns a list, hence Single.
        Assert.Equal("Valet " & t, dal.RetrieveApplications(appA).Single().ApplicationName)
        ' Without an argument every application comes back, so the check only looks for this
        ' test's row among others.
        Assert.Contains(dal.RetrieveApplications(), Function(a) a.ApplicationID = appB)
        ' GetUserApplicationList answers only what the user may open: appB through the additional
        ' access map, not appA.
        Dim mine = dal.GetUserApplicationList(user.UserID)
        Assert.Equal({appB}, mine.Select(Function(a) a.ApplicationID).ToArray())
    End Sub

    ' J4.2 Server time

    <Fact>
    Public Sub J4_02_ServerTime_ComesFromTheDatabase_ElseTheLocalClock()
        ' The five-minute window allows for clock difference between the database and the test
        ' host.
        Dim db = New ApplicationsDAL().GetServerDateTime()
        Assert.InRange(db, Now.AddMinutes(-5), Now.AddMinutes(5))
        ' UtilsHandler.Now reads the same database time through its default connection.
        Dim viaUtils = UtilsHandler.Now()
        Assert.InRange(viaUtils, Now.AddMinutes(-5), Now.AddMinutes(5))
        ' A database that cannot be reached: the local clock, and MinValue from UtilsHandler.
        Assert.InRange(New ApplicationsDAL().GetServerDateTime(New SqlConnection(DeadConnection)), Now.AddMinutes(-1), Now.AddMinutes(1))
        ' The two fallbacks differ. The DAL still returns a usable time, while UtilsHandler
        ' returns DateTime.MinValue, so a caller of UtilsHandler.Now can tell a failed read by
        ' that value.
        Assert.Equal(DateTime.MinValue, UtilsHandler.Now(New SqlConnection(DeadConnection)))
    End Sub

    ' J4.3 Automated-report queue, group config, next run

    <Fact>
    Public Sub J4_03_AutomatedReportQueue_AddRetrieveDelete()
        Dim dal As New ApplicationsDAL()
        Dim t = NewTag()
        ' The queue stores items as XML text, so the item is serialized with XmlSerializer first.
        ' The same text is queued again further down.
        Dim xml As New StringWriter()
        Dim item As New AutomatedReportItem With {.Title = "Daily " & t}
        Dim ser As New XmlSerializer(GetType(AutomatedReportItem))
        ser.Serialize(xml, item)

        dal.AddAutomatedReportItem(xml.ToString(), New SqlConnection(Cs))
        ' Pending items come back deserialized into AutomatedReportItem. Filtering by this test's
        ' title ignores items that other tests may have queued.
        Dim found = dal.RetrievePendingAutomatedReportItems(New SqlConnection(Cs)).Single(Function(r) r.Title = "Daily " & t)
        ' ARIID is filled from the stored row's key, so a positive value shows the item made the
        ' round trip through the table.
        Assert.True(found.ARIID > 0)

        ' Delete answers the count of rows removed: 1 for an existing ARIID.
        Assert.Equal(1L, dal.DeleteAutomatedReportItem(found.ARIID, New SqlConnection(Cs)))
        Assert.DoesNotContain(dal.RetrievePendingAutomatedReportItems(New SqlConnection(Cs)), Function(r) r.Title = "Daily " & t)

        dal.AddAutomatedReportItem(xml.ToString(), New SqlConnection(Cs))
        ' DeleteAllAutomatedReportItems returns an untyped count, converted with CLng. At least
        ' the row just queued is removed, more if others are pending.
        Assert.True(CLng(dal.DeleteAllAutomatedReportItems(New SqlConnection(Cs))) >= 1)
        ' After delete-all, nothing is pending for any caller.
        Assert.Empty(dal.RetrievePendingAutomatedReportItems(New SqlConnection(Cs)))

        ' A failed call closes the caller's connection again, so the next call on it still runs: an
        ' insert the procedure refuses, a stored row of another shape, an ARIID beyond 32 bits.
        Dim conn As New SqlConnection(Cs)
        dal.AddAutomatedReportItem("not xml", conn)
        dal.AddAutomatedReportItem("<Other><Title>x</Title></Other>", conn)
        ' The "<Other>" row is stored but does not deserialize as an AutomatedReportItem, so the
        ' pending list skips it and stays empty.
        Assert.Empty(dal.RetrievePendingAutomatedReportItems(conn))
        ' 5000000000 exceeds Int32.MaxValue. The delete takes a Long key and answers 0 when no row
        ' matches.
        Assert.Equal(0L, dal.DeleteAutomatedReportItem(5000000000L, conn))
        ' Worked count: the "not xml" insert was refused and the "<Other>" insert was stored, so
        ' delete-all removes exactly 1 row.
        Assert.Equal(1L, CLng(dal.DeleteAllAutomatedReportItems(conn)))
    End Sub

    <Fact>
    Public Sub J4_03_ReportGroupConfigValue_AndNextRunIsTheDayAfter()
        Dim group = NewId()
        ' Automated-report settings are key/value rows per group. When_Time is the run time and
        ' Format an ordinary setting.
        Scalar($"INSERT INTO rpt.Automated_Reports(GroupID, ConfigKey, ConfigValue) VALUES ({group}, 'When_Time', '07:30'), ({group}, 'Format', 'PDF')")
        Dim dal As New ApplicationsDAL()
        ' ReturnConfigValue takes the group as text and looks up one key of that group.
        Assert.Equal("PDF", dal.ReturnConfigValue(group.ToString(), "Format"))
        ' A key the group lacks yields an empty string, not Nothing.
        Assert.Equal("", dal.ReturnConfigValue(group.ToString(), "Missing"))
        ' A group that is not numeric also yields an empty string, not an exception.
        Assert.Equal("", dal.ReturnConfigValue("not a number", "Format"))

        ' The stored next run is the given moment plus one day at the same time of day, so
        ' 14:30:05 on one day becomes 14:30:05 on the next.
        Assert.True(dal.UpdateNextRunDateTime(group.ToString(), New DateTime(2026, 3, 9, 14, 30, 5)))
        ' GetARITimes returns a DataTable, and Select with a filter expression picks this group's
        ' row.
        Dim row = New ConfigSystemItemsDAL().GetARITimes().Select($"GroupID = {group}").Single()
        Assert.Equal(New DateTime(2026, 3, 10, 14, 30, 5), CDate(row("NextRunDateTime")))
    End Sub

    ' J4.4 Shift start/end time

    <Fact>
    Public Sub J4_04_ShiftStartAndEndTime()
        Dim shift = NewId()
        ' Times are seeded as text, and the getters return them as "HH:mm:ss" strings.
        Scalar($"INSERT INTO prk.Employee_Shifts(ShiftNumber, StartTime, EndTime, Description) VALUES ({shift}, '06:00:00', '14:30:00', 'Day')")
        Dim dal As New ApplicationsDAL()
        Assert.Equal("06:00:00", dal.GetShiftStartTime(shift))
        Assert.Equal("14:30:00", dal.GetShiftEndTime(shift))
        ' A shift number with no row yields an empty string.
        Assert.Equal("", dal.GetShiftEndTime(shift + 1))
    End Sub

    ' J4.5 Cash types

    <Fact>
    Public Sub J4_05_CashTypes()
        Dim id = NewId(), t = NewTag()
        Scalar($"INSERT INTO prk.CashTypes VALUES ({id}, 'Coins {t}')")
        ' Cash types come back as a list of every row; Single picks this test's row by ID.
        Assert.Equal("Coins " & t, New CashTypeDAL().RetrieveCashTypes().Single(Function(c) c.CashTypeID = id).CashTypeDesc)
    End Sub

    ' J4.6 System config

    <Fact>
    Public Sub J4_06_Config_SaveThenReadByKeyPrefixKeysAndDevice()
        Dim dal As New ConfigSystemItemsDAL()
        Dim t = NewTag(), device = NewId()
        ' The padding shows that values are trimmed when read back.
        Dim a As New ConfigSystemItem With {.ConfigKey = "G4" & t & "_A", .ConfigValue = "  one  "}
        Dim b As New ConfigSystemItem With {.ConfigKey = "G4" & t & "_B", .ConfigValue = "two"}
        ' Same key as b but bound to one device. The device row overrides the general row only
        ' when that device is asked for.
        Dim own As New ConfigSystemItem With {.ConfigKey = "G4" & t & "_B", .ConfigValue = "device two", .DeviceID = device}
        Assert.True(dal.AddUpdateConfigSystem(a, Actions.Add, "tests"))
        Assert.True(dal.AddUpdateConfigSystem(b, Actions.Add, "tests"))
        Assert.True(dal.AddUpdateConfigSystem(own, Actions.Add, "tests"))
        ' Add writes ConfigID back. Keys are issued in insert order, so b's ID exceeds a's.
        Assert.True(a.ConfigID > 0 AndAlso b.ConfigID > a.ConfigID)

        Assert.Equal("one", dal.GetConfigByKey(a.ConfigKey).ConfigValue)
        ' A missing key returns an item carrying the default given as the second argument.
        Assert.Equal("fallback", dal.GetConfigByKey("G4" & t & "_none", "fallback").ConfigValue)
        ' Without a device, only the general rows of the prefix come back, with a before b. The
        ' device-bound "device two" is left out.
        Assert.Equal({"one", "two"}, dal.GetConfigByKeyPrefix("G4" & t).Select(Function(c) c.ConfigValue).ToArray())
        ' With the device given, the device row wins over the general row of the same key.
        Assert.Equal("device two", dal.GetConfigByKey(b.ConfigKey, "", device).ConfigValue)
        ' Three rows share the prefix, yet two come back for the device, because the general and
        ' device rows of key _B count once.
        Assert.Equal(2, dal.GetConfigByKeyPrefixDT("G4" & t, device).Rows.Count)
        ' RetrieveConfigSystem for a device includes that device's own rows.
        Assert.Contains(dal.RetrieveConfigSystem(device).Rows.Cast(Of DataRow)(), Function(r) CStr(r("ConfigValue")) = "device two")
        ' The first table of the initial configuration also holds general keys. The Using disposes
        ' the DataSet.
        Using ds = dal.RetrieveInitialConfiguration(device)
            Assert.Contains(ds.Tables(0).Rows.Cast(Of DataRow)(), Function(r) CStr(r("ConfigKey")) = a.ConfigKey)
        End Using
        ' Keys go in as one comma-separated string and come back as a dictionary keyed by
        ' ConfigKey.
        Dim values = dal.GetConfigValuesByKeys(a.ConfigKey & "," & b.ConfigKey)
        Assert.Equal("one", values(a.ConfigKey))
        Assert.Equal("two", values(b.ConfigKey))

        a.ConfigValue = "uno"
        ' Edit updates the row identified by a.ConfigID with the new value.
        Assert.True(dal.AddUpdateConfigSystem(a, Actions.Edit, "tests"))
        ' For AddMultiple only ConfigID and ConfigValue are set. The dictionary keys "a" and "b"
        ' are plain labels.
        Dim many As New Dictionary(Of String, ConfigSystemItem) From {
            {"a", New ConfigSystemItem With {.ConfigID = a.ConfigID, .ConfigValue = "eins"}},
            {"b", New ConfigSystemItem With {.ConfigID = b.ConfigID, .ConfigValue = "zwei"}}}
        Assert.True(dal.AddUpdateConfigSystem(a, Actions.AddMultiple, "tests", many))
        ' b's general value now reads "zwei", so the batch wrote each item by its ConfigID.
        Assert.Equal("zwei", dal.GetConfigByKey(b.ConfigKey).ConfigValue)

        Assert.True(dal.AddUpdateConfigSystem(a, Actions.Remove, "tests"))
        ' After removal the lookup falls back to the default passed in.
        Assert.Equal("gone", dal.GetConfigByKey(a.ConfigKey, "gone").ConfigValue)
        ' Removing a row that is already gone answers False.
        Assert.False(dal.AddUpdateConfigSystem(a, Actions.Remove, "tests"))
    End Sub

    <Fact>
    Public Sub J4_06_Config_ByKeyPrefixOnTheCallersConnection_AndTypeValues()
        Dim dal As New ConfigSystemItemsDAL()
        Dim t = NewTag(), type = NewId()
        Assert.True(dal.AddUpdateConfigSystem(New ConfigSystemItem With {.ConfigKey = "G4" & t, .ConfigValue = "v"}, Actions.Add, "tests"))
        Using conn As New SqlConnection(Cs)
            ' The prefix lookup runs on the caller's SqlConnection, passed by name; the Using
            ' disposes it afterwards.
            Assert.Equal("v", dal.GetConfigByKeyPrefix("G4" & t, conn:=conn).Single().ConfigValue)
        End Using
        ' The same lookup can instead open its own connection from a connection string.
        Assert.Equal("v", dal.GetConfigByKeyPrefix("G4" & t, ConnectionString:=Cs).Single().ConfigValue)

        Scalar($"INSERT INTO syst.ConfigSystemTypeValues(ConfigSystemTypeID, TypeValue, TypeValueDesc) VALUES ({type}, 'Y', 'Yes'), ({type}, 'N', 'No')")
        ' Type values come back in insert order, Y before N, once filtered to this type.
        Assert.Equal({"Y", "N"}, dal.GetConfigSystemTypeValues().Where(Function(v) v.ConfigSystemTypeID = type).Select(Function(v) v.TypeValue).ToArray())
    End Sub

    ' J4.7 Automated-report run times

    <Fact>
    Public Sub J4_07_ARITimes_AreTheWhenTimeRows()
        Dim group = NewId()
        ' Positional insert of group, key, value and next run. The Format row has no next run.
        Scalar($"INSERT INTO rpt.Automated_Reports VALUES ({group}, 'When_Time', '06:15', '2026-05-01 06:15'), ({group}, 'Format', 'PDF', NULL)")
        ' Only When_Time rows are run times, so filtering by group yields one row, not two.
        Dim rows = New ConfigSystemItemsDAL().GetARITimes(New SqlConnection(Cs)).Select($"GroupID = {group}")
        Assert.Equal("06:15", CStr(rows.Single()("ConfigValue")))
    End Sub

    ' J4.8 Country codes

    <Fact>
    Public Sub J4_08_CountryCodes_ListAndByISO()
        Dim dal As New CountryCodeDAL()
        ' Country codes are not seeded. The test relies on the database already holding the USA
        ' and MEX rows.
        Assert.Contains(dal.RetrieveCountryCodes(), Function(c) c.ISO = "USA")
        Assert.Equal("Mexico", dal.RetrieveCountryCode("MEX").CountryName)
        ' An unknown ISO code yields Nothing.
        Assert.Null(dal.RetrieveCountryCode("ZZZ"))
    End Sub

    ' J4.9 Credit-card types

    <Fact>
    Public Sub J4_09_CreditCardTypes_ActiveOnly_AndByBIN()
        ' Rounding down to a multiple of ten gives ten BIN slots. For example, NewId 1234 gives
        ' start 1230, with Visa on 1230–1234 and the inactive type on 1235–1239.
        Dim t = NewTag(), start = NewId() \ 10 * 10
        Scalar($"INSERT INTO prk.CreditCardTypes(CreditCardTypeDesc, BINStart, BINEnd, IsActive) VALUES ('Visa {t}', {start}, {start + 4}, true), ('Old {t}', {start + 5}, {start + 9}, false)")
        Dim dal As New CreditCardTypeDAL()
        ' False lists every type, inactive ones included; True lists active ones only.
        Assert.Contains(dal.RetrieveCreditCardTypes(False), Function(c) c.CreditCardTypeDesc = "Old " & t)
        Assert.DoesNotContain(dal.RetrieveCreditCardTypes(True), Function(c) c.CreditCardTypeDesc = "Old " & t)
        ' A BIN inside a range selects its type, so in the example 1232 falls in 1230–1234.
        Assert.Equal("Visa " & t, dal.RetrieveCreditCardTypeByBIN(start + 2).CreditCardTypeDesc)
        ' The BIN lookup ignores IsActive: 1239 still finds the inactive type. This overload opens
        ' its own connection from Cs.
        Assert.Equal("Old " & t, dal.RetrieveCreditCardTypeByBIN(start + 9, Cs).CreditCardTypeDesc)
        ' A BIN in no range yields Nothing.
        Assert.Null(dal.RetrieveCreditCardTypeByBIN(-5))
    End Sub

    ' J4.10 Default custom providers

    <Fact>
    Public Sub J4_10_DefaultCustomProviders_ReadByPosition()
        Dim t = NewTag()
        ' IsDefault is read from each row, and the returned list holds non-default providers too.
        Scalar($"INSERT INTO syst.CustomProviders(CustomName, IsDefault) VALUES ('Main {t}', true), ('Other {t}', false)")
        Dim list = New CustomProvidersDAL().RetrieveDefaultCustomProviders()
        Assert.True(list.Single(Function(p) p.CustomName = "Main " & t).IsDefault)
        Assert.False(list.Single(Function(p) p.CustomName = "Other " & t).IsDefault)
        ' The connection has no connection string. The DAL gives it one, opens it and leaves it
        ' open, as the state check shows; the Using then disposes it.
        Using conn As New SqlConnection()
            Dim again = New CustomProvidersDAL().RetrieveDefaultCustomProviders(conn)
            Assert.True(again.Single(Function(p) p.CustomName = "Main " & t).CustomProviderID > 0)
            Assert.Equal(ConnectionState.Open, conn.State)
        End Using
    End Sub

    ' J4.11-J4.13 Devices

    <Fact>
    Public Sub J4_11_Devices_AddLookUpUpdateDelete()
        Dim dal As New DeviceDAL()
        ' errorID is passed by reference and receives the database's error code when a save is
        ' refused.
        Dim t = NewTag(), errorID = 0
        ' Every optional field is set, so the read-back can show that each one is stored.
        Dim kiosk As New Device With {.DeviceName = "Kiosk " & t, .MAC = "MAC" & t, .DeviceTypeID = Config.DeviceType.KioskWorkstation,
                                      .IsActive = True, .ActivationCode = "AC", .EntryExit = "Entry", .Major = "1", .Minor = "2",
                                      .MobileGateVend = True, .ProximityID = "P", .BeaconDistance = "3"}
        Assert.True(dal.AddUpdateOrDeleteDevice(kiosk, Actions.Add, "tests", errorID))
        ' Add writes DeviceID back.
        Assert.True(kiosk.DeviceID > 0)

        Dim read = dal.RetrieveDevice(kiosk.DeviceID)
        Assert.Equal("Entry", read.EntryExit)
        Assert.True(read.MobileGateVend)
        ' The MAC lookup takes a comma-separated list and returns the device matching any entry;
        ' "none" matches nothing.
        Assert.Equal(kiosk.DeviceID, dal.RetrieveDeviceByMACAddresses("none," & kiosk.MAC).DeviceID)
        ' -1 leaves the ID unfiltered and lists the devices of the given type.
        Assert.Contains(dal.RetrieveDevices(-1, Config.DeviceType.KioskWorkstation, 1).Rows.Cast(Of DataRow)(), Function(r) CInt(r("DeviceID")) = kiosk.DeviceID)
        ' With 0 as the third argument the call yields Nothing even for an existing ID, so callers
        ' must handle Nothing as well as an empty table.
        Assert.Null(dal.RetrieveDevices(kiosk.DeviceID, , 0))
        Assert.Contains(dal.RetrieveDevicesLanes(), Function(d) d.DeviceID = kiosk.DeviceID)

        kiosk.Notes = "front door"
        ' Edit saves by DeviceID with the notes changed.
        Assert.True(dal.AddUpdateOrDeleteDevice(kiosk, Actions.Edit, "tests", errorID))
        ' This overload reads through its own connection string.
        Assert.Equal("front door", dal.RetrieveDevice(kiosk.DeviceID, Cs).Notes)

        ' A second registration of the MAC: error 100 comes back through ErrorID.
        Dim twin As New Device With {.DeviceName = "Twin", .MAC = kiosk.MAC, .DeviceTypeID = 1}
        Assert.False(dal.AddUpdateOrDeleteDevice(twin, Actions.Add, "tests", errorID))
        Assert.Equal(100, errorID)

        ' DeleteByMAC needs only the MAC set on the device.
        Assert.True(dal.AddUpdateOrDeleteDevice(New Device With {.MAC = kiosk.MAC}, Actions.DeleteByMAC, "tests", errorID))
        ' A deleted device reads back as Nothing.
        Assert.Null(dal.RetrieveDevice(kiosk.DeviceID))
    End Sub

    <Fact>
    Public Sub J4_12_DeviceMACMatchesSessionMAC()
        Dim t = NewTag()
        ' The session row ties a session key to the MAC in upper case.
        Scalar($"INSERT INTO syst.SessionKeys(UserID, ApplicationID, SessionKey, MAC) VALUES ({NewId()}, 1, 'S{t}', 'MAC{t}')")
        Dim dal As New DeviceDAL()
        ' The MAC comparison ignores case, so "mac" plus the tag matches the stored "MAC" plus the
        ' tag.
        Assert.True(dal.DeviceMACMatchesSessionMAC("mac" & t, "S" & t))
        Assert.False(dal.DeviceMACMatchesSessionMAC("OTHER", "S" & t))
        ' An empty session key does not match.
        Assert.False(dal.DeviceMACMatchesSessionMAC("MAC" & t, ""))
    End Sub

    <Fact>
    Public Sub J4_13_SendDeviceNotes_StoresThemAndAnswersTheirID()
        Dim emp = NewId(), dal As New DeviceDAL()
        ' SendDeviceNotes returns the new note's ID untyped, and CInt converts it.
        Dim first = CInt(dal.SendDeviceNotes(emp, "scratch on door"))
        Dim second = CInt(dal.SendDeviceNotes(emp, "low battery"))
        ' Note IDs grow with each insert; the second note is then read back by its ID and
        ' employee.
        Assert.True(second > first)
        Assert.Equal("low battery", CStr(Scalar($"SELECT DeviceNotes FROM syst.DeviceNotes WHERE DeviceNoteID = {second} AND EmployeeID = {emp}")))
    End Sub

    ' J4.14 Log-in/log-out

    <Fact>
    Public Sub J4_14_LogInThenLogOut_OnlyAnOpenLogInCloses()
        Dim dal As New LogInOutDAL()
        ' The user ID is this test's own, so the row read back at the end is this test's only
        ' log-in.
        Dim user = NewId(), login = New DateTime(2026, 2, 3, 8, 0, 0)
        ' Closing before any log-in exists answers False.
        Assert.False(dal.UpdateLILO(user, 4, login, login.AddHours(8)))
        Assert.True(dal.InsertLILO(user, 4, login))
        ' The update closes the open log-in matched by user, application and log-in time.
        Assert.True(dal.UpdateLILO(user, 4, login, login.AddHours(8)))
        ' A second close finds no open log-in, answers False and leaves the first log-out time.
        Assert.False(dal.UpdateLILO(user, 4, login, login.AddHours(9)))
        ' Worked check: a log-in at 08:00 plus eight hours stays at 16:00, not the 17:00 of the
        ' refused close.
        Assert.Equal(login.AddHours(8), CDate(Scalar($"SELECT LogOutDateTime FROM syst.LogInOut WHERE UserID = {user}")))
    End Sub

    ' J4.15 Permission catalogue

    <Fact>
    Public Sub J4_15_Permissions_AddUpdateDelete()
        Dim dal As New PermissionsDAL()
        ' Only the user's CreatedBy is filled; it records who saved.
        Dim app = NewId(), t = NewTag(), who As New User With {.CreatedBy = "tests"}
        ' Parent -1 marks a top-level permission.
        Dim p As New Permission With {.ApplicationID = app, .PermissionName = "Void " & t, .PermissionDesc = "Void tickets", .PermissionParentID = -1}
        ' Action 1 adds and writes PermissionID back; 2 edits and 3 deletes.
        Assert.True(dal.AddUpdateOrDeletePermission(p, who, 1))
        Assert.True(p.PermissionID > 0)
        Assert.Equal("Void " & t, dal.RetrievePermissions(p.PermissionID).Single().PermissionName)
        ' At this point p is the only permission of the new application.
        Assert.Equal({p.PermissionID}, dal.GetPermissionsList(app).Select(Function(x) x.PermissionID).ToArray())

        Dim child As New Permission With {.ApplicationID = app, .PermissionName = "Void own", .PermissionParentID = p.PermissionID}
        Assert.True(dal.AddUpdateOrDeletePermission(child, who, 1))
        ' ID -1 leaves the permission ID unfiltered. Application plus parent ID then returns the
        ' children, here only child.
        Assert.Equal({child.PermissionID}, dal.RetrievePermissions(-1, app, p.PermissionID).Select(Function(x) x.PermissionID).ToArray())

        p.PermissionName = "Cancel " & t
        Assert.True(dal.AddUpdateOrDeletePermission(p, who, 2))
        Assert.Equal("Cancel " & t, dal.RetrievePermissions(p.PermissionID).Single().PermissionName)
        Assert.True(dal.AddUpdateOrDeletePermission(p, who, 3))
        ' After deletion the ID lookup is empty.
        Assert.Empty(dal.RetrievePermissions(p.PermissionID))
    End Sub

    ' J4.16 Profile access bundle

    <Fact>
    Public Sub J4_16_ProfileBundle_AllSets_OrDiscountsAndReasonsForAClient()
        Dim perm As New Permission With {.ApplicationID = NewId(), .PermissionName = "P", .PermissionParentID = -1}
        Assert.True(New PermissionsDAL().AddUpdateOrDeletePermission(perm, New User With {.CreatedBy = "t"}, 1))
        Dim t = NewTag(), dd As New RatesHandler.DiscountsDAL()
        ' The insert returns the new key through RETURNING, with the name passed as a parameter.
        Dim report = CInt(Scalar("INSERT INTO rpt.Reports (ReportName) VALUES (@p0) RETURNING ReportID", "Report " & t))
        Dim rate = CInt(Scalar("INSERT INTO prk.Rates (RateDesc) VALUES (@p0) RETURNING RateID", "Rate " & t))
        Dim d1 As New Discount With {.DiscountDesc = "D1 " & t}, d2 As New Discount With {.DiscountDesc = "D2 " & t}
        Dim reason As New DiscountReason With {.DiscountReasonDesc = "Reason " & t}
        ' And, not AndAlso, so both discounts are added even if the first add fails.
        Assert.True(dd.AddUpdateOrDeleteDiscounts(d1, Actions.Add, "tests") And dd.AddUpdateOrDeleteDiscounts(d2, Actions.Add, "tests"))
        Assert.True(dd.AddUpdateOrDeleteDiscountReason(reason, Actions.Add, "tests"))
        Dim profile As New UserProfile With {.UserProfileDesc = "Bundle " & t}
        ' The map order is permissions, reports, discounts and rates, then action 1 and the user,
        ' then discount reasons. Each map is keyed by that set's ID.
        Assert.True(New UserProfileDAL().AddUpdateOrDeleteUserProfile(profile,
            Levels(Of Integer)(perm.PermissionID, AccessLevel.Full),
            Levels(Of Integer)(report, AccessLevel.Read),
            Levels(Of Integer)(d1.DiscountID, AccessLevel.Full, d2.DiscountID, AccessLevel.Read),
            Levels(Of Integer)(rate, AccessLevel.Full), 1, "tests",
            Levels(Of Integer)(reason.DiscountReasonID, AccessLevel.Full)))
        Dim dal As New PermissionsDAL()

        ' These lists are by-reference outputs that the call fills.
        Dim permissions As List(Of Permission) = Nothing, reports As List(Of Report) = Nothing
        Dim discounts As List(Of Discount) = Nothing, rates As List(Of Rate) = Nothing, reasons As List(Of DiscountReason) = Nothing
        ' An empty client string fills all five sets.
        Assert.True(dal.RetrievePermissionAndReportsByUserProfile(profile.UserProfileID, permissions, reports, discounts, rates, "", reasons))
        Assert.Equal(perm.PermissionID, permissions.Single().PermissionID)
        Assert.Equal("Report " & t, reports.Single().ReportName)
        ' Both discounts come back in insert order, whether granted Full or Read.
        Assert.Equal({"D1 " & t, "D2 " & t}, discounts.Select(Function(d) d.DiscountDesc).ToArray())
        Assert.Equal("Rate " & t, rates.Single().RateDesc)
        Assert.Equal("Reason " & t, reasons.Single().DiscountReasonDesc)
        ' The list form returns just the profile's permissions.
        Assert.Equal(perm.PermissionID, dal.RetrievePermissionByUserProfile(profile.UserProfileID).Single().PermissionID)

        Dim clientDiscounts As List(Of Discount) = Nothing, clientReasons As List(Of DiscountReason) = Nothing
        ' For the "web" client only discounts and reasons are requested; the other outputs are
        ' passed as Nothing.
        Assert.True(dal.RetrievePermissionAndReportsByUserProfile(profile.UserProfileID, Nothing, Nothing, clientDiscounts, Nothing, "web", clientReasons))
        ' The client view still carries both discounts.
        Assert.Equal(2, clientDiscounts.Count)
        Assert.Equal(reason.DiscountReasonID, clientReasons.Single().DiscountReasonID)

        ' -1: refused before the call (False here, an exception from the list form).
        Assert.False(dal.RetrievePermissionAndReportsByUserProfile(-1, permissions, reports, discounts, rates))
        Assert.ThrowsAny(Of Exception)(Sub() dal.RetrievePermissionByUserProfile(-1))
    End Sub

    ' J4.17 User permissions and additional access

    <Fact>
    Public Sub J4_17_UserAdditionalPermissions_AddUpdateDelete_AndTheUserBundle()
        ' Both permissions belong to application 1. One is granted through the profile, the other
        ' directly to the user.
        Dim pdal As New PermissionsDAL(), who As New User With {.CreatedBy = "tests"}
        Dim viaProfile As New Permission With {.ApplicationID = 1, .PermissionName = "Profile one", .PermissionParentID = -1}
        Dim extra As New Permission With {.ApplicationID = 1, .PermissionName = "Extra one", .PermissionParentID = -1}
        Assert.True(pdal.AddUpdateOrDeletePermission(viaProfile, who, 1))
        Assert.True(pdal.AddUpdateOrDeletePermission(extra, who, 1))
        Dim profile As New UserProfile With {.UserProfileDesc = "P " & NewTag()}
        ' An empty map grants nothing in its set.
        Dim none = Levels(Of Integer)()
        Assert.True(New UserProfileDAL().AddUpdateOrDeleteUserProfile(profile,
            Levels(Of Integer)(viaProfile.PermissionID, AccessLevel.Read), none, none, none, 1, "tests", none))
        ' The user is tied to the profile, so it inherits viaProfile.
        Dim user = NewUser(NewTag(), profile.UserProfileID)
        ' A per-test application ID and a seeded report feed the additional-access maps.
        Dim app = NewId(), report = CInt(Scalar("INSERT INTO rpt.Reports (ReportName) VALUES ('Extra') RETURNING ReportID"))
        Assert.True(New UserDAL().AddUpdateOrDeleteUser(user, 1, 0, 0,
            AdditionalUserAccessApplications:=Levels(Of Long)(app, AccessLevel.Read),
            AdditionalUserReports:=Levels(Of Long)(report, AccessLevel.Full)))

        ' The last argument is the action: 1 adds, 2 edits and 3 deletes the user's direct
        ' permission.
        Assert.True(pdal.AddUpdateOrDeleteUserAdditionalPermissions(user.UserID, extra.PermissionID, AccessLevel.Full, who, 1))
        ' The additional list holds only the direct grant, not the profile one.
        Assert.Equal({extra.PermissionID}, pdal.RetrieveAdditionalPermissionByUserID(user.UserID).Select(Function(p) p.PermissionID).ToArray())
        ' The effective list joins profile and direct grants, profile first.
        Assert.Equal({viaProfile.PermissionID, extra.PermissionID}, pdal.GetUserPermissionsList(user.UserID).Select(Function(p) p.PermissionID).ToArray())

        Dim permissions As List(Of Permission) = Nothing, reports As List(Of Report) = Nothing
        Dim apps As List(Of UserAccess) = Nothing
        ' Applications are requested by name; discounts and rates are not requested.
        Assert.True(pdal.RetrieveAdditionalPermissionAndReportsByUserID(user.UserID, permissions, reports, Nothing, Nothing, UserAccessApplications:=apps))
        Assert.Equal(extra.PermissionID, permissions.Single().PermissionID)
        Assert.Equal("Extra", reports.Single().ReportName)
        ' One application row is one access, not none.
        Assert.Equal(app, apps.Single().AccessID)

        ' Setting the level to None drops the grant from the effective list, as the next check
        ' shows. Action 3 then deletes it outright.
        Assert.True(pdal.AddUpdateOrDeleteUserAdditionalPermissions(user.UserID, extra.PermissionID, AccessLevel.None, who, 2))
        Assert.Equal({viaProfile.PermissionID}, pdal.GetUserPermissionsList(user.UserID).Select(Function(p) p.PermissionID).ToArray())
        Assert.True(pdal.AddUpdateOrDeleteUserAdditionalPermissions(user.UserID, extra.PermissionID, 0, who, 3))
        ' After deletion the direct-grant list is empty.
        Assert.Empty(pdal.RetrieveAdditionalPermissionByUserID(user.UserID))
    End Sub

    ' J4.18 Language labels

    <Fact>
    Public Sub J4_18_LanguageLabels_AsADictionary()
        Dim lang = NewId()
        ' Two labels for one language, seeded as language, label name and text.
        Scalar($"INSERT INTO syst.LanguageLabels VALUES ({lang}, 'lblPark', 'Aparcar'), ({lang}, 'lblPay', 'Pagar')")
        ' Labels come back as a dictionary from label name to text.
        Dim labels = New LanguageDAL().RetrieveLanguageLabels(lang)
        Assert.Equal(2, labels.Count)
        Assert.Equal("Pagar", labels("lblPay"))
        ' A language without labels yields Nothing, not an empty dictionary.
        Assert.Null(New LanguageDAL().RetrieveLanguageLabels(lang + 1))
    End Sub

    ' J4.19 Valet-app preference

    <Fact>
    Public Sub J4_19_Preference_SetThenGet()
        Dim emp = NewId(), dal As New PreferencesDAL()
        ' SetPreference answers the stored value. A second call replaces it rather than adding
        ' another.
        Assert.Equal("dark", dal.SetPreference(emp, "dark"))
        Assert.Equal("light", dal.SetPreference(emp, "light"))
        Assert.Equal("light", dal.RetrievePreference(emp).Preference)
        ' An employee with no preference yields Nothing.
        Assert.Null(dal.RetrievePreference(emp + 1))
    End Sub

    ' J4.20 Properties

    <Fact>
    Public Sub J4_20_Properties_AddLookUpByTicketAndDevice_UpdateDelete()
        Dim dal As New PropertiesDAL()
        Dim t = NewTag()
        Dim venue As New Properties With {.PropertyName = "Venue " & t, .URL = "http://venue/" & t}
        ' Action 1 adds and writes PropertyID back.
        Assert.True(dal.AddUpdateOrDeleteProperties(venue, 1, "tests"))
        Assert.True(venue.PropertyID > 0)
        Assert.Equal("Venue " & t, dal.RetrieveProperties(venue.PropertyID).Single().PropertyName)
        ' The central list includes the new property.
        Assert.Contains(dal.RetrievePropertiesFromCentral(), Function(p) p.PropertyID = venue.PropertyID)

        ' A ticket is seeded against the property for the lookup by ticket number.
        Scalar($"INSERT INTO prk.ParkingTransactions(TicketNumber, PropertyID) VALUES ('T{t}', {venue.PropertyID})")
        Assert.Equal(venue.PropertyID, dal.RetrievePropertyByTicketNumber("T" & t).PropertyID)
        ' An unknown ticket yields Nothing.
        Assert.Null(dal.RetrievePropertyByTicketNumber("none" & t))
        Dim device As New Device With {.DeviceName = "D", .MAC = "P" & t, .DeviceTypeID = 1}
        ' The error code is passed as the literal 0, since this test does not read it.
        Assert.True(New DeviceDAL().AddUpdateOrDeleteDevice(device, Actions.Add, "tests", 0))
        ' Devices default to property 1, as tickets do; seeded now that the add above has moved the key past 1.
        Scalar("INSERT INTO syst.Properties (PropertyID, PropertyName) VALUES (1, 'Home') ON CONFLICT DO NOTHING")
        ' A device saved without a property resolves to property 1.
        Assert.Equal(1, dal.RetrievePropertyByDeviceID(device.DeviceID).PropertyID)

        venue.URL = "http://moved/" & t
        ' An empty name on edit keeps the stored name, while the URL change is saved.
        venue.PropertyName = ""
        Assert.True(dal.AddUpdateOrDeleteProperties(venue, 2, "tests"))
        Dim read = dal.RetrieveProperties(venue.PropertyID).Single()
        Assert.Equal("http://moved/" & t, read.URL)
        Assert.Equal("Venue " & t, read.PropertyName)
        ' Action 3 deletes, after which the ID lookup is empty.
        Assert.True(dal.AddUpdateOrDeleteProperties(venue, 3, "tests"))
        Assert.Empty(dal.RetrieveProperties(venue.PropertyID))
    End Sub

    ' J4.21 Guest ratings

    <Fact>
    Public Sub J4_21_Ratings_SaveAndList_NoAlertAboveTheThreshold()
        Dim t = NewTag()
        ' The insert returns the new transaction key that the ratings refer to.
        Dim trans = CLng(Scalar($"INSERT INTO prk.ParkingTransactions(TicketNumber) VALUES ('R{t}') RETURNING ParkingTransID"))
        Dim dal As New RatingsDAL()
        ' Module is a reserved word in Visual Basic, hence the brackets.
        Dim good As New Rating With {.ParkingTransID = trans, .Rating = 5, .[Module] = "Valet", .Comments = "Great " & t}
        ' Action 1 adds and writes RatingID back; 2 edits and 3 deletes.
        Assert.True(dal.AddUpdateOrDeleteRatings(good, 1))
        Assert.True(good.RatingID > 0)
        ' With an empty ticket, the lookup goes by transaction ID.
        Assert.Equal("Great " & t, dal.RetrieveRating(trans, "").Single().Comments)
        ' With transaction -1, the lookup goes by ticket number, here through its own connection
        ' string.
        Assert.Equal(good.RatingID, dal.RetrieveRating(-1, "R" & t, Cs).Single().RatingID)
        good.Comments = "Fine"
        Assert.True(dal.AddUpdateOrDeleteRatings(good, 2))
        Assert.Equal("Fine", dal.RetrieveRating(trans, "").Single().Comments)
        Assert.True(dal.AddUpdateOrDeleteRatings(good, 3))
        Assert.Empty(dal.RetrieveRating(trans, ""))
    End Sub

    <Fact>
    Public Sub J4_21_Ratings_ALowRatingMailsTheAlertRecipients()
        Dim t = NewTag()
        Dim trans = CLng(Scalar($"INSERT INTO prk.ParkingTransactions(TicketNumber) VALUES ('A{t}') RETURNING ParkingTransID"))
        ' The alert, its recipients and its template: the valet alert jobs write the first two.
        Dim template = CInt(Scalar($"INSERT INTO syst.AlertTemplates(TemplateEmail, EmailSubject) VALUES ('Rated #RATING#: #COMMENTS#' || chr(10) || '#TICKET_INFORMATION#', 'Low rating {t}') RETURNING TemplateID"))
        ' Switching off every existing Ratings alert leaves this test's alert as the only one that
        ' can fire.
        Scalar("UPDATE syst.Alerts SET IsActive = false WHERE ModuleId = 'Ratings'")
        Dim alerts As New ZenlaFen.ALRIRIX.ValetHandler.AlertsDAL()
        ' The alert fires for ratings at or below 2 and mails through the template.
        Assert.True(alerts.AddOrDeleteAlert(New Alert With {.AlertName = "Low " & t, .ModuleId = "Ratings", .[Operator] = "<=", .ValueToCompare = "2",
                                                             .IsByEmail = True, .IsActive = True, .TemplateID = template}, 1, "tests"))
        Dim alert = alerts.RetreiveAlerts("Ratings").Single(Function(a) a.AlertName = "Low " & t).AlertID
        ' -1 asks for new recipients; the IDs are passed by reference and filled in.
        Dim good As Long = -1, badMail As Long = -1
        Dim rdal As New RecipientDAL()
        Assert.True(rdal.AddUpdateOrDeleteRecipient(good, "On", "on." & t & "@mail.example", "1", "", 1))
        ' This address has no @, so it is stored but not mailed, as the log check shows.
        Assert.True(rdal.AddUpdateOrDeleteRecipient(badMail, "Off", "off." & t & "(at)mail.example", "2", "", 1))
        Assert.True(alerts.AddOrDeleteAlertRecipient(alert, CInt(good), 1, "tests"))
        Assert.True(alerts.AddOrDeleteAlertRecipient(alert, CInt(badMail), 1, "tests"))

        Dim cfg As New ConfigSystemItemsDAL()
        ' The mail subject is prefixed with the company_name setting, so it is set to a known
        ' value whenever it differs.
        If cfg.GetConfigByKey("company_name").ConfigValue <> "Valet Co" Then
            Assert.True(cfg.AddUpdateConfigSystem(New ConfigSystemItem With {.ConfigKey = "company_name", .ConfigValue = "Valet Co"}, Actions.Add, "tests"))
        End If
        Dim bad As New Rating With {.ParkingTransID = trans, .Rating = 1, .[Module] = "Valet", .Comments = "Slow " & t}
        ' Rating 1 is at or below 2, so saving it triggers the mail.
        Assert.True(New RatingsDAL().AddUpdateOrDeleteRatings(bad, 1))

        ' Outgoing mail is written to this log; the path comes from configuration, with a default.
        Dim log = ConfigHandler.GetConfigValue("SmtpLogForTests", "/tmp/backend-smtp.log")
        Dim text = ""
        ' The mail may land after the save returns. The log is polled up to 50 times at 100 ms,
        ' about five seconds, until this test's subject appears.
        For i = 1 To 50
            text = File.ReadAllText(log)
            If text.Contains("Low rating " & t) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The subject is the company name, then " - ", then the template subject.
        Assert.Contains("Subject: Valet Co - Low rating " & t, text)
        ' #TICKET_INFORMATION# expands to a block starting "Ticket # : " followed by the ticket
        ' number.
        Assert.Contains("Ticket # : A" & t, text)
        ' #RATING# and #COMMENTS# expand to 1 and the comment text.
        Assert.Contains("Rated 1: Slow " & t, text)
        Assert.Contains("on." & t & "@mail.example", text)
        Assert.DoesNotContain("off." & t, text)
        ' A low rating without comments cannot fill the template; it is still saved, and reported saved.
        Assert.True(New RatingsDAL().AddUpdateOrDeleteRatings(New Rating With {.ParkingTransID = trans, .Rating = 2, .[Module] = "Valet"}, 1))
        ' Both low ratings are stored on the transaction, giving two rows.
        Assert.Equal(2, New RatingsDAL().RetrieveRating(trans, "").Count)
        ' The alert is switched off afterwards so that low ratings in other tests do not mail.
        Scalar($"UPDATE syst.Alerts SET IsActive = false WHERE AlertID = {alert}")
    End Sub

    ' J4.22 Alert recipients

    <Fact>
    Public Sub J4_22_Recipients_AddUpdateDelete_AndThoseOfAnAlert()
        Dim dal As New RecipientDAL()
        Dim t = NewTag(), device = NewId()
        Dim id As Long = -1, other As Long = -1
        ' -1 asks for an add. The device ID goes in as text, and the new RecipientId is written
        ' back into id.
        Assert.True(dal.AddUpdateOrDeleteRecipient(id, "Rita " & t, "rita@mail.example", "555", device.ToString(), 1))
        Assert.True(id > 0)
        ' A device text that is not a number is stored as device 0, as the following checks show.
        Assert.True(dal.AddUpdateOrDeleteRecipient(other, "Otto " & t, "otto@mail.example", "556", "abc", 1))
        ' Filtering by device finds only Rita.
        Assert.Equal("Rita " & t, dal.RetrieveRecipientList(DeviceID:=device).Single().FullName)
        Assert.Equal(0, dal.RetrieveRecipientList(RecipientID:=CInt(other)).Single().DeviceID)

        Dim alert = NewId()
        ' The link between alert and recipient is saved through AlertsDAL with action 1.
        Assert.True(New ZenlaFen.ALRIRIX.ValetHandler.AlertsDAL().AddOrDeleteAlertRecipient(alert, CInt(id), 1, "tests"))
        ' The first argument is the alert ID, so only linked recipients come back.
        Assert.Equal({id}, dal.RetrieveRecipientList(alert).Select(Function(r) r.RecipientId).ToArray())
        ' With ReturnAllAndShowSelected every recipient comes back, with IsSelected set for those
        ' linked to the alert.
        Dim all = dal.RetrieveRecipientList(alert, ReturnAllAndShowSelected:=True)
        Assert.True(all.Single(Function(r) r.RecipientId = id).IsSelected)
        Assert.False(all.Single(Function(r) r.RecipientId = other).IsSelected)

        ' Action 2 edits the recipient identified by id.
        Assert.True(dal.AddUpdateOrDeleteRecipient(id, "Rita B " & t, "rita@mail.example", "555", device.ToString(), 2))
        Assert.Equal("Rita B " & t, dal.RetrieveRecipientList(RecipientID:=CInt(id)).Single().FullName)
        ' Action 3 deletes by id, and the other fields may be empty.
        Assert.True(dal.AddUpdateOrDeleteRecipient(id, "", "", "", "", 3))
        Assert.Empty(dal.RetrieveRecipientList(RecipientID:=CInt(id)))
    End Sub

    ' J4.23 Service task schedules

    <Fact>
    Public Sub J4_23_ServiceSchedules_AddUpdateOneOrMany()
        Dim dal As New ServiceConfigurationDAL()
        Dim t = NewTag(), errorID = 0
        ' Runs every day at 02:00.
        Dim nightly As New ServiceConfiguration With {.TaskID = "Backup" & t, .StartDateTime = New DateTime(2026, 1, 1, 2, 0, 0),
                                                      .IsEnabled = True, .IsDaily = True, .EveryXDays = 1}
        ' Runs every week on Sunday at 03:00.
        Dim weekly As New ServiceConfiguration With {.TaskID = "Tuning" & t, .StartDateTime = New DateTime(2026, 1, 4, 3, 0, 0),
                                                     .IsEnabled = True, .IsWeekly = True, .EveryXWeeks = 1, .OnSunday = True}
        Assert.True(dal.UpdateServiceConfiguration(nightly, Actions.Add, "tests", errorID))
        ' This overload runs on a connection the caller supplies.
        Assert.True(dal.UpdateServiceConfiguration(weekly, Actions.Add, "tests", errorID, New SqlConnection(Cs)))
        ' A second add of the same TaskID is refused.
        Assert.False(dal.UpdateServiceConfiguration(nightly, Actions.Add, "tests", errorID))

        nightly.EveryXMinutes = 30
        weekly.OnSaturday = True
        ' The batch edit saves both tasks in one call, matching each by TaskID.
        Assert.True(dal.UpdateServicesConfiguration({nightly, weekly}.ToList(), Actions.Edit, "tests", errorID))
        ' With conn_string named, the read opens its own connection.
        Dim read = dal.RetrieveServiceConfiguration(conn_string:=Cs)
        Assert.Equal(30, read.Single(Function(s) s.TaskID = nightly.TaskID).EveryXMinutes)
        Dim w = read.Single(Function(s) s.TaskID = weekly.TaskID)
        ' Weekday flags are stored independently, so adding Saturday keeps Sunday.
        Assert.True(w.OnSunday AndAlso w.OnSaturday AndAlso w.IsWeekly)

        ' One unknown task in a batch makes the whole batch False.
        Dim unknown As New ServiceConfiguration With {.TaskID = "None" & t, .StartDateTime = Now}
        Assert.False(dal.UpdateServicesConfiguration({nightly, unknown}.ToList(), Actions.Edit, "tests", errorID))
    End Sub

    ' J4.24 Service status

    <Fact>
    Public Sub J4_24_ServiceStatus_AllOrOne()
        Dim t = NewTag()
        ' Status rows are seeded directly, and the insert returns the key.
        Dim id = CInt(Scalar($"INSERT INTO syst.ServiceStatus(ServiceName, Status, LastRunDateTime) VALUES ('Sync {t}', 'Running', '2026-04-01 10:00') RETURNING ServiceStatusID"))
        Dim dal As New ServiceStatusDAL()
        ' With an ID, only that row comes back.
        Assert.Equal("Running", dal.RetrieveServiceStatus(id).Single().Status)
        ' Without an argument, every row comes back.
        Assert.Contains(dal.RetrieveServiceStatus(), Function(s) s.ServiceName = "Sync " & t)
    End Sub

    ' J4.25-J4.27 Sync and ad-hoc SQL

    Private Shared Function SyncTable(client As String, table As String, ParamArray records As String()) As DataTable
        ' Builds the four-column table that LoadSync takes; every column holds text.
        Dim dt As New DataTable()
        For Each c In {"ClientID", "TableName", "RecordID", "RecordData"}
            dt.Columns.Add(c, GetType(String))
        Next
        For Each r In records
            ' Each record is "id=data", so "1=a" becomes RecordID "1" and RecordData "a". Any text
            ' after a second "=" is dropped.
            dt.Rows.Add(client, table, r.Split("="c)(0), r.Split("="c)(1))
        Next
        Return dt
    End Function

    <Fact>
    Public Sub J4_25_Sync_LoadRetrieveAndConfirm()
        Dim dal As New SyncDAL(), t = NewTag()
        ' LoadSync returns the loaded rows in its first table.
        Dim loaded = dal.LoadSync(SyncTable("C" & t, "Orders" & t, "1=a", "2=b"))
        Assert.Equal(2, loaded.Tables(0).Rows.Count)

        Dim total = -1
        Using conn As New SqlConnection(Cs)
            ' total is filled by reference with the pending count across all tables. Each table of
            ' the DataSet is named after its TableName.
            Dim ds = dal.RetrieveSyncTables(total, False, conn)
            Assert.Equal(2, ds.Tables("Orders" & t).Rows.Count)
            ' At least this test's two rows; pending rows of others may add to the total.
            Assert.True(total >= 2)
        End Using
        ' The data-mining view counts pending records per table, which is 2 here.
        Assert.Equal(2, CInt(dal.RetrieveTableSyncsDataMining().Tables(0).Select($"TableName = 'Orders{t}'").Single()("PendingRecords")))

        ' Confirming the loaded rows clears them from pending.
        Assert.True(dal.UpdateSyncRecordsFromCentral(loaded))
        ' A second confirmation of the same rows answers False.
        Assert.False(dal.UpdateSyncRecordsFromCentral(loaded))
        ' Once confirmed, the table no longer appears among the pending tables.
        Assert.False(dal.RetrieveSyncTables(total).Tables.Contains("Orders" & t))
        ' An empty DataSet is refused.
        Assert.False(dal.UpdateSyncRecordsFromCentral(New DataSet()))
    End Sub

    <Fact>
    Public Sub J4_26_RemoveDuplicateRecords_OfOneClient()
        Dim dal As New SyncDAL(), t = NewTag()
        ' Client C loads record 1 twice and record 2 once; client D loads record 1 twice.
        dal.LoadSync(SyncTable("C" & t, "Dup" & t, "1=a", "1=a", "2=b"))
        dal.LoadSync(SyncTable("D" & t, "Dup" & t, "1=a", "1=a"))
        ' Duplicates are removed only for client C.
        Assert.True(dal.RemoveDuplicateRecords("C" & t))
        Dim rows = dal.RetrieveSyncTables(0).Tables("Dup" & t).Rows.Cast(Of DataRow)()
        ' For C, three rows become two, one per record.
        Assert.Equal(2, rows.Count(Function(r) CStr(r("ClientID")) = "C" & t))
        ' D keeps both copies because it was not named.
        Assert.Equal(2, rows.Count(Function(r) CStr(r("ClientID")) = "D" & t))
    End Sub

    <Fact>
    Public Sub J4_27_CallerSqlText_RunsAsItIs()
        ' msg starts non-empty so the check can show that a successful run clears it.
        Dim lang = NewId(), msg = "x"
        Assert.True(New SyncDAL().ExecuteStatement($"INSERT INTO syst.LanguageLabels VALUES ({lang}, 'lblOk', 'OK')", msg))
        Assert.Equal("", msg)
        ' ExecuteCommand runs the given SQL text on the caller's connection.
        Assert.True(New TunningDAL().ExecuteCommand(New SqlConnection(Cs), $"UPDATE syst.LanguageLabels SET Value = 'Vale' WHERE LanguageID = {lang}"))
        Assert.Equal("Vale", New LanguageDAL().RetrieveLanguageLabels(lang)("lblOk"))

        ' A syntax error answers False and puts the database message in msg.
        Assert.False(New SyncDAL().ExecuteStatement("SELEC nothing", msg))
        Assert.Contains("syntax", msg)
        ' A Nothing connection answers False instead of throwing.
        Assert.False(New TunningDAL().ExecuteCommand(Nothing, "SELECT * FROM syst.NoSuchTable"))
    End Sub

    ' J4.28-J4.31 Tuning, archive, backup, employee import

    <Fact>
    Public Sub J4_28_Tuning_IsLogged()
        ' Counting tuning entries first lets the check work whatever the log already holds.
        Dim before = CInt(Scalar("SELECT count(*) FROM syst.MaintenanceLog WHERE Operation = 'Tuning'"))
        Assert.True(New TunningDAL().ExecuteTuning())
        ' Each tuning run adds at least one log row.
        Assert.True(CInt(Scalar("SELECT count(*) FROM syst.MaintenanceLog WHERE Operation = 'Tuning'")) > before)
    End Sub

    <Fact>
    Public Sub J4_29_Archive_ByCondition_MoveData_ByRange_AndRevert()
        Dim t = NewTag(), dal As New TunningDAL()
        ' Four tickets are seeded, tagged 1, 2, 3 and 9.
        Scalar($"INSERT INTO prk.ParkingTransactions(TicketNumber) VALUES ('{t}1'), ('{t}2'), ('{t}3'), ('{t}9')")
        Dim parker As New ContractParker With {.TicketNumber = t & "2", .ValidThroughDate = New DateTime(2027, 1, 31)}
        ' Ticket 2 gets a contract parker, which the range move below leaves in place.
        Assert.True(New ValetHandler.ContractParkerDAL().AddUpdateOrDeleteContractParker(parker, Actions.Insert, "tests", 0))
        ' Counts this test's tickets still in the live table.
        Dim live = Function() CInt(Scalar($"SELECT count(*) FROM prk.ParkingTransactions WHERE TicketNumber LIKE '{t}%'"))

        ' The condition uses alias p for the transactions table. Marking alone moves nothing, so
        ' four remain.
        Assert.True(dal.ExecuteArchive($"p.TicketNumber = '{t}9'"))
        Assert.Equal(4, live())
        ' The move takes out the marked ticket 9, so four become three.
        Assert.True(dal.ExecuteAchiveMoveData())
        Assert.Equal(3, live())

        ' The range 1–3 moves tickets 1 and 3. Ticket 2 stays because ExcludeCPV keeps
        ' contract-parker tickets, so three become one.
        Assert.True(dal.ExecuteArchiveMoveDataByRange("", t & "1", t & "3", New SqlConnection(Cs), ExcludeCPV:=True))
        Assert.Equal(1, live())
        ' Revert brings back the range but not ticket 9, so one becomes three.
        Assert.True(dal.ExecuteArchiveMoveDataByRangeRevert())
        Assert.Equal(3, live())
        ' A condition naming no real column answers False.
        Assert.False(dal.ExecuteArchive("no such column = 1"))
    End Sub

    <Fact>
    Public Sub J4_30_Backup_FileName_AndTheLastOne()
        Dim dal As New TunningDAL(), name = ""
        ' Full backup; the file name is filled in by reference.
        Assert.True(dal.ExecuteDatabaseBackup("/tmp/backups", Nothing, False, name))
        ' A separator is added between folder and file name when the folder lacks one.
        Assert.StartsWith("/tmp/backups/ALRIRIX_", name)
        Assert.EndsWith(".bak", name)
        Dim logName = ""
        ' True asks for a log backup, whose name ends in ".trn".
        Assert.True(dal.ExecuteDatabaseBackup("/tmp/backups/", New SqlConnection(Cs), True, logName))
        Assert.EndsWith(".trn", logName)
        ' The last backup name is the log backup just made.
        Assert.Equal(logName, dal.RetrieveLastBackupFileName())
    End Sub

    <Fact>
    Public Sub J4_31_ImportEmployees_FromAFourColumnTable()
        Dim t = NewTag()
        Dim dt As New DataTable()
        ' The four columns hold number, first name, last name and title.
        For Each c In {"Number", "First", "Last", "Title"}
            dt.Columns.Add(c, GetType(String))
        Next
        dt.Rows.Add("E" & t, "Ana", "Ruiz", "Valet")
        ' Nulls are accepted for last name and title.
        dt.Rows.Add("F" & t, "Bo", DBNull.Value, DBNull.Value)
        Assert.True(New TunningDAL().ExecuteImportEmployees(dt))
        Assert.Equal("Valet", CStr(Scalar($"SELECT Title FROM prk.Employees WHERE EmployeeNumber = 'E{t}'")))
        ' A null title reads back as an empty string.
        Assert.Equal("", CStr(Scalar($"SELECT Title FROM prk.Employees WHERE EmployeeNumber = 'F{t}'")))

        dt.Rows(0)(3) = "Cashier"
        ' A second import updates the existing employee rather than adding a copy, leaving one row
        ' with the new title.
        Assert.True(New TunningDAL().ExecuteImportEmployees(dt, New SqlConnection(Cs)))
        Assert.Equal(1, CInt(Scalar($"SELECT count(*) FROM prk.Employees WHERE EmployeeNumber = 'E{t}' AND Title = 'Cashier'")))
        ' A table without the four columns is not imported as an empty list.
        dt.Columns.Remove("Title")
        Assert.False(New TunningDAL().ExecuteImportEmployees(dt))
    End Sub

    ' J4.32-J4.34 Users

    <Fact>
    Public Sub J4_32_Users_AddLookUpUpdateDelete()
        Dim dal As New UserDAL(), t = NewTag()
        Dim user = NewUser(t)
        ' Action 1 adds and writes UserID back.
        Assert.True(dal.AddUpdateOrDeleteUser(user, 1, 1, 30))
        Assert.True(user.UserID > 0)
        ' The username filter finds exactly this user.
        Assert.Equal(user.UserID, dal.RetrieveUsers(FilterUserName:="u" & t).Single().UserID)
        ' The username lookup ignores case, so "U" plus the tag finds "u" plus the tag.
        Assert.Equal("F" & t, dal.RetrieveUserByUsername("U" & t).FirstName)
        ' This lookup takes the user ID as text, together with its own connection string.
        Assert.Equal("L" & t, dal.RetrieveUserByUserId(user.UserID.ToString(), Cs).LastName)
        ' The lookup runs on the connection string it is given.
        Assert.ThrowsAny(Of Exception)(Function() dal.RetrieveUserByUserId(user.UserID.ToString(), DeadConnection))
        ' Filters combine: a matching first name with a non-matching last name finds nothing.
        Assert.Empty(dal.RetrieveUsers(FilterFirstName:="F" & t, FilterLastName:="nobody"))

        ' An update by someone other than the creator records who updated.
        Dim edit As New User With {.UserID = user.UserID, .Status = "Disabled", .LastUpdateBy = "editor"}
        ' The edit carries only UserID, Status and LastUpdateBy. The other stored fields keep
        ' their values, as CreatedBy shows.
        Assert.True(dal.AddUpdateOrDeleteUser(edit, 2, 0, 0))
        ' The default filters hide disabled users.
        Assert.Empty(dal.RetrieveUsers(FilterUserName:="u" & t))
        ' ActiveUsers False with DisableUsers True lists the disabled user.
        Dim disabled = dal.RetrieveUsers(FilterUserName:="u" & t, ActiveUsers:=False, DisableUsers:=True).Single()
        Assert.Equal("editor", disabled.LastUpdateBy)
        Assert.Equal("tests", disabled.CreatedBy)

        ' Action 3 deletes, after which the lookup yields Nothing.
        Assert.True(dal.AddUpdateOrDeleteUser(user, 3, 0, 0))
        Assert.Null(dal.RetrieveUserByUsername("u" & t))
    End Sub

    <Fact>
    Public Sub J4_32_Users_RefusedSavesMapTheDatabaseMessage()
        Dim dal As New UserDAL(), t = NewTag(), emp = NewId()
        Dim first = NewUser(t)
        ' The employee is assigned to this first user.
        first.EmployeeID = emp
        Assert.True(dal.AddUpdateOrDeleteUser(first, 1, 0, 0))
        Dim errorNumber = 0, errorMessage = ""

        Dim sameMail = NewUser(NewTag())
        sameMail.EmailAddress = first.EmailAddress
        ' The longer overload returns the database error number and a mapped message by reference.
        Assert.False(dal.AddUpdateOrDeleteUser(sameMail, 1, 0, 0, Nothing, Nothing, errorNumber, errorMessage))
        Assert.Equal("Duplicate Email", errorMessage)
        ' 2601 is the database's duplicate-key error number, passed through unchanged.
        Assert.Equal(2601, errorNumber)

        Dim sameEmployee = NewUser(NewTag())
        sameEmployee.EmployeeID = emp
        Assert.False(dal.AddUpdateOrDeleteUser(sameEmployee, 1, 0, 0, Nothing, Nothing, errorNumber, errorMessage))
        ' An employee already tied to a user is refused with its own message.
        Assert.Equal("Employee Already assigned", errorMessage)

        ' Disabling the first user still keeps its e-mail taken.
        Assert.True(dal.AddUpdateOrDeleteUser(New User With {.UserID = first.UserID, .Status = "Disabled", .EmployeeID = emp}, 2, 0, 0))
        Assert.False(dal.AddUpdateOrDeleteUser(sameMail, 1, 0, 0, Nothing, Nothing, errorNumber, errorMessage))
        ' When the holder of the e-mail is disabled, the message says so.
        Assert.Equal("Duplicate Email User Status Disable", errorMessage)
    End Sub

    <Fact>
    Public Sub J4_33_FailedLogins_AreCountedOnTheUser()
        Dim dal As New UserDAL(), t = NewTag()
        Dim user = NewUser(t)
        Assert.True(dal.AddUpdateOrDeleteUser(user, 1, 0, 0))
        ' Each failed attempt increments LogonAttempts.
        Assert.True(dal.AddUserFailedAttempt(user.UserID, user.Username, "Wrong password"))
        ' UserID 0 still counts because the username alone identifies the user, so the count
        ' reaches 2.
        Assert.True(dal.AddUserFailedAttempt(0, user.Username, "Wrong password"))
        Assert.Equal(2, dal.RetrieveUserByUsername(user.Username).LogonAttempts)
    End Sub

    <Fact>
    Public Sub J4_34_AccessChecks_ThroughProfileOrAdditionalAccess()
        Dim profile As New UserProfile With {.UserProfileDesc = "Checks " & NewTag()}
        Dim none = Levels(Of Integer)()
        ' The profile grants permission 501 at Read and discount 601 at Full; no catalogue rows
        ' are seeded for these IDs.
        Assert.True(New UserProfileDAL().AddUpdateOrDeleteUserProfile(profile,
            Levels(Of Integer)(501, AccessLevel.Read), none,
            Levels(Of Integer)(601, AccessLevel.Full), none, 1, "tests", none))
        Dim dal As New UserDAL()
        Dim user = NewUser(NewTag(), profile.UserProfileID)
        ' The additional rates are 701 at Full and 702 at None.
        Assert.True(dal.AddUpdateOrDeleteUser(user, 1, 0, 0,
            AdditionalUserRates:=Levels(Of Long)(701, AccessLevel.Full, 702, AccessLevel.None)))

        ' Read access is enough to pass a permission check.
        Assert.True(dal.CheckPermissionByUserId(user.UserID, 501))
        ' 502 is granted nowhere; this overload uses its own connection string.
        Assert.False(dal.CheckPermissionByUserId(user.UserID, 502, Cs))
        Assert.True(dal.CheckDiscountByUserId(user.UserID, 601))
        ' 501 is granted only as a permission, not as a discount, so the discount check fails.
        Assert.False(dal.CheckDiscountByUserId(user.UserID, 501))
        Assert.True(dal.CheckRateByUserId(user.UserID, 701))
        ' A grant at level None counts as no access.
        Assert.False(dal.CheckRateByUserId(user.UserID, 702))
    End Sub

    ' J4.35 User profiles

    <Fact>
    Public Sub J4_35_UserProfiles_AddUpdateDelete()
        Dim dal As New UserProfileDAL(), t = NewTag()
        Dim none = Levels(Of Integer)()
        Dim profile As New UserProfile With {.UserProfileDesc = "Managers " & t}
        ' A profile with empty maps for all five sets.
        Assert.True(dal.AddUpdateOrDeleteUserProfile(profile, none, none, none, none, 1, "tests", none))
        Assert.Equal("Managers " & t, dal.RetrieveUserProfiles(profile.UserProfileID).Single().UserProfileDesc)
        ' Without an ID, every profile comes back.
        Assert.Contains(dal.RetrieveUserProfiles(), Function(p) p.UserProfileID = profile.UserProfileID)

        profile.UserProfileDesc = "Supervisors " & t
        ' Action 2 edits the description.
        Assert.True(dal.AddUpdateOrDeleteUserProfile(profile, none, none, none, none, 2, "tests", none))
        Assert.Equal("Supervisors " & t, dal.RetrieveUserProfiles(profile.UserProfileID).Single().UserProfileDesc)
        ' Deletion accepts Nothing for every map.
        Assert.True(dal.AddUpdateOrDeleteUserProfile(profile, Nothing, Nothing, Nothing, Nothing, 3, "tests", Nothing))
        Assert.Empty(dal.RetrieveUserProfiles(profile.UserProfileID))
    End Sub

End Class
