Imports ZenlaFen.ALRIRIX.ICDataFlowHandler

''' <summary>
''' Group G2, ICDataFlow part (jobs J2.1-J2.14): the ICDataFlowHandler DALs against the SQL Server
''' stand-in. Every test makes its own rows, named with a fresh Guid fragment.
''' </summary>
Public Class ICDataFlowTests

#Region "Helpers"

    ''' <summary>
    ''' Passed as the author argument to every DAL write in this class, so every row the tests write
    ''' through a DAL carries the same author value.
    ''' </summary>
    Private Const Who As String = "icdf-test"

    ''' <summary>
    ''' Read again on each access rather than cached; NewProperty stores it as each property's
    ''' connection string, so procedures run "on the property's server" see the rows these tests
    ''' write.
    ''' </summary>
    Private Shared ReadOnly Property ConnStr As String
        Get
            Return ConfigHandler.GetConfigValue("ConnectionString", "")
        End Get
    End Property

    ''' <summary>
    ''' Inserts a property through the DAL with action 1, and the DAL writes the new PropertyID back
    ''' into the object. The assertion stops the test at once if the insert fails. Connection type 1
    ''' is the default; J2_5 passes 2 for a property read over HTTP.
    ''' </summary>
    Private Shared Function NewProperty(ByVal name As String, Optional ByVal connectionType As Integer = 1) As [Property]
        Dim p As New [Property] With {.PropertyName = name, .PropertyDesc = "desc " & name,
                                      .ConnectionTypeID = connectionType, .ConnectionGenericString = ConnStr}
        ' Here the action comes before the author, while the other AddUpdateOrDelete methods used
        ' in this class take the author first and the action second.
        Assert.True(New PropertyDAL().AddUpdateOrDeleteProperty(p, 1, Who))
        Return p
    End Function

    ''' <summary>
    ''' Inserts the location with plain SQL and returns the key from the RETURNING clause. Seconds
    ''' is stored as recurrenceretrievalseconds, the interval that decides when a location's streams
    ''' are due again: 300 by default, and 86400 in J2_5 so that a second sync finds nothing due.
    ''' </summary>
    Private Shared Function NewLocation(ByVal propertyID As Integer, ByVal name As String, Optional ByVal seconds As Integer = 300) As Integer
        Return CInt(Scalar(String.Format("INSERT INTO icd.locations(propertyid, locationname, recurrenceretrievalseconds) VALUES ({0}, '{1}', {2}) RETURNING locationid", propertyID, name, seconds)))
    End Function

    ''' <summary>
    ''' Creates a stream through the DAL with action 1, which fills DataStreamID for later helpers
    ''' and assertions. Tests pass location 0 when the stream needs no location, and user 0 when it
    ''' has no owner.
    ''' </summary>
    Private Shared Function NewStream(ByVal propertyID As Integer, ByVal locationID As Integer, ByVal name As String, Optional ByVal userID As Integer = 0) As DataStream
        Dim ds As New DataStream With {.PropertyID = propertyID, .LocationID = locationID, .UserID = userID,
                                       .DataStreamName = name, .DataStreamDesc = "desc " & name}
        Assert.True(New DataStreamsDAL().AddUpdateOrDeleteDatastream(ds, Who, 1))
        Return ds
    End Function

    ''' <summary>Gives a stream its source procedure and parameters (no DAL call writes them).</summary>
    Private Shared Sub SetSource(ByVal streamID As Integer, ByVal method As String, ParamArray nameTypeValue() As String)
        ' Sets the procedure that acquisition and synchronization call for this stream.
        Scalar(String.Format("UPDATE icd.datastreams SET datastreammethodname = '{0}' WHERE datastreamid = {1}", method, streamID))
        ' The ParamArray is read as triples of name, type and value. With
        ' "@DataStreamName","STRING","x","@Decimals","INTEGER","2" the loop runs for i = 0 and i =
        ' 3 and inserts two rows. A count that is not a multiple of three indexes past the end.
        ' With no arguments at all, only the method name is set.
        For i As Integer = 0 To nameTypeValue.Length - 1 Step 3
            Scalar(String.Format("INSERT INTO icd.datastreams_parameters(datastreamid, parametername, parametertype, parametervalue) VALUES ({0}, '{1}', '{2}', '{3}')",
                               streamID, nameTypeValue(i), nameTypeValue(i + 1), nameTypeValue(i + 2)))
        Next
    End Sub

    ''' <summary>
    ''' Inserts the user with plain SQL. First and last names become "First"+userName and
    ''' "Last"+userName, which J2_6 reads back. Status defaults to Active; one test passes Disabled
    ''' to exercise the active-users filter.
    ''' </summary>
    Private Shared Function NewUser(ByVal userName As String, Optional ByVal status As String = "Active") As Integer
        Return CInt(Scalar(String.Format("INSERT INTO syst.users(firstname, lastname, username, status) VALUES ('First{0}', 'Last{0}', '{0}', '{1}') RETURNING userid", userName, status)))
    End Function

    ''' <summary>
    ''' Gives a user with a fresh name, for tests that only need a valid user key.
    ''' </summary>
    Private Shared Function NewUserID() As Integer
        Return NewUser("u" & NewTag())
    End Function

    ''' <summary>
    ''' Records one reading through the history DAL. Leaving locationID at 0 lets the DAL use the
    ''' stream's own location, as J2_14 checks.
    ''' </summary>
    Private Shared Sub AddReading(ByVal streamID As Integer, ByVal value As Decimal, Optional ByVal locationID As Integer = 0)
        Dim h As New DataStreamHistory With {.DataStreamID = streamID, .Value = value, .LocationID = locationID}
        ' The third argument is stored verbatim as the row's ParametersUsed.
        Assert.True(New DataStreamsHistoryDAL().AddDataStreamHistory(h, Who, "@Test='1',"))
    End Sub

#End Region

#Region "One test per job"

    <Fact>
    Public Sub J2_1_AlertAvailability_AddReadUpdateDelete()
        Dim dal As New AlertAvailabilityDAL()
        Dim userID As Integer = NewUserID()
        ' Only Monday is set on insert, so Tuesday reads back as Nothing.
        Dim a As New AlertAvailability With {.UserID = userID, .MondayStart = "08:00", .MondayEnd = "17:00"}
        Assert.True(dal.AddUpdateOrDeleteAlertAvailability(a, Who, 1))
        Assert.True(a.AlertAvailabilityID > 0)

        ' The record is found by user key here, and by its own key after the update.
        Dim read As AlertAvailability = dal.RetrieveAlertAvailability(UserID:=userID)
        Assert.Equal(a.AlertAvailabilityID, read.AlertAvailabilityID)
        Assert.Equal("08:00", read.MondayStart)
        Assert.Null(read.TuesdayStart)

        ' A day left off (Start Nothing) keeps its stored pair.
        Dim upd As New AlertAvailability With {.AlertAvailabilityID = a.AlertAvailabilityID, .UserID = userID, .TuesdayStart = "09:00", .TuesdayEnd = "12:00"}
        ' The update finds its row by the AlertAvailabilityID carried over from the insert, even
        ' though the object is a new one.
        Assert.True(dal.AddUpdateOrDeleteAlertAvailability(upd, Who, 2))
        read = dal.RetrieveAlertAvailability(a.AlertAvailabilityID)
        Assert.Equal("08:00", read.MondayStart)
        Assert.Equal("12:00", read.TuesdayEnd)

        ' Action 3 deletes using the original object. A lookup that matches nothing then gives an
        ' object whose ID is 0, not Nothing.
        Assert.True(dal.AddUpdateOrDeleteAlertAvailability(a, Who, 3))
        Assert.Equal(0, dal.RetrieveAlertAvailability(UserID:=userID).AlertAvailabilityID)
    End Sub

    <Fact>
    Public Sub J2_2_Views_WithGadgetPlacements()
        Dim dal As New ViewDAL()
        Dim userID As Integer = NewUserID()
        Dim p As [Property] = NewProperty("vp" & NewTag())
        Dim v As New View With {.ViewName = "view" & NewTag(), .PropertyID = p.PropertyID, .UserID = userID}
        Assert.True(dal.AddUpdateOrDeleteView(v, Who, 1))
        Dim g As New Gadget With {.GadgetName = "g" & NewTag(), .UserID = userID, .PropertyID = p.PropertyID}
        Assert.True(New GadgetDAL().AddUpdateOrDeleteGadget(g, Who, 1))
        ' Placing the gadget on the view writes the new link key into the gadget's ViewGadgetID,
        ' not into the view.
        Assert.True(dal.AddUpdateOrDeleteViewGadgets(v, g, Who, 1))
        Assert.True(g.ViewGadgetID > 0)

        Dim views As List(Of View) = dal.RetrieveViews(UserID:=userID)
        Assert.Equal(v.ViewName, Assert.Single(views).ViewName)
        ' The property key plus 100000 names a property these tests never create, so a view is
        ' returned only when both filters match.
        Assert.Empty(dal.RetrieveViews(UserID:=userID, PropertyID:=p.PropertyID + 100000))
        Dim placed As Gadget = Assert.Single(dal.RetrieveViewGadgets(ViewID:=v.ViewID))
        Assert.Equal(g.GadgetID, placed.GadgetID)
        Assert.Equal(g.ViewGadgetID, placed.ViewGadgetID)

        ' Action 3 on the pair removes only the placement; the view itself survives and is renamed
        ' below.
        Assert.True(dal.AddUpdateOrDeleteViewGadgets(v, g, Who, 3))
        Assert.Empty(dal.RetrieveViewGadgets(ViewID:=v.ViewID))
        v.ViewName = "renamed" & NewTag()
        Assert.True(dal.AddUpdateOrDeleteView(v, Who, 2))
        ' The update keeps ViewID, so looking the view up by that key gives the new name.
        Assert.Equal(v.ViewName, dal.RetrieveViews(ViewID:=v.ViewID)(0).ViewName)
    End Sub

    <Fact>
    Public Sub J2_3_Thresholds_AndTheirAlertRecipients()
        Dim dal As New ThresholdDAL()
        Dim p As [Property] = NewProperty("tp" & NewTag())
        Dim s As DataStream = NewStream(p.PropertyID, 0, "ts" & NewTag())
        ' Value and PercentageValue are read back to check decimal and integer round trips.
        ' ColorHex is set now so the update can show it is kept.
        Dim t As New Threshold With {.DatastreamID = s.DataStreamID, .Name = "high", .Operation = ">", .Value = 10.5D, .Value2 = 20D, .PercentageValue = 80, .ColorHex = "#FF0000"}
        Assert.True(dal.AddUpdateOrDeleteThreshold(t, Who, 1))
        Dim read As Threshold = Assert.Single(dal.RetreiveThresholds(DatastreamID:=s.DataStreamID))
        Assert.Equal(t.ThresholdID, read.ThresholdID)
        Assert.Equal(10.5D, read.Value)
        Assert.Equal(80, read.PercentageValue)

        Dim alert As New ThresholdAlert With {.ThresholdID = t.ThresholdID, .ThresholdAlertDesc = "to ops", .IsByEmail = True, .EmailList = "ops@example.test", .Message = "too high"}
        Assert.True(dal.AddUpdateOrDeleteThresholdAlert(alert, Who, 1))
        ' The alert carries only ThresholdID, yet filtering by PropertyID finds it, so the lookup
        ' reaches the property through the threshold's stream.
        Dim ra As ThresholdAlert = Assert.Single(dal.RetrieveThresholdAlerts(PropertyID:=p.PropertyID))
        Assert.Equal(alert.ThresholdAlertID, ra.ThresholdAlertID)
        Assert.True(ra.IsByEmail)
        ' IsBySMS was never set, so it reads back False.
        Assert.False(ra.IsBySMS)
        Assert.Equal("ops@example.test", ra.EmailList)
        ' The right threshold with a wrong property gives nothing, so the two filters are
        ' combined.
        Assert.Empty(dal.RetrieveThresholdAlerts(ThresholdID:=t.ThresholdID, PropertyID:=p.PropertyID + 100000))

        ' An update leaves off the empty text fields; those keep their stored value.
        t.Name = "higher"
        t.ColorHex = Nothing
        Assert.True(dal.AddUpdateOrDeleteThreshold(t, Who, 2))
        read = dal.RetreiveThresholds(t.ThresholdID)(0)
        Assert.Equal("higher", read.Name)
        Assert.Equal("#FF0000", read.ColorHex)
        Assert.True(dal.AddUpdateOrDeleteThresholdAlert(alert, Who, 3))
        ' After action 3, even the alert's own key finds nothing.
        Assert.Empty(dal.RetrieveThresholdAlerts(alert.ThresholdAlertID))
    End Sub

    <Fact>
    Public Sub J2_4_Properties_AddReadUpdateDelete_AndUserFilter()
        Dim dal As New PropertyDAL()
        Dim p As [Property] = NewProperty("prop" & NewTag())
        Assert.True(p.PropertyID > 0)
        ' The property key is the first positional argument of this retrieve.
        Dim read As [Property] = Assert.Single(dal.RetreiveProperties(p.PropertyID))
        Assert.Equal(p.PropertyName, read.PropertyName)
        Assert.Equal(1, read.ConnectionTypeID)

        ' UserID: the properties the user holds a permission on.
        Dim userID As Integer = NewUserID()
        ' A new user holds no permission, so the user filter gives an empty list rather than every
        ' property.
        Assert.Empty(dal.RetreiveProperties(UserID:=userID))
        ' The permission row linking user and property is all the filter needs; AccessLevel 2 is
        ' only stored.
        Dim perm As New ICDFPermission With {.UserID = userID, .PropertyID = p.PropertyID, .AccessLevel = 2}
        Assert.True(New ICDataFlowHandler.UserDAL().AddUpdateOrDeletePermission(perm, Who, 1))
        Assert.Equal(p.PropertyID, Assert.Single(dal.RetreiveProperties(UserID:=userID)).PropertyID)

        p.PropertyDesc = "changed"
        Dim id As Integer = p.PropertyID
        ' Action 2 leaves PropertyID unchanged, which the next line checks; only the insert writes
        ' a new key back.
        Assert.True(dal.AddUpdateOrDeleteProperty(p, 2, Who))
        Assert.Equal(id, p.PropertyID)
        Assert.Equal("changed", dal.RetreiveProperties(id)(0).PropertyDesc)
        ' After action 3, retrieving by the saved key gives an empty list.
        Assert.True(dal.AddUpdateOrDeleteProperty(p, 3, Who))
        Assert.Empty(dal.RetreiveProperties(id))
    End Sub

    <Fact>
    Public Sub J2_5_SynchronizeProperties_ReadsDueStreamsFromThePropertyServerIntoHistory()
        Dim u As String = NewTag()
        Dim sqlProp As [Property] = NewProperty("sync" & u)
        ' A one-day interval, so the synced stream is due on the first pass and not on the second.
        Dim loc As Integer = NewLocation(sqlProp.PropertyID, "L" & u, 86400)
        ' The source stream holds readings; the synced stream's procedure sums them on the property's server.
        Dim source As DataStream = NewStream(sqlProp.PropertyID, 0, "src" & u)
        AddReading(source.DataStreamID, 2D)
        AddReading(source.DataStreamID, 3.55D)
        ' This stream has both a location and a procedure, so synchronization reads it. The source
        ' stream only holds the readings that get summed.
        Dim total As DataStream = NewStream(sqlProp.PropertyID, loc, "sum" & u)
        ' The procedure gets the source stream's name and 1 decimal. The readings sum to 2 + 3.55
        ' = 5.55, which is 5.6 at one decimal, the value checked below.
        SetSource(total.DataStreamID, "icd.SumDataStreamReadings", "@DataStreamName", "STRING", source.DataStreamName, "@Decimals", "BYTE", "1")
        ' A property read over HTTP (not implemented): its stream's row must not carry another stream's value.
        Dim httpProp As [Property] = NewProperty("http" & u, 2)
        Dim httpStream As DataStream = NewStream(httpProp.PropertyID, NewLocation(httpProp.PropertyID, "H" & u, 86400), "http" & u)
        SetSource(httpStream.DataStreamID, "icd.SumDataStreamReadings")

        ' One pass covers both the SQL property and the HTTP property.
        Call New PropertyDAL().SynchronizeProperties()

        Dim hist As New DataStreamsHistoryDAL()
        ' Exactly one history row: the value the sync wrote for the total stream.
        Dim row As DataStreamHistory = Assert.Single(hist.RetrieveDataStreamsHistory(total.DataStreamID))
        Assert.Equal(5.6D, row.Value)
        Assert.Equal(loc, row.LocationID)
        ' Rows written by synchronization carry ForceUpdate True, unlike the rows AddReading
        ' writes.
        Assert.True(row.ForceUpdate)
        ' ParametersUsed holds each parameter as name='value', so each one is checked by
        ' substring.
        Assert.Contains("@Decimals='1'", row.ParametersUsed)
        Assert.Contains("@DataStreamName='src" & u & "'", row.ParametersUsed)
        ' The HTTP stream still gets a history row, but its value is 0.
        Assert.Equal(0D, Assert.Single(hist.RetrieveDataStreamsHistory(httpStream.DataStreamID)).Value)
        ' The location's interval is a day, so a second pass reads nothing new.
        Call New PropertyDAL().SynchronizeProperties()
        Assert.Single(hist.RetrieveDataStreamsHistory(total.DataStreamID))
    End Sub

    <Fact>
    Public Sub J2_6_Users_WithTheirPermissions()
        Dim dal As New ICDataFlowHandler.UserDAL()
        Dim name As String = "icdf" & NewTag()
        Dim userID As Integer = NewUser(name)
        Dim p As [Property] = NewProperty("up" & NewTag())
        ' The permission starts at AccessLevel 1 with location 0; the update below raises the
        ' level to 2.
        Dim perm As New ICDFPermission With {.UserID = userID, .PropertyID = p.PropertyID, .LocationID = 0, .AccessLevel = 1}
        Assert.True(dal.AddUpdateOrDeletePermission(perm, Who, 1))
        Assert.True(perm.PermissionID > 0)

        ' The user comes back with its ICDFPermissions list already filled.
        Dim u As User = Assert.Single(dal.RetrieveUsers(FilterUserName:=name))
        Assert.Equal(userID, u.UserID)
        Assert.Equal("First" & name, u.FirstName)
        Dim got As ICDFPermission = Assert.Single(u.ICDFPermissions)
        Assert.Equal(perm.PermissionID, got.PermissionID)
        Assert.Equal(1, got.AccessLevel)

        perm.AccessLevel = 2
        ' The update keeps PermissionID, and the new level is read through the user's permission
        ' list.
        Assert.True(dal.AddUpdateOrDeletePermission(perm, Who, 2))
        Assert.Equal(2, dal.RetrieveUsers(userID)(0).ICDFPermissions(0).AccessLevel)
        Assert.True(dal.AddUpdateOrDeletePermission(perm, Who, 3))
        ' After the permission is deleted the user is still returned, with an empty list rather
        ' than Nothing.
        Assert.Empty(dal.RetrieveUsers(userID)(0).ICDFPermissions)
    End Sub

    <Fact>
    Public Sub J2_7_SnapshotChoices_AddReadUpdateDelete()
        Dim dal As New SnapshotChoiceDAL()
        Dim userID As Integer = NewUserID()
        ' Every member is set so the read can check that a date and a time string come back
        ' unchanged.
        Dim c As New SnapshotChoice With {.Name = "mornings", .UserID = userID, .DatastreamName = "cars", .DatastreamID = 1,
            .LocationName = "front", .LocationID = 1, .StartDateTime = New DateTime(2026, 1, 1), .EndDateTime = New DateTime(2026, 2, 1),
            .DayOfWeek = 2, .DayOfWeekName = "Monday", .StartTime = "07:00", .EndTime = "10:00"}
        Assert.True(dal.AddUpdateOrDeleteSnapshotChoice(c, Who, 1))
        ' The second positional argument filters by name.
        Dim read As SnapshotChoice = Assert.Single(dal.RetrieveSnapshotChoices(userID, "mornings"))
        Assert.Equal(c.SnapshotChoiceID, read.SnapshotChoiceID)
        Assert.Equal(New DateTime(2026, 2, 1), read.EndDateTime)
        Assert.Equal("07:00", read.StartTime)
        ' A name the user has no choice under gives an empty list.
        Assert.Empty(dal.RetrieveSnapshotChoices(userID, "evenings"))

        c.Name = "evenings"
        ' After this update the old name "mornings" would no longer match.
        Assert.True(dal.AddUpdateOrDeleteSnapshotChoice(c, Who, 2))
        ' "Any" leaves the name filter off.
        Assert.Equal("evenings", Assert.Single(dal.RetrieveSnapshotChoices(userID)).Name)
        Assert.True(dal.AddUpdateOrDeleteSnapshotChoice(c, Who, 3))
        ' Action 3 leaves the user with no choices.
        Assert.Empty(dal.RetrieveSnapshotChoices(userID))
    End Sub

    <Fact>
    Public Sub J2_8_Snapshots_ReadingsOfAStreamInAPeriodDayAndTimeWindow()
        Dim p As [Property] = NewProperty("sp" & NewTag())
        Dim loc As Integer = NewLocation(p.PropertyID, "S")
        Dim s As DataStream = NewStream(p.PropertyID, loc, "snap" & NewTag())
        AddReading(s.DataStreamID, 7D)
        AddReading(s.DataStreamID, 9D)
        Dim now As DateTime = DateTime.Now
        ' .NET numbers DayOfWeek 0 for Sunday, so adding 1 gives a 1 to 7 scale with Sunday as 1.
        ' For example, a Wednesday is 3 in .NET and 4 here, matching J2_7's DayOfWeek 2 named
        ' Monday.
        Dim today As Integer = CInt(now.DayOfWeek) + 1

        Dim dal As New SnapshotDAL()
        ' The period runs from yesterday to tomorrow and the window covers the whole of today, so
        ' both readings fall inside.
        Dim shots As List(Of Snapshot) = dal.RetrieveSnapshots(s.DataStreamID, loc, now.AddDays(-1), now.AddDays(1), today, "00:00", "23:59:59")
        ' Readings come back in the order they were added.
        Assert.Equal({7D, 9D}, shots.Select(Function(x) x.Value).ToArray())
        Assert.All(shots, Sub(x) Assert.Equal(loc, x.LocationID))
        ' (today Mod 7) + 1 is the next day on the 1 to 7 scale, with 7 wrapping to 1. With empty
        ' time strings, the day filter alone must exclude both readings.
        Assert.Empty(dal.RetrieveSnapshots(s.DataStreamID, loc, now.AddDays(-1), now.AddDays(1), (today Mod 7) + 1, "", ""))
        ' A period starting tomorrow rules out today's readings on its own.
        Assert.Empty(dal.RetrieveSnapshots(s.DataStreamID, loc, now.AddDays(1), now.AddDays(2), 0, "", ""))
    End Sub

    <Fact>
    Public Sub J2_9_Locations_ListAndSetPollingInterval()
        Dim dal As New LocationDAL()
        Dim p As [Property] = NewProperty("lp" & NewTag())
        Dim loc As Integer = NewLocation(p.PropertyID, "gate")
        Dim read As ICDFLocation = Assert.Single(dal.RetreiveLocations(PropertyID:=p.PropertyID))
        Assert.Equal(loc, read.LocationID)
        ' 300 is NewLocation's default interval.
        Assert.Equal(300, read.RecurrenceRetrievalSeconds)

        ' True means a row was changed; a missing location gives False, as the error-path test
        ' shows.
        Assert.True(dal.UpdateLocationSettings(loc, 120))
        Assert.Equal(120, dal.RetreiveLocations(loc)(0).RecurrenceRetrievalSeconds)
        Dim userID As Integer = NewUserID()
        ' With a user filter, the location stays hidden until the user holds a permission on it.
        Assert.Empty(dal.RetreiveLocations(PropertyID:=p.PropertyID, UserID:=userID))
        ' The permission names the location and leaves AccessLevel at its default.
        Assert.True(New ICDataFlowHandler.UserDAL().AddUpdateOrDeletePermission(New ICDFPermission With {.UserID = userID, .PropertyID = p.PropertyID, .LocationID = loc}, Who, 1))
        Assert.Single(dal.RetreiveLocations(PropertyID:=p.PropertyID, UserID:=userID))
    End Sub

    <Fact>
    Public Sub J2_10_Cases_WithNotesAndAcknowledgements()
        Dim dal As New CaseDAL()
        Dim p As [Property] = NewProperty("cp" & NewTag())
        Dim s As DataStream = NewStream(p.PropertyID, 0, "cs" & NewTag())
        ' The alert row is inserted with plain SQL, and its Long key is narrowed to Integer for
        ' the case.
        Dim alertID As Long = CLng(Scalar(String.Format("INSERT INTO icd.alerts(datastreamid, value) VALUES ({0}, 99) RETURNING alertid", s.DataStreamID)))
        Dim c As New [Case] With {.AlertID = CInt(alertID)}
        Assert.True(dal.AddUpdateOrDeleteCase(c, Who, 1))
        Dim userID As Integer = NewUserID()
        Dim note As New CaseNote With {.CaseID = c.CaseID, .UserID = userID, .Note = "looked at it"}
        Assert.True(dal.AddUpdateOrDeleteCaseNotes(note, Who, 1))

        ' The case is open for this user and stream while the user has not acknowledged it; a note
        ' alone does not close it.
        Dim open As [Case] = Assert.Single(dal.RetrieveOpenCasesForUserAndDataStream(userID, s.DataStreamID))
        Assert.Equal(c.CaseID, open.CaseID)
        Dim ack As New CaseAcknowledgement With {.CaseID = c.CaseID, .UserID = userID, .AcknowledgementType = "Seen"}
        Assert.True(dal.AddUpdateOrDeleteCaseAcknowledgements(ack, Who, 1))
        ' Once the user acknowledges the case, it leaves that user's open list.
        Assert.Empty(dal.RetrieveOpenCasesForUserAndDataStream(userID, s.DataStreamID))

        ' Retrieving by property loads each case's notes and acknowledgements as well.
        Dim read As [Case] = Assert.Single(dal.RetrieveCases(PropertyID:=p.PropertyID))
        Assert.Equal(CInt(alertID), read.AlertID)
        Assert.Equal("looked at it", Assert.Single(read.Notes).Note)
        Assert.Equal(ack.AcknowledgementID, Assert.Single(read.Acknowledgements).AcknowledgementID)
        Assert.Equal("Seen", read.Acknowledgements(0).AcknowledgementType)

        ' Deleting the note leaves the case in place, with an empty notes list.
        Assert.True(dal.AddUpdateOrDeleteCaseNotes(note, Who, 3))
        Assert.Empty(dal.RetrieveCases(c.CaseID)(0).Notes)
        ' Cases are deleted here with action 5; retrieving by key then gives an empty list.
        Assert.True(dal.AddUpdateOrDeleteCase(c, Who, 5))
        Assert.Empty(dal.RetrieveCases(c.CaseID))
    End Sub

    <Fact>
    Public Sub J2_11_Gadgets_AndTheirDataStreamBindings()
        Dim dal As New GadgetDAL()
        Dim p As [Property] = NewProperty("gp" & NewTag())
        Dim s As DataStream = NewStream(p.PropertyID, 0, "gs" & NewTag())
        Dim g As New Gadget With {.GadgetName = "gauge" & NewTag(), .PropertyID = p.PropertyID}
        Assert.True(dal.AddUpdateOrDeleteGadget(g, Who, 1))
        ' The binding's fields live on the gadget object. The binding write reads them and writes
        ' GadgetDataStreamsID back.
        g.DataStreamID = s.DataStreamID
        g.Position = 2
        g.Format = "0.0"
        Assert.True(dal.AddUpdateOrDeleteGadgetDatastreams(g, Who, 1))
        Assert.True(g.GadgetDataStreamsID > 0)

        ' The gadget read includes its binding, so DataStreamID and Format come back on the same
        ' object.
        Dim read As Gadget = Assert.Single(dal.RetreiveGadgets(PropertyID:=p.PropertyID))
        Assert.Equal(g.GadgetName, read.GadgetName)
        Assert.Equal(g.GadgetDataStreamsID, read.GadgetDataStreamsID)
        Assert.Equal(s.DataStreamID, read.DataStreamID)
        Assert.Equal("0.0", read.Format)

        g.GadgetName = "dial" & NewTag()
        Assert.True(dal.AddUpdateOrDeleteGadget(g, Who, 2))
        ' Action 3 on the binding removes only the binding; the gadget remains, with
        ' GadgetDataStreamsID 0.
        Assert.True(dal.AddUpdateOrDeleteGadgetDatastreams(g, Who, 3))
        read = Assert.Single(dal.RetreiveGadgets(g.GadgetID))
        Assert.Equal(g.GadgetName, read.GadgetName)
        Assert.Equal(0, read.GadgetDataStreamsID)
        ' Deleting the gadget itself empties the retrieve by its key.
        Assert.True(dal.AddUpdateOrDeleteGadget(g, Who, 3))
        Assert.Empty(dal.RetreiveGadgets(g.GadgetID))
    End Sub

    <Fact>
    Public Sub J2_12_DataStreams_WithParameters()
        Dim dal As New DataStreamsDAL()
        Dim userID As Integer = NewUserID()
        Dim p As [Property] = NewProperty("dp" & NewTag())
        Dim s As DataStream = NewStream(p.PropertyID, 0, "ds" & NewTag(), userID)
        Dim other As DataStream = NewStream(p.PropertyID, 0, "ds" & NewTag())
        ' Only the first stream gets parameters, so the other must come back with an empty list.
        SetSource(s.DataStreamID, "icd.SumDataStreamReadings", "@DataStreamName", "STRING", "x", "@Decimals", "INTEGER", "2")

        Dim list As List(Of DataStream) = dal.RetrieveDataStreams(PropertyID:=p.PropertyID)
        ' Streams come back in key order, which here is creation order.
        Assert.Equal({s.DataStreamID, other.DataStreamID}, list.Select(Function(x) x.DataStreamID).ToArray())
        Assert.Equal(2, list(0).Parameters.Count)
        Assert.Empty(list(1).Parameters)
        ' The UserID filter matches the owner given at creation.
        Assert.Equal(s.DataStreamID, Assert.Single(dal.RetrieveDataStreams(UserID:=userID)).DataStreamID)

        Dim one As DataStream = dal.RetreiveDataStream(s.DataStreamID)
        Assert.Equal("icd.SumDataStreamReadings", one.DataStreamMethodName)
        ' Parameters come back in the order they were inserted.
        Assert.Equal({"@DataStreamName", "@Decimals"}, one.Parameters.Select(Function(x) x.ParameterName).ToArray())

        ' NearestDateTime: each stream with its latest reading at or before that time.
        AddReading(s.DataStreamID, 4D)
        ' A time one minute ahead includes the reading just added. A day back is before any
        ' reading, so the stream still comes back, with Value 0 rather than no row.
        Assert.Equal(4D, dal.RetrieveDataStreams(s.DataStreamID, NearestDateTime:=DateTime.Now.AddMinutes(1))(0).Value)
        Assert.Equal(0D, dal.RetrieveDataStreams(s.DataStreamID, NearestDateTime:=DateTime.Now.AddDays(-1))(0).Value)

        s.DataStreamDesc = "new desc"
        Assert.True(dal.AddUpdateOrDeleteDatastream(s, Who, 2))
        Assert.Equal("new desc", dal.RetreiveDataStream(s.DataStreamID).DataStreamDesc)
        Assert.True(dal.AddUpdateOrDeleteDatastream(other, Who, 3))
        ' After deletion, RetreiveDataStream gives an object with ID 0 instead of Nothing.
        Assert.Equal(0, dal.RetreiveDataStream(other.DataStreamID).DataStreamID)
    End Sub

    <Fact>
    Public Sub J2_13_Acquisition_StreamsDue_AndALiveValueFromThePropertyServer()
        Dim dal As New DataStreamsDAL()
        Dim u As String = NewTag()
        Dim p As [Property] = NewProperty("ap" & u)
        Dim loc As Integer = NewLocation(p.PropertyID, "A" & u)
        Dim source As DataStream = NewStream(p.PropertyID, loc, "src" & u)
        Dim due As DataStream = NewStream(p.PropertyID, loc, "due" & u)
        ' @FromDateTime is written in the sortable "s" format, yyyy-MM-ddTHH:mm:ss. The FLOAT
        ' parameter is stored but not used in the value read.
        SetSource(due.DataStreamID, "icd.SumDataStreamReadings", "@DataStreamName", "STRING", source.DataStreamName,
                  "@FromDateTime", "DATETIME", DateTime.Now.AddHours(-1).ToString("s"), "@LocationID", "INTEGER", CStr(loc), "@Other", "FLOAT", "1")
        Dim fresh As DataStream = NewStream(p.PropertyID, loc, "fresh" & u)
        SetSource(fresh.DataStreamID, "icd.SumDataStreamReadings")
        ' The fresh stream's reading was taken within the 300-second interval, so it is not yet
        ' due. The source stream has no procedure and is not listed either.
        AddReading(fresh.DataStreamID, 1D)

        Dim toUpdate As List(Of DataStream) = dal.RetreiveDataStreamsToBeUpdated(loc)
        Dim d As DataStream = Assert.Single(toUpdate)
        Assert.Equal(due.DataStreamID, d.DataStreamID)
        ' All four stored parameters are loaded, including the FLOAT one.
        Assert.Equal(4, d.Parameters.Count)

        AddReading(source.DataStreamID, 10D)
        AddReading(source.DataStreamID, 2.25D)
        Dim used As String = ""
        ' used is passed ByRef and receives the parameter string that was sent.
        Dim value As Decimal = dal.RetreiveDataStreamsValueFromSQLServer(p, d, used)
        ' The readings added after @FromDateTime sum to 10 + 2.25 = 12.25.
        Assert.Equal(12.25D, value)
        ' Each parameter is put in front; a type not handled (FLOAT) is skipped.
        Assert.StartsWith("@LocationID='" & loc & "',@FromDateTime=", used)
        Assert.EndsWith("@DataStreamName='src" & u & "',", used)
        Assert.DoesNotContain("@Other", used)

        ' After the interval is shortened the fresh stream's reading is old enough to be due again.
        Assert.True(New LocationDAL().UpdateLocationSettings(loc, 0))
        Assert.Equal(2, dal.RetreiveDataStreamsToBeUpdated(loc).Count)
        ' A one-day interval again leaves this location's streams not due on later passes.
        Assert.True(New LocationDAL().UpdateLocationSettings(loc, 86400))
    End Sub

    <Fact>
    Public Sub J2_14_History_RecordAndList()
        Dim dal As New DataStreamsHistoryDAL()
        Dim p As [Property] = NewProperty("hp" & NewTag())
        Dim loc As Integer = NewLocation(p.PropertyID, "H")
        Dim s As DataStream = NewStream(p.PropertyID, loc, "hs" & NewTag())
        ' ForceUpdate and the location are given explicitly here, unlike AddReading.
        Dim h As New DataStreamHistory With {.DataStreamID = s.DataStreamID, .LocationID = loc, .Value = 12.5D, .ForceUpdate = True}
        Assert.True(dal.AddDataStreamHistory(h, Who, "@A='1',"))
        AddReading(s.DataStreamID, 13.25D)

        ' Filtering by stream and location gives both rows in the order they were added.
        Dim rows As List(Of DataStreamHistory) = dal.RetrieveDataStreamsHistory(s.DataStreamID, LocationID:=loc)
        Assert.Equal({12.5D, 13.25D}, rows.Select(Function(x) x.Value).ToArray())
        Assert.Equal("@A='1',", rows(0).ParametersUsed)
        ' A reading sent without a location is taken at its stream's location.
        Assert.Equal(loc, rows(1).LocationID)
        ' RetrievedDateTime gives only the latest reading at or before that time: 13.25.
        Assert.Equal(13.25D, Assert.Single(dal.RetrieveDataStreamsHistory(s.DataStreamID, RetrievedDateTime:=DateTime.Now.AddMinutes(1))).Value)
        ' A start five minutes ahead is after both readings.
        Assert.Empty(dal.RetrieveDataStreamsHistory(s.DataStreamID, RetrievedDateTimeStart:=DateTime.Now.AddMinutes(5)))
        ' A range from an hour back to five minutes ahead covers both readings.
        Assert.Equal(2, dal.RetrieveDataStreamsHistory(s.DataStreamID, RetrievedDateTimeStart:=DateTime.Now.AddHours(-1), RetrievedDateTimeEnd:=DateTime.Now.AddMinutes(5)).Count)
    End Sub

#End Region

#Region "Rules, branches and error paths"

    <Fact>
    Public Sub Writes_ReportAProcedureErrorAsFalse_WithTheErrorNumber_AndZeroRowsAsFalse()
        ' A note on a case that does not exist: the foreign-key error comes back in the status row.
        Dim errorId As Integer = 0
        ' A case key that no test creates.
        Dim note As New CaseNote With {.CaseID = Long.MaxValue - 1, .UserID = 1, .Note = "orphan"}
        ' The optional fourth argument is ByRef and receives the error number from the procedure's
        ' status row.
        Assert.False(New CaseDAL().AddUpdateOrDeleteCaseNotes(note, Who, 1, errorId))
        Assert.Equal(547, errorId)
        ' NoteID stays 0, because no key is written back on failure.
        Assert.Equal(0L, note.NoteID)

        ' An action the procedure does not know.
        errorId = 0
        ' Action 9 is outside the actions the tests use (1, 2, 3 and 5).
        Assert.False(New ViewDAL().AddUpdateOrDeleteView(New View With {.ViewName = "x"}, Who, 9, errorId))
        Assert.Equal(50001, errorId)

        ' No row touched: False, and ErrorId keeps the caller's value.
        errorId = -7
        ' An update of a key no test creates changes zero rows.
        Assert.False(New ThresholdDAL().AddUpdateOrDeleteThreshold(New Threshold With {.ThresholdID = Integer.MaxValue, .Name = "none"}, Who, 2, errorId))
        Assert.Equal(-7, errorId)
        ' Zero changed rows gives False for the location update and the property delete as well.
        Assert.False(New LocationDAL().UpdateLocationSettings(Integer.MaxValue, 60))
        Assert.False(New PropertyDAL().AddUpdateOrDeleteProperty(New [Property] With {.PropertyID = Integer.MaxValue}, 3, Who))
    End Sub

    <Fact>
    Public Sub Writes_ThatSwallowTheirFailures_GiveFalse()
        ' Gadget writes and the history write log and return False instead of throwing.
        Dim errorId As Integer = 0
        ' Keys no test creates, so the binding has no gadget or stream to point to.
        Dim g As New Gadget With {.GadgetID = Integer.MaxValue, .DataStreamID = Integer.MaxValue, .Position = 1}
        Assert.False(New GadgetDAL().AddUpdateOrDeleteGadgetDatastreams(g, Who, 1, errorId))
        ' The failure is caught inside, but the error number still reaches errorId.
        Assert.Equal(547, errorId)
        Assert.Equal(0, g.GadgetDataStreamsID)
        ' A history row for a stream that does not exist gives False rather than an exception.
        Assert.False(New DataStreamsHistoryDAL().AddDataStreamHistory(New DataStreamHistory With {.DataStreamID = Long.MaxValue, .Value = 1D}, Who, ""))
    End Sub

    <Fact>
    Public Sub Writes_GiveTheNewIdentityBackOnInsertOnly_AndAction5SendsOnlyTheKey()
        Dim dal As New SnapshotChoiceDAL()
        Dim userID As Integer = NewUserID()
        ' Text members are set to empty strings for the insert and the update; only the action 5
        ' call leaves them Nothing.
        Dim c As New SnapshotChoice With {.Name = "id", .UserID = userID, .StartDateTime = DateTime.Today, .EndDateTime = DateTime.Today,
                                          .DatastreamName = "", .LocationName = "", .DayOfWeekName = "", .StartTime = "", .EndTime = ""}
        Assert.True(dal.AddUpdateOrDeleteSnapshotChoice(c, Who, 1))
        Dim first As Integer = c.SnapshotChoiceID
        Assert.True(first > 0)
        Dim copy As New SnapshotChoice With {.SnapshotChoiceID = first, .Name = "id2", .UserID = userID, .StartDateTime = DateTime.Today, .EndDateTime = DateTime.Today,
                                             .DatastreamName = "", .LocationName = "", .DayOfWeekName = "", .StartTime = "", .EndTime = ""}
        Assert.True(dal.AddUpdateOrDeleteSnapshotChoice(copy, Who, 2))
        ' An update writes no new key, so the copy keeps the key it was given.
        Assert.Equal(first, copy.SnapshotChoiceID)
        ' Action 5 deletes by the key alone; the other members (here Nothing) are not sent.
        Assert.True(dal.AddUpdateOrDeleteSnapshotChoice(New SnapshotChoice With {.SnapshotChoiceID = first}, Who, 5))
        Assert.Empty(dal.RetrieveSnapshotChoices(userID))
    End Sub

    <Fact>
    Public Sub Retrieves_LeaveUnsetFiltersOff_AndUsersGiveNothingWhenNoneMatch()
        Dim dal As New ICDataFlowHandler.UserDAL()
        ' When no user matches, RetrieveUsers gives Nothing, while the other retrieves in this
        ' class give empty lists.
        Assert.Null(dal.RetrieveUsers(FilterUserName:="nobody" & NewTag()))
        ' Active users by default; disabled ones only when asked for.
        Dim name As String = "off" & NewTag()
        NewUser(name, "Disabled")
        ' The default filters return active users only, so a Disabled user is not found.
        Assert.Null(dal.RetrieveUsers(FilterUserName:=name))
        Assert.Equal(name, Assert.Single(dal.RetrieveUsers(FilterUserName:=name, ActiveUsers:=False, DisableUsers:=True)).Username)

        ' MinValue filters are left off: every stream of the property comes back.
        Dim p As [Property] = NewProperty("f" & NewTag())
        NewStream(p.PropertyID, 0, "a")
        NewStream(p.PropertyID, 0, "b")
        ' Integer.MinValue in the first two positions marks those filters as unset, so only the
        ' property filter applies. The short names "a" and "b" need no tag because the property
        ' keeps them apart.
        Assert.Equal(2, New DataStreamsDAL().RetrieveDataStreams(Integer.MinValue, Integer.MinValue, p.PropertyID).Count)
        ' No gadget was created for this property.
        Assert.Empty(New GadgetDAL().RetreiveGadgets(PropertyID:=p.PropertyID))
    End Sub

    <Fact>
    Public Sub LiveValue_IsTheOnlyRowsFirstCell_ZeroForNoneOrSeveralRows_AndAFailureThrows()
        Dim dal As New DataStreamsDAL()
        Dim p As [Property] = NewProperty("lv" & NewTag())
        ' Two locations, so filtering by location gives one row and filtering by property gives
        ' two.
        Dim loc1 As Integer = NewLocation(p.PropertyID, "one")
        NewLocation(p.PropertyID, "two")
        Dim used As String = ""
        ' icd.RetrieveLocations serves as a row source. The lower-case "integer" type is still
        ' sent, so type names are matched without regard to case.
        Dim oneRow As New DataStream With {.DataStreamMethodName = "icd.RetrieveLocations",
            .Parameters = New List(Of DataStreamParameter) From {New DataStreamParameter With {.ParameterName = "@LocationID", .ParameterType = "integer", .ParameterValue = CStr(loc1)}}}
        ' With exactly one row, the value is that row's first cell, here the location key as a
        ' Decimal.
        Assert.Equal(CDec(loc1), dal.RetreiveDataStreamsValueFromSQLServer(p, oneRow, used))
        Dim twoRows As New DataStream With {.DataStreamMethodName = "icd.RetrieveLocations",
            .Parameters = New List(Of DataStreamParameter) From {New DataStreamParameter With {.ParameterName = "@PropertyID", .ParameterType = "INTEGER", .ParameterValue = CStr(p.PropertyID)}}}
        ' This overload takes a connection string instead of a property. Two rows give 0.
        Assert.Equal(0D, dal.RetreiveDataStreamsValueFromSQLServer(twoRows, used, ConnStr))
        Dim noRows As New DataStream With {.DataStreamMethodName = "icd.RetrieveLocations",
            .Parameters = New List(Of DataStreamParameter) From {New DataStreamParameter With {.ParameterName = "@LocationID", .ParameterType = "INTEGER", .ParameterValue = "-5"}}}
        ' This overload takes neither a property nor a connection string. A location key of -5
        ' matches no row, so the value is 0.
        Assert.Equal(0D, dal.RetreiveDataStreamsValueFromSQLServer(noRows, used))

        ' A parameter the procedure does not have fails, and the failure reaches the caller.
        Dim bad As New DataStream With {.DataStreamMethodName = "icd.RetrieveLocations",
            .Parameters = New List(Of DataStreamParameter) From {New DataStreamParameter With {.ParameterName = "@NoSuchParameter", .ParameterType = "STRING", .ParameterValue = "x"}}}
        ' ThrowsAny passes for any exception type, so the test checks only that the failure is
        ' raised, not what kind it is.
        Assert.ThrowsAny(Of Exception)(Function() dal.RetreiveDataStreamsValueFromSQLServer(p, bad, used))
    End Sub

#End Region

End Class
