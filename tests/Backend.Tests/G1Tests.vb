Imports System.IO
Imports ZenlaFen.ALRIRIX.EmployeesHandler
Imports ZenlaFen.ALRIRIX.ExpressPayReservationHandler
Imports ZenlaFen.ALRIRIX.ReportsHandler
Imports ZenlaFen.ALRIRIX.SessionHandler
Imports ZenlaFen.ALRIRIX.ValetPleaseHandler

''' <summary>
''' Group 1 jobs against the SQL Server stand-in: employees (J1.1-J1.12), then the error log,
''' expired tickets, master vehicles, sessions, companies, ValetPlease and reports (J1.13-J1.29).
''' Every test writes its own rows, told apart by a fresh tag, so reruns on one database pass.
''' </summary>
Public Class G1Tests

    ''' <summary>
    ''' This is the user passed to the writes that take one. Its Username is what the time-edit log
    ''' and the interface audit report later show as "g1tester".
    ''' </summary>
    Private Shared ReadOnly User As New AuthenticatedUserInformation With {.UserID = 1, .Username = "g1tester"}

    ''' <summary>The current time cut to the minute (SmallDateTime keeps no seconds).</summary>
    Private Shared Function Minute(Optional hoursBack As Double = 0) As DateTime
        ' Dropping the seconds lets a value written and read back compare equal. hoursBack may be
        ' fractional: at 10:42:37, Minute(1.5) gives 9:12:00.
        Dim t = Now.AddHours(-hoursBack)
        Return New DateTime(t.Year, t.Month, t.Day, t.Hour, t.Minute, 0)
    End Function

    Private Shared Function AddEmployee(tag As String, Optional available As Boolean = True, Optional typeID As Integer = 0,
                                        Optional userID As Integer = 0) As Employee
        ' EmployeeNumber, FirstName and LastName all carry the tag, so a lookup by number or name
        ' finds just this employee.
        Dim e As New Employee With {.EmployeeNumber = "N" & tag, .FirstName = "First" & tag, .LastName = "Last" & tag,
            .Title = "Valet", .City = "Reno", .StartDate = Today, .IsAvailable = available, .EmployeeTypeID = typeID, .UserID = userID}
        ' Create has to fill EmployeeID on the passed object, because every caller goes on to use
        ' that ID.
        Assert.True(New EmployeesDAL().AddUpdateOrDeleteEmployee(e, Enums.ABCAction.Create))
        Assert.True(e.EmployeeID > 0)
        Return e
    End Function

    Private Shared Function ClockIn(employeeID As Integer, locationID As Integer, start As DateTime) As EmployeeTime
        Dim t As New EmployeeTime With {.EmployeeID = employeeID, .LocationID = locationID, .StartDateTime = start, .AreaID = 1}
        ' The last argument selects the write: 1 adds, 2 updates and 3 deletes. The action, shift
        ' and time DALs below all use this numbering.
        Assert.True(New EmployeeTimeDAL().AddUpdateOrDeleteEmployeeTime(t, User, 1))
        Return t
    End Function

    Private Shared Sub AddAction(employeeID As Integer, actionType As Integer, Optional parkingTransID As Integer = 0,
                                 Optional at As DateTime = Nothing)
        ' A ParkingTransID of 0 is replaced by NewId(), so each action gets its own ticket unless
        ' a test links several actions to one. Leaving out at leaves ActionDateTime at
        ' DateTime.MinValue.
        Dim a As New EmployeeActions With {.EmployeeID = employeeID, .ActionType = actionType,
            .ParkingTransID = If(parkingTransID = 0, NewId(), parkingTransID), .ActionDateTime = at}
        Assert.True(New EmployeeActionsDAL().AddUpdateOrDeleteEmployeeActions(a, User, 1))
    End Sub

#Region "J1.1-J1.12 Employees"

    <Fact>
    Public Sub J1_1_EmployeeActions_AddUpdateDelete_SeenInTheList()
        Dim dal As New EmployeeActionsDAL()
        Dim empID = NewId(), at = Minute(1)
        Dim a As New EmployeeActions With {.EmployeeID = empID, .ParkingTransID = 4321, .ActionType = 1, .ActionDateTime = at}
        ' The add has to set EmployeeActionID on the object, and the later update and delete use
        ' that key.
        Assert.True(dal.AddUpdateOrDeleteEmployeeActions(a, User, 1))
        Assert.True(a.EmployeeActionID > 0)

        Dim found = Assert.Single(dal.RetrieveEmployeeActions(a.EmployeeActionID))
        ' One tuple compares all four fields in a single assertion. ActionType reads back as a
        ' Decimal, hence 1D.
        Assert.Equal(Tuple.Create(empID, 4321, 1D, at), Tuple.Create(found.EmployeeID, found.ParkingTransID, found.ActionType, found.ActionDateTime))

        a.ActionType = 2
        Assert.True(dal.AddUpdateOrDeleteEmployeeActions(a, User, 2))
        ' Reading by EmployeeID (a named argument) instead of by key shows that the update changed
        ' the existing row. Single would fail if a second row had been added.
        Assert.Equal(2D, Assert.Single(dal.RetrieveEmployeeActions(EmployeeID:=empID)).ActionType)

        ' The delete passes Nothing for the user, so the delete path has to work without one.
        Assert.True(dal.AddUpdateOrDeleteEmployeeActions(a, Nothing, 3))
        Assert.Empty(dal.RetrieveEmployeeActions(a.EmployeeActionID))
    End Sub

    <Fact>
    Public Sub J1_2_ShiftDefinitions_AddUpdateDelete_SeenInTheList()
        Dim dal As New EmployeeShiftsDAL()
        Dim tag = NewTag()
        ' StartTime and EndTime are plain strings and have to round-trip unchanged.
        Dim s As New EmployeeShift With {.StartTime = "06:00", .EndTime = "14:00", .Description = "Morning " & tag}
        Assert.True(dal.AddUpdateOrDeleteEmployeeShift(s, User, 1))
        Assert.True(s.ShiftNumber > 0)
        Dim found = Assert.Single(dal.RetrieveEmployeeShifts(s.ShiftNumber))
        Assert.Equal(Tuple.Create("06:00", "14:00", "Morning " & tag), Tuple.Create(found.StartTime, found.EndTime, found.Description))

        s.Description = "Early " & tag
        Assert.True(dal.AddUpdateOrDeleteEmployeeShift(s, User, 2))
        ' Called with no key, RetrieveEmployeeShifts lists every shift, so the check picks this
        ' one by ShiftNumber and description.
        Assert.Contains(dal.RetrieveEmployeeShifts(), Function(x) x.ShiftNumber = s.ShiftNumber AndAlso x.Description = "Early " & tag)

        Assert.True(dal.AddUpdateOrDeleteEmployeeShift(s, Nothing, 3))
        Assert.Empty(dal.RetrieveEmployeeShifts(s.ShiftNumber))
    End Sub

    <Fact>
    Public Sub J1_3_TimeRecords_AddUpdateDelete_ListFilterAndByEmployee()
        Dim dal As New EmployeeTimeDAL()
        Dim empID = NewId(), start = Minute(3)
        Dim t As New EmployeeTime With {.EmployeeID = empID, .LocationID = 7, .ShiftNumber = 2, .StartDateTime = start,
            .TotalParks = 4, .TotalPulls = 3, .AreaID = 5, .Tips = 12.5}
        ' The add has to fill ShiftID, which serves as the time record's key from here on.
        Assert.True(dal.AddUpdateOrDeleteEmployeeTime(t, User, 1))
        Assert.True(t.ShiftID > 0)

        Dim found = Assert.Single(dal.RetrieveEmployeeTime(t.ShiftID))
        Assert.Equal(Tuple.Create(empID, 7, start, 4, 3, 12.5), Tuple.Create(found.EmployeeID, found.LocationID, found.StartDateTime, found.TotalParks, found.TotalPulls, found.Tips))
        ' No EndDateTime was set, so it reads back as DateTime.MinValue.
        Assert.Equal(DateTime.MinValue, found.EndDateTime)
        ' The third argument picks the view. A record with no EndDateTime shows under "Open" and
        ' not under "Closed".
        Assert.Equal(t.ShiftID, Assert.Single(dal.RetrieveEmployeeTimeByFilter("EmployeeID", empID.ToString(), "Open")).ShiftID)
        Assert.Empty(dal.RetrieveEmployeeTimeByFilter("EmployeeID", empID.ToString(), "Closed"))

        ' Clocking out is an update; the record then shows under the closed view.
        t.EndDateTime = Minute()
        t.TotalWorkHours = 3
        ' The update carries the new EndDateTime and TotalWorkHours. After it, the record moves to
        ' the "Closed" view with the end time intact.
        Assert.True(dal.AddUpdateOrDeleteEmployeeTime(t, User, 2))
        Assert.Equal(t.EndDateTime, Assert.Single(dal.RetrieveEmployeeTimeByFilter("EmployeeID", empID.ToString(), "Closed")).EndDateTime)
        Dim byEmployee = dal.RetrieveEmployeeTimeByEmployeeID(empID)
        ' RetrieveEmployeeTimeByEmployeeID gives one record, not a list, and it gives Nothing once
        ' the employee has none, as checked after the delete.
        Assert.Equal(Tuple.Create(t.ShiftID, 3.0), Tuple.Create(byEmployee.ShiftID, byEmployee.TotalWorkHours))

        Assert.True(dal.AddUpdateOrDeleteEmployeeTime(t, Nothing, 3))
        Assert.Empty(dal.RetrieveEmployeeTime(t.ShiftID))
        Assert.Null(dal.RetrieveEmployeeTimeByEmployeeID(empID))
    End Sub

    <Fact>
    Public Sub J1_4_TimeEditLog_EntryReadBackWithItsTimeRecord_UnsetDateLoggedAsEmpty()
        Dim dal As New EmployeeTimeDAL()
        Dim t = ClockIn(NewId(), 1, Minute(2))
        ' PreviousValue is the text of DateTime.MinValue. The read-back below expects an empty
        ' PreviousValue, so the log write stores that unset date as empty.
        Assert.True(dal.AddEmployeeTimeLog(New EmployeeTimeLog With {.ShiftID = t.ShiftID, .FieldChange = "EndDateTime",
            .PreviousValue = "1/1/0001 12:00:00 AM", .NewValue = "12/15/2026 5:00 PM", .Reason = "Forgot to clock out"}, User))

        ' The log entries come back as a DataTable on the time record's EmployeeTimeLogs, not
        ' through a separate call.
        Dim logs = Assert.Single(dal.RetrieveEmployeeTime(t.ShiftID)).EmployeeTimeLogs
        Dim row = Assert.Single(logs.Rows.Cast(Of DataRow)())
        ' The column is FieldChanged although the object's property is FieldChange. Username comes
        ' from the user passed to AddEmployeeTimeLog, not from the log object.
        Assert.Equal({"EndDateTime", "", "12/15/2026 5:00 PM", "Forgot to clock out", "g1tester"},
                     {row("FieldChanged"), row("PreviousValue"), row("NewValue"), row("Reason"), row("Username")})
    End Sub

    <Fact>
    Public Sub J1_5_ClockedInByLocation_ListsOpenTimeRecordsOnly()
        Dim dal As New EmployeeTimeDAL()
        Dim e = AddEmployee(NewTag())
        Dim t = ClockIn(e.EmployeeID, 9, Minute(1))
        ' The lambda queries again on each call, so the same check runs before and after clocking
        ' out. The list covers every clocked-in employee, so the rows are cut down to this one.
        Dim rowsOf = Function() dal.RetrieveEmployeesClockedInByLocation().Rows.Cast(Of DataRow)().
            Where(Function(r) CInt(r("EmployeeID")) = e.EmployeeID).ToList()
        Dim row = Assert.Single(rowsOf())
        Assert.Equal(Tuple.Create(9, e.LastName), Tuple.Create(CInt(row("LocationID")), CStr(row("LastName"))))

        t.EndDateTime = Minute()
        ' Giving the time record an end time closes it, and the employee then drops out of the
        ' clocked-in list.
        Assert.True(dal.AddUpdateOrDeleteEmployeeTime(t, User, 2))
        Assert.Empty(rowsOf())
    End Sub

    <Fact>
    Public Sub J1_6_EmployeeTypes_AddUpdateDelete_SeenInTheList()
        Dim dal As New EmployeeTypesDAL()
        Dim tag = NewTag()
        Dim t As New EmployeeType With {.EmployeeTypeDesc = "Cashier " & tag, .Cashier = True, .IsOpenGate = True}
        ' This DAL takes Enums.ActionsEnum members instead of the plain 1, 2 and 3 used by the
        ' other employee DALs.
        Assert.True(dal.AddUpdateOrDeleteEmployeeType(t, User, Enums.ActionsEnum.Add))
        Assert.True(t.EmployeeTypeID > 0)
        Dim found = Assert.Single(dal.RetrieveEmployeeTypes(t.EmployeeTypeID))
        ' IsRequiredTicket was not set on the add, so it reads back False.
        Assert.Equal(Tuple.Create("Cashier " & tag, True, True, False), Tuple.Create(found.EmployeeTypeDesc, found.Cashier, found.IsOpenGate, found.IsRequiredTicket))

        t.IsRequiredTicket = True
        Assert.True(dal.AddUpdateOrDeleteEmployeeType(t, User, Enums.ActionsEnum.Update))
        Assert.True(dal.RetrieveEmployeeTypes().Single(Function(x) x.EmployeeTypeID = t.EmployeeTypeID).IsRequiredTicket)

        Assert.True(dal.AddUpdateOrDeleteEmployeeType(t, Nothing, Enums.ActionsEnum.Delete))
        Assert.Empty(dal.RetrieveEmployeeTypes(t.EmployeeTypeID))
    End Sub

    <Fact>
    Public Sub J1_7_FindAndListEmployees_EveryFormFindsTheNewOne()
        Dim dal As New EmployeesDAL()
        Dim tag = NewTag()
        Dim typeID = NewId()
        ' The employee gets a type ID of its own, so RetrieveEmployeesByEmployeeType returns
        ' exactly this one.
        Dim e = AddEmployee(tag, typeID:=typeID)

        Assert.Contains(dal.RetrieveEmployees(), Function(x) x.EmployeeID = e.EmployeeID)
        Assert.Contains(dal.RetrieveEmployeesDT().Rows.Cast(Of DataRow)(), Function(r) CInt(r("EmployeeID")) = e.EmployeeID)
        Assert.Equal(e.LastName, dal.RetrieveEmployee(e.EmployeeID).LastName)
        Assert.Equal(e.EmployeeID, Assert.Single(dal.RetrieveEmployeesByEmployeeType(typeID)).EmployeeID)
        ' The filter value begins "last" while the stored name begins "Last", so the filter
        ' ignores case. A different prefix finds nothing.
        Assert.Equal(e.EmployeeID, Assert.Single(dal.RetrieveEmployeesByFilter("LastName", "last" & tag)).EmployeeID)
        Assert.Empty(dal.RetrieveEmployeesByFilter("LastName", "Other" & tag))
        Assert.Equal(e.EmployeeID, dal.LookupEmployeeByEmployeeNumber("N" & tag).EmployeeID)
        Assert.Contains(dal.RetrieveEmployeesForSearch(), Function(x) x.EmployeeID = e.EmployeeID AndAlso x.FirstName = e.FirstName)

        Dim count = -1
        ' count is passed by reference and receives the number of matches: 1 here.
        Dim dt = dal.RetrieveEmployees("Last" & tag, "First", "", -1, -1, "", "", 1, 20, "", "", count)
        Assert.Equal(e.EmployeeID, CInt(Assert.Single(dt.Rows.Cast(Of DataRow)())("EmployeeID")))
        Assert.Equal(1, count)
        ' When nothing matches, this overload returns Nothing rather than an empty table, and it
        ' still resets count from 1 to 0.
        Assert.Null(dal.RetrieveEmployees("Last" & tag, "Nobody", "", -1, -1, "", "", 1, 20, "", "", count))
        Assert.Equal(0, count)
    End Sub

    <Fact>
    Public Sub J1_8_AvailableAndClockedInEmployees()
        Dim dal As New EmployeesDAL()
        Dim free = AddEmployee(NewTag())
        Dim busy = AddEmployee(NewTag(), available:=False)
        ' Only employees with IsAvailable set appear as available.
        Assert.Contains(dal.RetrieveAvailableEmployees(), Function(x) x.EmployeeID = free.EmployeeID)
        Assert.DoesNotContain(dal.RetrieveAvailableEmployees(), Function(x) x.EmployeeID = busy.EmployeeID)

        ' Being clocked in depends on an open time record, not on availability: the unavailable
        ' employee appears only after ClockIn.
        Assert.DoesNotContain(dal.RetrieveClockedInEmployees(), Function(x) x.EmployeeID = busy.EmployeeID)
        ClockIn(busy.EmployeeID, 1, Minute(1))
        Assert.Contains(dal.RetrieveClockedInEmployees(), Function(x) x.EmployeeID = busy.EmployeeID)
    End Sub

    <Fact>
    Public Sub J1_9_EmployeeUpdateDelete_AndEmployeeNumberDuplicateCheck()
        Dim dal As New EmployeesDAL()
        Dim tag = NewTag()
        Dim e = AddEmployee(tag)
        Dim dt As DataTable = Nothing
        ' The call returns True when the number belongs to an employee other than the given ID,
        ' and 0 excludes nobody. dt is filled by reference with the matching row.
        Assert.True(dal.RetrieveEmployeeByNumber(e.EmployeeNumber, 0, dt))
        Assert.Equal(e.EmployeeID, CInt(dt.Rows(0)("EmployeeID")))
        ' Excluding the employee's own ID gives False, so an edit that keeps the employee's own
        ' number is not reported as a duplicate.
        Assert.False(dal.RetrieveEmployeeByNumber(e.EmployeeNumber, e.EmployeeID, dt))
        ' An unknown number gives False and leaves dt as Nothing.
        Assert.False(dal.RetrieveEmployeeByNumber("X" & tag, 0, dt))
        Assert.Null(dt)

        e.Title = "Captain"
        e.EndDate = Today.AddDays(30)
        Assert.True(dal.AddUpdateOrDeleteEmployee(e, Enums.ABCAction.Update))
        Dim found = dal.RetrieveEmployee(e.EmployeeID)
        ' The update has to keep StartDate while it writes the new Title and EndDate.
        Assert.Equal(Tuple.Create("Captain", Today.AddDays(30), Today), Tuple.Create(found.Title, found.EndDate, found.StartDate))

        ' Delete marks the employee deleted; DeletePhysically removes the row.
        Dim count = 0
        Assert.True(dal.AddUpdateOrDeleteEmployee(e, Enums.ABCAction.Delete))
        ' The default search status leaves out deleted employees. Passing
        ' EmployeeSearchStatus.Deleted on the next line finds this one again.
        Assert.Null(dal.RetrieveEmployees("Last" & tag, "", "", -1, -1, "", "", 1, 20, "", "", count))
        Assert.NotNull(dal.RetrieveEmployees("Last" & tag, "", "", -1, -1, "", "", 1, 20, "", "", count, EmployeeSearchStatus.Deleted))
        Assert.True(dal.RetrieveEmployee(e.EmployeeID).Delete)
        Assert.True(dal.AddUpdateOrDeleteEmployee(e, Enums.ABCAction.DeletePhysically))
        Assert.Null(dal.RetrieveEmployee(e.EmployeeID))

        ' An unset start date is left off, as the end date is.
        Dim noStart As New Employee With {.EmployeeNumber = "S" & tag}
        Assert.True(dal.AddUpdateOrDeleteEmployee(noStart, Enums.ABCAction.Create))
        ' The unset start date reads back as DateTime.MinValue, which shows the Create did not
        ' fail on that value.
        Assert.Equal(DateTime.MinValue, dal.RetrieveEmployee(noStart.EmployeeID).StartDate)
    End Sub

    <Fact>
    Public Sub J1_10_EmployeeIDFromSessionKey()
        Dim userID = NewId(), key = "K" & NewTag()
        Dim e = AddEmployee(NewTag(), userID:=userID)
        Assert.True(New SessionHandler.SessionKeysDAL().InsertSessionKey(userID.ToString(), key, ApplicationID:=3))
        ' The session key leads to the employee through its UserID. The lookup succeeds with
        ' application ID 3 or with none; another application ID or an unknown key gives 0, not an
        ' error.
        Assert.Equal(e.EmployeeID, New EmployeesDAL().RetrieveEmployeeIDBySessionKey(key, 3))
        Assert.Equal(e.EmployeeID, New EmployeesDAL().RetrieveEmployeeIDBySessionKey(key))
        Assert.Equal(0, New EmployeesDAL().RetrieveEmployeeIDBySessionKey(key, 4))
        Assert.Equal(0, New EmployeesDAL().RetrieveEmployeeIDBySessionKey("Unknown" & key))
    End Sub

    <Fact>
    Public Sub J1_11_CurrentNumberOfFronts_CountsRetrievalsSinceClockingIn()
        Dim dal As New EmployeesDAL()
        Dim e = AddEmployee(NewTag())
        ' A retrieval (type 2) dated two hours back comes before the clock-in at one hour back, so
        ' it is not counted.
        AddAction(e.EmployeeID, 2, at:=Minute(2))
        Assert.Equal(0, dal.RetrieveEmployeeCurrentNumberOfFronts(e.EmployeeID))
        ClockIn(e.EmployeeID, 1, Minute(1))
        AddAction(e.EmployeeID, 2)
        AddAction(e.EmployeeID, 2)
        AddAction(e.EmployeeID, 1)
        ' Of the three actions after clocking in, only the two of type 2 count, giving 2.
        Assert.Equal(2, dal.RetrieveEmployeeCurrentNumberOfFronts(e.EmployeeID))
    End Sub

    <Fact>
    Public Sub J1_12_PerformanceFigures_PerEmployeeAndPerHour()
        Dim dal As New PerformanceDAL()
        Dim hour = Now.Hour
        ' Hourly totals include every test's rows, so the current hour's counts are recorded
        ' first. The check below then looks for at least the added amount.
        Dim parkedBefore = If(dal.GetParkedVehiclesByHour().FirstOrDefault(Function(x) x.Hour = hour)?.TotalVehicles, 0)
        Dim retrievedBefore = If(dal.GetRetrievedVehiclesByHour().FirstOrDefault(Function(x) x.Hour = hour)?.TotalVehicles, 0)
        Dim e = AddEmployee(NewTag())
        Dim location = NewId()
        ClockIn(e.EmployeeID, location, Minute(1))
        Dim ticket = NewId()
        ' Type 1 actions count as parks and type 2 as retrievals: here two parks, and one
        ' retrieval of the first ticket.
        AddAction(e.EmployeeID, 1, ticket)
        AddAction(e.EmployeeID, 1)
        AddAction(e.EmployeeID, 2, ticket)

        Dim mine = dal.GetEmployeePerfomance().Single(Function(x) x.EmployeeID = e.EmployeeID)
        Assert.Equal(Tuple.Create(e.LastName, 2, 1), Tuple.Create(mine.LastName, mine.TotalParks, mine.TotalRetrievals))
        ' The location filter is a comma-separated list. One that holds this employee's location
        ' finds the employee; a list holding only another location does not.
        Assert.Contains(dal.GetEmployeePerfomance($"{location},1"), Function(x) x.EmployeeID = e.EmployeeID)
        Assert.DoesNotContain(dal.GetEmployeePerfomance((location - 1).ToString()), Function(x) x.EmployeeID = e.EmployeeID)
        ' If the hour rolled over during the test, the new rows belong to the next hour, so the
        ' hourly check is skipped.
        If Now.Hour = hour Then
            Assert.True(dal.GetParkedVehiclesByHour().Single(Function(x) x.Hour = hour).TotalVehicles >= parkedBefore + 2)
            Assert.True(dal.GetRetrievedVehiclesByHour().Single(Function(x) x.Hour = hour).TotalVehicles >= retrievedBefore + 1)
        End If
    End Sub

    <Fact>
    Public Sub EmployeeWrites_ErrorNumberNotZeroOrRowCountZero_GiveFalse()
        ' An unknown action makes the procedure answer ErrorNumber 50000, which EmployeesDAL hands back.
        Dim errorID = 0
        Dim e As New Employee With {.EmployeeNumber = "N" & NewTag(), .StartDate = Today}
        ' errorID is passed by reference and carries the procedure's error number out.
        Assert.False(New EmployeesDAL().AddUpdateOrDeleteEmployee(e, 9, errorID))
        Assert.Equal(50000, errorID)
        Assert.False(New EmployeeTypesDAL().AddUpdateOrDeleteEmployeeType(New EmployeeType With {.EmployeeTypeDesc = "x"}, User, 9))
        ' No row with the key: RowCount 0.
        Assert.False(New EmployeesDAL().AddUpdateOrDeleteEmployee(New Employee With {.EmployeeID = -5, .StartDate = Today}, Enums.ABCAction.Update))
        ' Each write here uses a negative key that matches no row, so each one returns False.
        Assert.False(New EmployeeActionsDAL().AddUpdateOrDeleteEmployeeActions(New EmployeeActions With {.EmployeeActionID = -5}, User, 3))
        Assert.False(New EmployeeShiftsDAL().AddUpdateOrDeleteEmployeeShift(New EmployeeShift With {.ShiftNumber = -5}, User, 2))
        Assert.False(New EmployeeTimeDAL().AddUpdateOrDeleteEmployeeTime(New EmployeeTime With {.ShiftID = -5}, User, 3))
        Assert.False(New EmployeeTimeDAL().AddEmployeeTimeLog(New EmployeeTimeLog With {.ShiftID = -5, .PreviousValue = "", .FieldChange = "x"}, User))
    End Sub

    <Fact>
    Public Sub EmployeeRetrieves_FilterOfMinusOneLeavesTheParameterOff()
        Dim empA = NewId(), empB = NewId()
        AddAction(empA, 1)
        AddAction(empB, 1)
        ' Called with no arguments, the method lists actions of every employee.
        Dim all = New EmployeeActionsDAL().RetrieveEmployeeActions()
        Assert.Contains(all, Function(x) x.EmployeeID = empA)
        Assert.Contains(all, Function(x) x.EmployeeID = empB)
        ' A key of -1 with an employee ID filters by employee alone.
        Assert.Equal(empA, Assert.Single(New EmployeeActionsDAL().RetrieveEmployeeActions(-1, empA)).EmployeeID)
        Dim t = ClockIn(empA, 1, Minute(1))
        ' With no arguments, RetrieveEmployeeTime also lists every record, including the new one.
        Assert.Contains(New EmployeeTimeDAL().RetrieveEmployeeTime(), Function(x) x.ShiftID = t.ShiftID)
    End Sub

    <Fact>
    Public Sub EmployeeRetrieves_FailureGivesNothing()
        ' A connection that cannot be opened makes each retrieve return Nothing instead of
        ' throwing.
        Assert.Null(New EmployeeShiftsDAL().RetrieveEmployeeShifts(-1, DeadConnection))
        Assert.Null(New EmployeeTypesDAL().RetrieveEmployeeTypes(-1, DeadConnection))
        Assert.Null(New EmployeesDAL().RetrieveEmployees(DeadConnection))
        Assert.Null(New EmployeesDAL().RetrieveClockedInEmployees(DeadConnection))
        Assert.Null(New EmployeeTimeDAL().RetrieveEmployeeTimeByEmployeeID(1, DeadConnection))
    End Sub

#End Region


#Region "J1.13-J1.29 Error log, tickets, vehicles, sessions, companies, ValetPlease, reports"

    <Fact>
    Public Sub J1_13_SaveError_WritesTheDatabaseLog_OrTheLocalFileWhenTheDatabaseFails()
        Dim tag = NewTag()
        Dim folder = Path.Combine(Path.GetTempPath(), "g1-" & tag)
        Directory.CreateDirectory(folder)
        Dim logFile = Path.Combine(folder, "errors.log")
        ' The constructor takes the connection string, the fallback log file, and the source and
        ' user ID stored with each entry, which read back as "G1Tests|42|".
        Using eh As New ErrorHandlerDAL(ConnectionHelper.DefaultConnectionString, logFile, "G1Tests", 42)
            ' The one-argument SaveError stores ErrorType 1 and no TransID.
            eh.SaveError("Plain " & tag)
            ' The full overload replaces the source with "Billing" and stores the TransID 777. The
            ' user 0 reads back as NULL.
            eh.SaveError(Now, Enums.ErrorType.GeneralError, "Full " & tag, "Billing", 0, 777L)
        End Using
        Assert.Equal("G1Tests|42|1|", Scalar("SELECT ErrorSource || '|' || UserID || '|' || ErrorType || '|' || COALESCE(TransID::text, '') FROM syst.ErrorLog WHERE ErrorDesc = @p0", "Plain " & tag))
        Assert.Equal("Billing||777", Scalar("SELECT ErrorSource || '|' || COALESCE(UserID::text, '') || '|' || TransID FROM syst.ErrorLog WHERE ErrorDesc = @p0", "Full " & tag))
        ' The database writes succeeded, so the fallback file was never created.
        Assert.False(File.Exists(logFile))

        ' The database can't be reached: each error becomes a line of the local file.
        Using eh As New ErrorHandlerDAL(DeadConnection, logFile)
            eh.SaveError("First " & tag, "Billing", 7)
            eh.SaveError("Second " & tag, "Gate")
        End Using
        Dim lines = File.ReadAllLines(logFile)
        Assert.Equal(2, lines.Length)
        ' Each line ends with the source, the message and the third argument. When that argument
        ' is left out it shows as 0.
        Assert.EndsWith(": Billing, First " & tag & ", 7", lines(0))
        Assert.EndsWith(": Gate, Second " & tag & ", 0", lines(1))
        Directory.Delete(folder, True)
        ' A connection the caller passes in stays open for the caller.
        Using conn As New SqlConnection(ConnectionHelper.DefaultConnectionString)
            conn.Open()
            ' With a connection the caller opened, SaveError writes through it and Dispose leaves
            ' it open.
            Using eh As New ErrorHandlerDAL(conn)
                eh.SaveError("Shared " & tag)
            End Using
            Assert.Equal(ConnectionState.Open, conn.State)
        End Using
        ' Neither the database nor a file: nothing is thrown.
        Using eh As New ErrorHandlerDAL(DeadConnection)
            ' SaveError swallows the failure of both the database and the file, so the test only
            ' needs it not to throw.
            eh.SaveError("Lost " & tag)
        End Using
    End Sub

    <Fact>
    Public Sub J1_14_ExpiringTickets_ListedUntilTheirSmsIsMarkedSent()
        Dim dal As New ExpiredTicketHandler.ExpiredTicketDAL()
        Dim tag = NewTag()
        ' The lambda inserts a transaction tagged through TicketNumber, expiring the given number
        ' of minutes from now, and returns its ParkingTransID.
        Dim seed = Function(minutes As Integer, phone As String) CLng(Scalar("INSERT INTO prk.ParkingTransactions (TicketNumber, Phone, ArrivalDateTime, ExpirationDateTime) VALUES (@p0, @p1, localtimestamp, localtimestamp + make_interval(mins => @p2)) RETURNING ParkingTransID", tag, phone, minutes))
        ' The ticket expiring in 120 minutes falls outside the expiry window and the one with no
        ' phone is left out, so only the first is listed.
        Dim soon = seed(10, "555-0101"), later = seed(120, "555-0102"), noPhone = seed(10, "")
        ' RetrieveExpiredTickets can return Nothing, so If puts an empty list in its place.
        Dim ids = Function() If(dal.RetrieveExpiredTickets(), New List(Of ExpiredTicket)).Where(Function(x) x.TicketNumber = tag).Select(Function(x) x.ParkingTransID).ToList()
        Assert.Equal({soon}, ids())
        Assert.Equal("555-0101", dal.RetrieveExpiredTickets().Single(Function(x) x.ParkingTransID = soon).PhoneNumber)

        Assert.True(dal.UpdateAlertSmsExpirationSend(soon))
        Assert.Empty(ids())
        ' Once a ticket has been marked sent, marking it again returns False.
        Assert.False(dal.UpdateAlertSmsExpirationSend(soon))
    End Sub

    Private Shared Function NewVehicle(tag As String) As Vehicle
        ' The plate is stored in lower case with a dash, and the lookup below uses neither.
        Dim v As New Vehicle With {.License = "ab-" & tag, .LicenseStateAbbrev = "NV", .VIN = "VIN" & tag, .MakeID = 3, .ModelID = 4,
            .ColorID = 5, .Notes = "Blue sedan", .IsRental = True}
        Assert.True(New MasterVehicleDAL().AddUpdateOrDeleteVehicle(v, 1, "g1tester", LotID:="A"))
        Assert.True(v.MasterVehicleID > 0)
        Return v
    End Function

    <Fact>
    Public Sub J1_15_MasterVehicles_AddUpdateDelete_LookedUpByIDOrPlate()
        Dim dal As New MasterVehicleDAL()
        Dim tag = NewTag()
        Dim v = NewVehicle(tag)
        ' "AB " with an upper-case tag and state "nv" still find "ab-" plus the tag, so the plate
        ' and state are not compared literally.
        Dim found = Assert.Single(dal.RetrieveVehicles("AB " & tag.ToUpper(), "nv"))
        Assert.Equal(Tuple.Create(v.MasterVehicleID, "ab-" & tag, "VIN" & tag, 4, True), Tuple.Create(found.MasterVehicleID, found.License, found.VIN, found.ModelID, found.IsRental))
        ' A plate with the wrong state gives Nothing, not an empty list.
        Assert.Null(dal.RetrieveVehicles("AB" & tag, "CA"))

        v.Notes = "Red sedan"
        Assert.True(dal.AddUpdateOrDeleteVehicle(v, 2, "g1tester"))
        Assert.Equal("Red sedan", Assert.Single(dal.RetrieveVehicles(MasterVehicleID:=v.MasterVehicleID)).Notes)
        Assert.True(dal.AddUpdateOrDeleteVehicle(v, 3, "g1tester"))
        ' After the delete (3), a lookup by ID gives Nothing.
        Assert.Null(dal.RetrieveVehicles(MasterVehicleID:=v.MasterVehicleID))
    End Sub

    <Fact>
    Public Sub J1_15_MasterVehicleWrite_JoinsTheCallersTransaction()
        Dim v As New Vehicle With {.License = "TX" & NewTag()}
        Using conn As New SqlConnection(ConnectionHelper.DefaultConnectionString)
            conn.Open()
            Using tx = conn.BeginTransaction()
                ' Passed a connection and transaction, the write joins them. The ID is still
                ' assigned, but the rollback removes the row, as the lookup after the Using shows.
                Assert.True(New MasterVehicleDAL().AddUpdateOrDeleteVehicle(v, 1, "g1tester", 0, "", conn, tx))
                tx.Rollback()
            End Using
        End Using
        Assert.True(v.MasterVehicleID > 0)
        Assert.Null(New MasterVehicleDAL().RetrieveVehicles(MasterVehicleID:=v.MasterVehicleID))
    End Sub

    <Fact>
    Public Sub J1_16_VehicleDriverLinks_AddUpdateDelete_AndTheDriversOfAVehicle()
        Dim dal As New MasterVehicleDAL()
        Dim v = NewVehicle(NewTag())
        Dim linkID As String = Nothing, errNo = 0, errMsg = ""
        ' linkID is passed by reference and comes back as a 36-character GUID string that keys the
        ' link in the update and delete.
        Assert.True(dal.AddUpdateOrDeleteMasterVehicleDriver(v.MasterVehicleID, 501, linkID, 1, User, errNo, errMsg, LotID:="B"))
        Assert.Equal(36, linkID.Length)
        Dim link = Assert.Single(dal.RetrieveVehicles_Drivers(v.MasterVehicleID))
        Assert.Equal(Tuple.Create(linkID, 501L, "B"), Tuple.Create(link.MasterVehicleDriverID, link.MasterDriverID, link.LotID))
        ' The link also shows in the Drivers list of the vehicle's own record.
        Assert.Equal(501, Assert.Single(dal.RetrieveVehicles(MasterVehicleID:=v.MasterVehicleID)(0).Drivers).DriverID)

        ' The update passes Nothing for the user and moves the link to driver 502.
        Assert.True(dal.AddUpdateOrDeleteMasterVehicleDriver(v.MasterVehicleID, 502, linkID, 2, Nothing))
        Assert.Equal(502L, Assert.Single(dal.RetrieveVehicles_Drivers(v.MasterVehicleID)).MasterDriverID)
        Assert.True(dal.AddUpdateOrDeleteMasterVehicleDriver(v.MasterVehicleID, 502, linkID, 3, User))
        ' With no links left, RetrieveVehicles_Drivers gives Nothing.
        Assert.Null(dal.RetrieveVehicles_Drivers(v.MasterVehicleID))

        ' The procedure refuses a link to a vehicle it doesn't hold; its message reaches the caller.
        Dim noLink As String = Nothing
        ' -1 minus the new ID is negative, so no vehicle has it. errNo and errMsg come back by
        ' reference from the procedure.
        Assert.False(dal.AddUpdateOrDeleteMasterVehicleDriver(-1 - v.MasterVehicleID, 501, noLink, 1, User, errNo, errMsg))
        Assert.Equal(-1, errNo)
        Assert.Contains("does not exist", errMsg)
    End Sub

    <Fact>
    Public Sub J1_17_LocalVehicleRecordFromTheMaster()
        Dim dal As New MasterVehicleDAL()
        Dim v = NewVehicle(NewTag())
        ' Action 1 copies the master vehicle into a local record and sets VehicleID on it.
        Assert.True(dal.AddUpdateVehicleFromMaster(v, 1, "g1tester"))
        Assert.True(v.VehicleID > 0)
        v.Notes = "Local note"
        Assert.True(dal.AddUpdateVehicleFromMaster(v, 2, "g1tester"))
        ' The update wrote the new Notes and kept the link to the master vehicle.
        Assert.Equal(v.MasterVehicleID & "|Local note", Scalar("SELECT MasterVehicleID || '|' || Notes FROM val.LocalVehicles WHERE VehicleID = @p0", v.VehicleID))
        Dim other = NewVehicle(NewTag())
        ' This vehicle was never copied locally, so an update (2) finds no local row and returns
        ' False.
        Assert.False(dal.AddUpdateVehicleFromMaster(other, 2, "g1tester"))
    End Sub

    <Fact>
    Public Sub J1_18_SessionKeys_InsertReplaceAndDelete()
        Dim dal As New SessionKeysDAL()
        Dim userID = NewId().ToString()
        ' A second insert for the same user and application replaces the key, which is why Single
        ' still holds after "Key2".
        Assert.True(dal.InsertSessionKey(userID, "Key1", "AA:BB", 2))
        Dim key = Assert.Single(dal.RetrieveSessionKey(userID, 2))
        Assert.Equal(Tuple.Create("Key1", "AA:BB"), Tuple.Create(key.SessionKey, key.MAC))
        Assert.True(dal.InsertSessionKey(userID, "Key2", ApplicationID:=2))
        Assert.Equal("Key2", Assert.Single(dal.RetrieveSessionKey(userID, 2)).SessionKey)
        ' Without an application ID, the key stored for application 2 is not returned.
        Assert.Empty(dal.RetrieveSessionKey(userID))

        Assert.True(dal.DeleteSessionKey(userID, 2))
        Assert.Empty(dal.RetrieveSessionKey(userID, 2))
        ' A user ID that is not a number makes the insert return False rather than throw.
        Assert.False(dal.InsertSessionKey("not a number", "Key3"))
    End Sub

    <Fact>
    Public Sub J1_19_AuthorizationToken_SetAndResolvedToTheSessionKey()
        Dim dal As New SessionKeysDAL()
        Dim userID = NewId(), token = "T" & NewTag()
        Assert.True(dal.InsertSessionKey(userID.ToString(), "Key" & token, ApplicationID:=5))
        ' The token and MAC are set on this user's existing key for application 5.
        Assert.True(dal.UpdateAuthorizationToken(userID.ToString(), token, "CC:DD", 5))
        Dim key = dal.RetrieveSessionKeyByAuthorizationToken(token)
        Assert.Equal(Tuple.Create(userID, 5, "Key" & token, "CC:DD"), Tuple.Create(key.UserID, key.ApplicationID, key.SessionKey, key.MAC))
        ' There is no key for application 6, so the update returns False.
        Assert.False(dal.UpdateAuthorizationToken(userID.ToString(), token, ApplicationID:=6))
        Assert.Null(dal.RetrieveSessionKeyByAuthorizationToken("Unknown" & token))
    End Sub

    <Fact>
    Public Sub J1_20_Companies_ListedWithoutTheLotUntilAssigned()
        Dim dal As New ReservationsHandler.CompaniesDAL()
        Dim lot = NewTag()
        Dim c1 = CLng(Scalar("INSERT INTO res.Companies (CompanyName) VALUES (@p0) RETURNING CompanyID", "Acme " & lot))
        Dim c2 = CLng(Scalar("INSERT INTO res.Companies (CompanyName) VALUES (@p0) RETURNING CompanyID", "Zenith " & lot))
        ' The lambda reads the table named "[res].[companies]" from the returned DataSet.
        ' Companies already assigned this lot are left out of it.
        Dim ids = Function() dal.RetrieveCompaniesWithoutBy(lot).Tables("[res].[companies]").Rows.Cast(Of DataRow)().Select(Function(r) CLng(r("CompanyID"))).ToList()
        Assert.Contains(c1, ids())
        Assert.True(dal.UpdateCompanyWithLotID(c1, lot))
        Assert.DoesNotContain(c1, ids())
        Assert.Contains(c2, ids())
        ' The assignment stored the lot text in LotID of that one company.
        Assert.Equal(lot, Scalar("SELECT LotID FROM res.Companies WHERE CompanyID = @p0", c1))
    End Sub

    <Fact>
    Public Sub J1_21_WeeklyRequestSchedules_CreatedAndListed()
        Dim dal As New ValetPleaseDAL()
        Dim ticket = "T" & NewTag()
        ' The seven day arguments begin with Sunday. An empty string reads back as Nothing, as
        ' Monday shows.
        Assert.True(dal.InsertRequestSchedule(ticket, "08:00", "", "07:30", "", "", "", "", "Gym", "Weekday mornings"))
        Dim r = Assert.Single(dal.RetrieveScheduledRequests(ticket))
        Assert.Equal({"08:00", Nothing, "07:30", "Gym", "Weekday mornings"}, {r.Sunday, r.Monday, r.Tuesday, r.Title, r.Description})
        Assert.Contains(dal.RetrieveScheduledRequests(), Function(x) x.TicketNumber = ticket)
        Assert.Empty(dal.RetrieveScheduledRequests(ticket & "X"))
    End Sub

    <Fact>
    Public Sub J1_22_Blackouts_CreatedAndListed_ABackwardPeriodIsRefused()
        Dim dal As New ValetPleaseDAL()
        Dim msg = "Closed for event " & NewTag()
        Dim start = New DateTime(2027, 1, 2, 18, 0, 0)
        Assert.True(dal.InsertBlackOut(start, start.AddHours(4), msg))
        Dim b = dal.RetrieveBlackOuts().Single(Function(x) x.FeedbackMsg = msg)
        Assert.Equal(Tuple.Create(start, start.AddHours(4)), Tuple.Create(b.BlackOutStartDateTime, b.BlackOutEndDateTime))

        Dim errNo = 0, errMsg = ""
        ' An end before the start is refused. errNo and errMsg come back by reference as -1 and a
        ' general message, and no row is written.
        Assert.False(dal.InsertBlackOut(start, start.AddHours(-1), msg & " backward", errNo, errMsg))
        Assert.Equal(Tuple.Create(-1, "An error ocurred trying to perform the operation."), Tuple.Create(errNo, errMsg))
        Assert.DoesNotContain(dal.RetrieveBlackOuts(), Function(x) x.FeedbackMsg = msg & " backward")
    End Sub

    Private Shared Function AddReport(name As String) As Integer
        ' Inserts a report with the given name and returns the new ReportID.
        Return CInt(Scalar("INSERT INTO rpt.Reports (ReportName) VALUES (@p0) RETURNING ReportID", name))
    End Function

    <Fact>
    Public Sub J1_23_ReportsOfAUser_AllWhenNoUserIsGiven()
        Dim tag = NewTag()
        Dim r1 = AddReport("Daily " & tag), r2 = AddReport("Weekly " & tag)
        Dim u As New ZenlaFen.BRAMEVEX_Objects.User With {.Username = "r" & tag, .PWD = "pw", .CreatedBy = "g1"}
        ' The user is given direct access to r1 only, with AccessLevel.Full.
        Assert.True(New SystemHandler.UserDAL().AddUpdateOrDeleteUser(u, 1, 0, 0,
            AdditionalUserReports:=New Dictionary(Of Long, Enums.AccessLevel) From {{r1, Enums.AccessLevel.Full}}))
        Dim dal As New ReportsDAL()
        Assert.Equal("Daily " & tag, Assert.Single(dal.RetrieveReports(u.UserID)).ReportName)
        ' UserID 0 lists every report, so both new reports appear.
        Dim all = dal.RetrieveReports(0)
        Assert.Contains(all, Function(x) x.ReportID = r1)
        Assert.Contains(all, Function(x) x.ReportID = r2)
    End Sub

    <Fact>
    Public Sub J1_24_AutomatedReportsOfAGroup()
        Dim tag = NewTag(), groupID = NewId()
        Dim r2 = AddReport("Weekly " & tag)
        ' Links the report to the new group with the export format "PDF".
        Scalar("INSERT INTO rpt.AutomatedReports (GroupID, ReportID, ExportFormat) VALUES (@p0, @p1, 'PDF')", groupID, r2)
        Dim dal As New ReportsDAL()
        Dim auto = Assert.Single(dal.RetrieveAutomatedReports(groupID))
        Assert.Equal(Tuple.Create(r2, "Weekly " & tag, "PDF"), Tuple.Create(auto.ReportID, auto.ReportName, auto.ExportFormat))
        Assert.Empty(dal.RetrieveAutomatedReports(groupID + 1))
    End Sub

    <Fact>
    Public Sub J1_25_InterfaceAudit_TheEmployeesTimeEdits()
        Dim e = AddEmployee(NewTag())
        Dim t = ClockIn(e.EmployeeID, 1, Minute(1))
        Assert.True(New EmployeeTimeDAL().AddEmployeeTimeLog(New EmployeeTimeLog With {.ShiftID = t.ShiftID, .FieldChange = "Tips",
            .PreviousValue = "0", .NewValue = "20", .Reason = "Cash tips"}, User))
        Dim dal As New ReportsDAL()
        ' The filter is the day as yyyy-MM-dd plus the employee number. Another day or another
        ' number gives an empty table.
        Dim row = Assert.Single(dal.RetrieveInterfaceAuditReport(Today.ToString("yyyy-MM-dd"), e.EmployeeNumber).Tables(0).Rows.Cast(Of DataRow)())
        Assert.Equal({"Tips", "0", "20", "g1tester", e.LastName}, {row("FieldChanged"), row("PreviousValue"), row("NewValue"), row("Username"), row("LastName")})
        Assert.Empty(dal.RetrieveInterfaceAuditReport(Today.AddDays(1).ToString("yyyy-MM-dd"), e.EmployeeNumber).Tables(0).Rows)
        Assert.Empty(dal.RetrieveInterfaceAuditReport(Today.ToString("yyyy-MM-dd"), e.EmployeeNumber & "X").Tables(0).Rows)
    End Sub

    <Fact>
    Public Sub J1_26_CashierReportData_GeneratedForClosedCashierShifts()
        Dim cashier As New EmployeeType With {.EmployeeTypeDesc = "Cashier " & NewTag(), .Cashier = True}
        Assert.True(New EmployeeTypesDAL().AddUpdateOrDeleteEmployeeType(cashier, User, Enums.ActionsEnum.Add))
        Dim e = AddEmployee(NewTag(), typeID:=cashier.EmployeeTypeID)
        Dim valet = AddEmployee(NewTag())
        ' One closed shift of a cashier type with an action inside it, then an open cashier shift,
        ' then a closed shift of an employee with no type.
        Dim closed = ClockIn(e.EmployeeID, 1, Minute(2))
        AddAction(e.EmployeeID, 1, at:=Minute(1.5))
        closed.EndDateTime = Minute(1)
        Assert.True(New EmployeeTimeDAL().AddUpdateOrDeleteEmployeeTime(closed, User, 2))
        Dim open = ClockIn(e.EmployeeID, 1, Minute(0.5))
        Dim notCashier = ClockIn(valet.EmployeeID, 1, Minute(2))
        notCashier.EndDateTime = Minute(1)
        Assert.True(New EmployeeTimeDAL().AddUpdateOrDeleteEmployeeTime(notCashier, User, 2))

        ' Generation writes a row only for the closed cashier shift. Its one action, at 1.5 hours
        ' back, falls within that shift, giving TotalTransactions 1.
        Assert.True(New ReportsDAL().CashierReportDataGeneration())
        Assert.Equal(e.EmployeeNumber & "|1", Scalar("SELECT EmployeeNumber || '|' || TotalTransactions FROM rpt.CashierReportData WHERE ShiftID = @p0", closed.ShiftID))
        ' Neither the open cashier shift nor the non-cashier shift gets a row.
        Assert.Equal(0L, Scalar("SELECT count(*) FROM rpt.CashierReportData WHERE ShiftID IN (@p0, @p1)", open.ShiftID, notCashier.ShiftID))
    End Sub

    <Fact>
    Public Sub J1_27_NBCEndOfDay_ExportPeriodAndTickets_AndTheSendControl()
        Dim dal As New ReportsDAL()
        Dim location = "Lot " & NewTag()
        ' An ID of its own, so that no other test's ticket delivered at a location that shares it counts here.
        Dim locationID = CInt(Scalar("INSERT INTO syst.Locations (LocationID, LocationDesc) VALUES (@p0, @p1) RETURNING LocationID", NewId(), location))
        ' Delivered a minute ago, cut to the second, with a fee of 12.50 at the new location.
        Dim id = CLng(Scalar("INSERT INTO prk.ParkingTransactions (TicketNumber, DeliveryLocationID, ArrivalDateTime, DeliveryDateTime, TotalFee) VALUES ('NBC1', @p0, localtimestamp - interval '2 hours', date_trunc('second', localtimestamp) - interval '1 minute', 12.50) RETURNING ParkingTransID", locationID))
        Dim startAt = "", endAt = ""
        ' startAt and endAt come back by reference with the export period. The fourth argument 1
        ' gives per-ticket rows and 2 a summary.
        Dim ds = dal.RetrieveNBCFilesEOD(Nothing, startAt, endAt, 1, location)
        Dim exitAt = CDate(Scalar("SELECT DeliveryDateTime FROM prk.ParkingTransactions WHERE ParkingTransID = @p0", id))
        ' The delivery time lies within the returned period, with the start included and the end
        ' excluded.
        Assert.True(CDate(startAt) <= exitAt AndAlso exitAt < CDate(endAt))
        Dim row = Assert.Single(ds.Tables(0).Rows.Cast(Of DataRow)())
        Assert.Equal(Tuple.Create(id, 12.5D), Tuple.Create(CLng(row("ParkingTransID")), CDec(row("Amount"))))
        Dim summary = Assert.Single(dal.RetrieveNBCFilesEOD(Nothing, startAt, endAt, 2, location).Tables(0).Rows.Cast(Of DataRow)())
        Assert.Equal(1, CInt(summary("Transactions")))

        ' A file that failed is listed for resending until it is recorded as sent.
        Dim name = "Summary" & NewTag()
        ' A file saved with Status "Error" is what NBCRetrieveFileToBeResend lists.
        Assert.True(dal.NBCAddOrUpdateEODFiles(New NBCFilesSendControl With {.FileNameSummary = name, .FileNameDetail = "Detail",
            .StartDatetime = "2001-01-01 00:00:00", .EndDatetime = "2001-01-02 00:00:00", .Status = "Error", .ErrorMessage = "Timeout"}))
        Dim failed = dal.NBCRetrieveFileToBeResend().Single(Function(x) x.FileNameSummary = name)
        Assert.Equal(Tuple.Create("Error", "Timeout"), Tuple.Create(failed.Status, failed.ErrorMessage))
        failed.Status = "Sent"
        failed.ErrorMessage = ""
        ' Saving the read-back record with Status "Sent" takes it off the resend list.
        Assert.True(dal.NBCAddOrUpdateEODFiles(failed))
        Assert.DoesNotContain(dal.NBCRetrieveFileToBeResend(), Function(x) x.FileNameSummary = name)
    End Sub

    <Fact>
    Public Sub J1_28_ImportedReservationData_SavedAndRetrievedByKind()
        Dim tag = NewTag()
        Dim dt As New DataTable()
        ' Every column, the date included, is a string.
        For Each c In {"Number", "First", "Last", "Date", "Plate", "State", "Company", "Kind"}
            dt.Columns.Add(c, GetType(String))
        Next
        dt.Rows.Add("A" & tag, "Ann", "Lee", "2026-12-20 10:00:00", "ABC123", "NV", "Acme", "A")
        dt.Rows.Add("R" & tag, "Bob", "Ray", "2026-12-21 11:00:00", "XYZ789", "CA", "Zenith", "R")
        Dim dal As New ReportsDAL()
        ' SaveDataImported answers with a DataSet whose first row gives RowsImported.
        Assert.Equal(2, CInt(dal.SaveDataImported(dt).Tables(0).Rows(0)("RowsImported")))

        ' With no argument only rows of Kind "A" come back, and the date text reads back as a
        ' DateTime.
        Dim arrival = Assert.Single(dal.RetrieveDataImportedReservations())
        Assert.Equal(Tuple.Create("A" & tag, "Lee", New DateTime(2026, 12, 20, 10, 0, 0), "ABC123", "Acme"),
                     Tuple.Create(arrival.ReservationNumber, arrival.CustomerLastName, arrival.ReservationDate, arrival.License, arrival.CompanyName))
        ' ArrivalOrRequest "R" picks the request rows instead.
        Assert.Equal("R" & tag, Assert.Single(dal.RetrieveDataImportedReservations(ArrivalOrRequest:="R")).ReservationNumber)
    End Sub

    <Fact>
    Public Sub J1_29_MonthlyTransactionsPerDatabase_AsAnHtmlTable()
        ' A far-future year and month taken from NewId keep other runs' rows out of the count, as
        ' long as the pair is not drawn again.
        Dim year = 3000 + NewId() Mod 6000, month = 1 + NewId() Mod 12
        For i = 1 To 3
            Scalar("INSERT INTO prk.ParkingTransactions (TicketNumber, ArrivalDateTime) VALUES ('M', make_timestamp(@p0, @p1, 10, 12, 0, 0))", year, month)
        Next
        Dim html = New ReportsDAL().RetrieveTransactionsPerDatabase(month.ToString(), year.ToString())
        ' The table starts with a header row of column names. Only the start and end are checked,
        ' since the database name in the first cell varies.
        Assert.StartsWith("<table><tr><td>DataBaseName</td><td>Month</td><td>Year</td><td>Transactions</td></tr><tr><td>", html)
        Assert.EndsWith($"</td><td>{month}</td><td>{year}</td><td>3</td></tr></table>", html)
        ' An empty table gives the text "No records found." instead of HTML.
        Assert.Equal("No records found.", New ReportsDAL().ConvertDataTableToHTML(New DataTable()))
    End Sub

    <Fact>
    Public Sub OtherRetrieves_FailureGivesNothing_OrNoRecords()
        ' Each method given a connection that cannot open returns Nothing, False or the no-records
        ' text instead of throwing.
        Using dead As New SqlConnection(DeadConnection)
            Assert.Null(New ExpiredTicketHandler.ExpiredTicketDAL().RetrieveExpiredTickets(dead))
            Assert.Null(New ReportsDAL().RetrieveAutomatedReports(1, dead))
            Assert.Null(New ReportsDAL().NBCRetrieveFileToBeResend(dead))
            Assert.Null(New ReportsDAL().RetrieveDataImportedReservations(dead))
            Assert.False(New ReportsDAL().CashierReportDataGeneration(dead))
            Assert.Equal("No records found.", New ReportsDAL().RetrieveTransactionsPerDatabase("1", "2026", dead))
        End Using
        ' A date text that cannot be read makes the audit report return Nothing.
        Assert.Null(New ReportsDAL().RetrieveInterfaceAuditReport("not a date", ""))
    End Sub

#End Region

End Class
