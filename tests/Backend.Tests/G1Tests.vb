Imports ZenlaFen.ALRIRIX.EmployeesHandler

''' <summary>
''' Group 1 jobs against the SQL Server stand-in: employees (J1.1-J1.12), then the error log,
''' expired tickets, master vehicles, sessions, companies, ValetPlease and reports (J1.13-J1.29).
''' Every test writes its own rows, told apart by a fresh tag, so reruns on one database pass.
''' </summary>
Public Class G1Tests

    Private Shared ReadOnly Rnd As New Random()
    Private Shared ReadOnly User As New AuthenticatedUserInformation With {.UserID = 1, .Username = "g1tester"}
    ''' <summary>A connection string to a port where nothing listens.</summary>
    Private Const DeadConnection As String = "Data Source=127.0.0.1,1;Initial Catalog=ALRIRIX;User ID=backend;Password=backend;Encrypt=False;Connect Timeout=3"

    Private Shared Function NewTag() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    Private Shared Function NewID() As Integer
        SyncLock Rnd
            Return Rnd.Next(1000000, Integer.MaxValue)
        End SyncLock
    End Function

    ''' <summary>The current time cut to the minute (SmallDateTime keeps no seconds).</summary>
    Private Shared Function Minute(Optional hoursBack As Double = 0) As DateTime
        Dim t = Now.AddHours(-hoursBack)
        Return New DateTime(t.Year, t.Month, t.Day, t.Hour, t.Minute, 0)
    End Function

    Private Shared Function AddEmployee(tag As String, Optional available As Boolean = True, Optional typeID As Integer = 0,
                                        Optional userID As Integer = 0) As Employee
        Dim e As New Employee With {.EmployeeNumber = "N" & tag, .FirstName = "First" & tag, .LastName = "Last" & tag,
            .Title = "Valet", .City = "Reno", .StartDate = Today, .IsAvailable = available, .EmployeeTypeID = typeID, .UserID = userID}
        Assert.True(New EmployeesDAL().AddUpdateOrDeleteEmployee(e, Enums.ABCAction.Create))
        Assert.True(e.EmployeeID > 0)
        Return e
    End Function

    Private Shared Function ClockIn(employeeID As Integer, locationID As Integer, start As DateTime) As EmployeeTime
        Dim t As New EmployeeTime With {.EmployeeID = employeeID, .LocationID = locationID, .StartDateTime = start, .AreaID = 1}
        Assert.True(New EmployeeTimeDAL().AddUpdateOrDeleteEmployeeTime(t, User, 1))
        Return t
    End Function

    Private Shared Sub AddAction(employeeID As Integer, actionType As Integer, Optional parkingTransID As Integer = 0,
                                 Optional at As DateTime = Nothing)
        Dim a As New EmployeeActions With {.EmployeeID = employeeID, .ActionType = actionType,
            .ParkingTransID = If(parkingTransID = 0, NewID(), parkingTransID), .ActionDateTime = at}
        Assert.True(New EmployeeActionsDAL().AddUpdateOrDeleteEmployeeActions(a, User, 1))
    End Sub

#Region "J1.1-J1.12 Employees"

    <Fact>
    Public Sub J1_1_EmployeeActions_AddUpdateDelete_SeenInTheList()
        Dim dal As New EmployeeActionsDAL()
        Dim empID = NewID(), at = Minute(1)
        Dim a As New EmployeeActions With {.EmployeeID = empID, .ParkingTransID = 4321, .ActionType = 1, .ActionDateTime = at}
        Assert.True(dal.AddUpdateOrDeleteEmployeeActions(a, User, 1))
        Assert.True(a.EmployeeActionID > 0)

        Dim found = Assert.Single(dal.RetrieveEmployeeActions(a.EmployeeActionID))
        Assert.Equal(Tuple.Create(empID, 4321, 1D, at), Tuple.Create(found.EmployeeID, found.ParkingTransID, found.ActionType, found.ActionDateTime))

        a.ActionType = 2
        Assert.True(dal.AddUpdateOrDeleteEmployeeActions(a, User, 2))
        Assert.Equal(2D, Assert.Single(dal.RetrieveEmployeeActions(EmployeeID:=empID)).ActionType)

        Assert.True(dal.AddUpdateOrDeleteEmployeeActions(a, Nothing, 3))
        Assert.Empty(dal.RetrieveEmployeeActions(a.EmployeeActionID))
    End Sub

    <Fact>
    Public Sub J1_2_ShiftDefinitions_AddUpdateDelete_SeenInTheList()
        Dim dal As New EmployeeShiftsDAL()
        Dim tag = NewTag()
        Dim s As New EmployeeShift With {.StartTime = "06:00", .EndTime = "14:00", .Description = "Morning " & tag}
        Assert.True(dal.AddUpdateOrDeleteEmployeeShift(s, User, 1))
        Assert.True(s.ShiftNumber > 0)
        Dim found = Assert.Single(dal.RetrieveEmployeeShifts(s.ShiftNumber))
        Assert.Equal(Tuple.Create("06:00", "14:00", "Morning " & tag), Tuple.Create(found.StartTime, found.EndTime, found.Description))

        s.Description = "Early " & tag
        Assert.True(dal.AddUpdateOrDeleteEmployeeShift(s, User, 2))
        Assert.Contains(dal.RetrieveEmployeeShifts(), Function(x) x.ShiftNumber = s.ShiftNumber AndAlso x.Description = "Early " & tag)

        Assert.True(dal.AddUpdateOrDeleteEmployeeShift(s, Nothing, 3))
        Assert.Empty(dal.RetrieveEmployeeShifts(s.ShiftNumber))
    End Sub

    <Fact>
    Public Sub J1_3_TimeRecords_AddUpdateDelete_ListFilterAndByEmployee()
        Dim dal As New EmployeeTimeDAL()
        Dim empID = NewID(), start = Minute(3)
        Dim t As New EmployeeTime With {.EmployeeID = empID, .LocationID = 7, .ShiftNumber = 2, .StartDateTime = start,
            .TotalParks = 4, .TotalPulls = 3, .AreaID = 5, .Tips = 12.5}
        Assert.True(dal.AddUpdateOrDeleteEmployeeTime(t, User, 1))
        Assert.True(t.ShiftID > 0)

        Dim found = Assert.Single(dal.RetrieveEmployeeTime(t.ShiftID))
        Assert.Equal(Tuple.Create(empID, 7, start, 4, 3, 12.5), Tuple.Create(found.EmployeeID, found.LocationID, found.StartDateTime, found.TotalParks, found.TotalPulls, found.Tips))
        Assert.Equal(DateTime.MinValue, found.EndDateTime)
        Assert.Equal(t.ShiftID, Assert.Single(dal.RetrieveEmployeeTimeByFilter("EmployeeID", empID.ToString(), "Open")).ShiftID)
        Assert.Empty(dal.RetrieveEmployeeTimeByFilter("EmployeeID", empID.ToString(), "Closed"))

        ' Clocking out is an update; the record then shows under the closed view.
        t.EndDateTime = Minute()
        t.TotalWorkHours = 3
        Assert.True(dal.AddUpdateOrDeleteEmployeeTime(t, User, 2))
        Assert.Equal(t.EndDateTime, Assert.Single(dal.RetrieveEmployeeTimeByFilter("EmployeeID", empID.ToString(), "Closed")).EndDateTime)
        Dim byEmployee = dal.RetrieveEmployeeTimeByEmployeeID(empID)
        Assert.Equal(Tuple.Create(t.ShiftID, 3.0), Tuple.Create(byEmployee.ShiftID, byEmployee.TotalWorkHours))

        Assert.True(dal.AddUpdateOrDeleteEmployeeTime(t, Nothing, 3))
        Assert.Empty(dal.RetrieveEmployeeTime(t.ShiftID))
        Assert.Null(dal.RetrieveEmployeeTimeByEmployeeID(empID))
    End Sub

    <Fact>
    Public Sub J1_4_TimeEditLog_EntryReadBackWithItsTimeRecord_UnsetDateLoggedAsEmpty()
        Dim dal As New EmployeeTimeDAL()
        Dim t = ClockIn(NewID(), 1, Minute(2))
        Assert.True(dal.AddEmployeeTimeLog(New EmployeeTimeLog With {.ShiftID = t.ShiftID, .FieldChange = "EndDateTime",
            .PreviousValue = "1/1/0001 12:00:00 AM", .NewValue = "12/15/2026 5:00 PM", .Reason = "Forgot to clock out"}, User))

        Dim logs = Assert.Single(dal.RetrieveEmployeeTime(t.ShiftID)).EmployeeTimeLogs
        Dim row = Assert.Single(logs.Rows.Cast(Of DataRow)())
        Assert.Equal({"EndDateTime", "", "12/15/2026 5:00 PM", "Forgot to clock out", "g1tester"},
                     {row("FieldChanged"), row("PreviousValue"), row("NewValue"), row("Reason"), row("Username")})
    End Sub

    <Fact>
    Public Sub J1_5_ClockedInByLocation_ListsOpenTimeRecordsOnly()
        Dim dal As New EmployeeTimeDAL()
        Dim e = AddEmployee(NewTag())
        Dim t = ClockIn(e.EmployeeID, 9, Minute(1))
        Dim rowsOf = Function() dal.RetrieveEmployeesClockedInByLocation().Rows.Cast(Of DataRow)().
            Where(Function(r) CInt(r("EmployeeID")) = e.EmployeeID).ToList()
        Dim row = Assert.Single(rowsOf())
        Assert.Equal(Tuple.Create(9, e.LastName), Tuple.Create(CInt(row("LocationID")), CStr(row("LastName"))))

        t.EndDateTime = Minute()
        Assert.True(dal.AddUpdateOrDeleteEmployeeTime(t, User, 2))
        Assert.Empty(rowsOf())
    End Sub

    <Fact>
    Public Sub J1_6_EmployeeTypes_AddUpdateDelete_SeenInTheList()
        Dim dal As New EmployeeTypesDAL()
        Dim tag = NewTag()
        Dim t As New EmployeeType With {.EmployeeTypeDesc = "Cashier " & tag, .Cashier = True, .IsOpenGate = True}
        Assert.True(dal.AddUpdateOrDeleteEmployeeType(t, User, Enums.ActionsEnum.Add))
        Assert.True(t.EmployeeTypeID > 0)
        Dim found = Assert.Single(dal.RetrieveEmployeeTypes(t.EmployeeTypeID))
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
        Dim typeID = NewID()
        Dim e = AddEmployee(tag, typeID:=typeID)

        Assert.Contains(dal.RetrieveEmployees(), Function(x) x.EmployeeID = e.EmployeeID)
        Assert.Contains(dal.RetrieveEmployeesDT().Rows.Cast(Of DataRow)(), Function(r) CInt(r("EmployeeID")) = e.EmployeeID)
        Assert.Equal(e.LastName, dal.RetrieveEmployee(e.EmployeeID).LastName)
        Assert.Equal(e.EmployeeID, Assert.Single(dal.RetrieveEmployeesByEmployeeType(typeID)).EmployeeID)
        Assert.Equal(e.EmployeeID, Assert.Single(dal.RetrieveEmployeesByFilter("LastName", "last" & tag)).EmployeeID)
        Assert.Empty(dal.RetrieveEmployeesByFilter("LastName", "Other" & tag))
        Assert.Equal(e.EmployeeID, dal.LookupEmployeeByEmployeeNumber("N" & tag).EmployeeID)
        Assert.Contains(dal.RetrieveEmployeesForSearch(), Function(x) x.EmployeeID = e.EmployeeID AndAlso x.FirstName = e.FirstName)

        Dim count = -1
        Dim dt = dal.RetrieveEmployees("Last" & tag, "First", "", -1, -1, "", "", 1, 20, "", "", count)
        Assert.Equal(e.EmployeeID, CInt(Assert.Single(dt.Rows.Cast(Of DataRow)())("EmployeeID")))
        Assert.Equal(1, count)
        Assert.Null(dal.RetrieveEmployees("Last" & tag, "Nobody", "", -1, -1, "", "", 1, 20, "", "", count))
    End Sub

    <Fact>
    Public Sub J1_8_AvailableAndClockedInEmployees()
        Dim dal As New EmployeesDAL()
        Dim free = AddEmployee(NewTag())
        Dim busy = AddEmployee(NewTag(), available:=False)
        Assert.Contains(dal.RetrieveAvailableEmployees(), Function(x) x.EmployeeID = free.EmployeeID)
        Assert.DoesNotContain(dal.RetrieveAvailableEmployees(), Function(x) x.EmployeeID = busy.EmployeeID)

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
        Assert.True(dal.RetrieveEmployeeByNumber(e.EmployeeNumber, 0, dt))
        Assert.Equal(e.EmployeeID, CInt(dt.Rows(0)("EmployeeID")))
        Assert.False(dal.RetrieveEmployeeByNumber(e.EmployeeNumber, e.EmployeeID, dt))
        Assert.False(dal.RetrieveEmployeeByNumber("X" & tag, 0, dt))
        Assert.Null(dt)

        e.Title = "Captain"
        e.EndDate = Today.AddDays(30)
        Assert.True(dal.AddUpdateOrDeleteEmployee(e, Enums.ABCAction.Update))
        Dim found = dal.RetrieveEmployee(e.EmployeeID)
        Assert.Equal(Tuple.Create("Captain", Today.AddDays(30), Today), Tuple.Create(found.Title, found.EndDate, found.StartDate))

        ' Delete marks the employee deleted; DeletePhysically removes the row.
        Dim count = 0
        Assert.True(dal.AddUpdateOrDeleteEmployee(e, Enums.ABCAction.Delete))
        Assert.Null(dal.RetrieveEmployees("Last" & tag, "", "", -1, -1, "", "", 1, 20, "", "", count))
        Assert.NotNull(dal.RetrieveEmployees("Last" & tag, "", "", -1, -1, "", "", 1, 20, "", "", count, EmployeeSearchStatus.Deleted))
        Assert.True(dal.RetrieveEmployee(e.EmployeeID).Delete)
        Assert.True(dal.AddUpdateOrDeleteEmployee(e, Enums.ABCAction.DeletePhysically))
        Assert.Null(dal.RetrieveEmployee(e.EmployeeID))
    End Sub

    <Fact>
    Public Sub J1_10_EmployeeIDFromSessionKey()
        Dim userID = NewID(), key = "K" & NewTag()
        Dim e = AddEmployee(NewTag(), userID:=userID)
        Assert.True(New SessionHandler.SessionKeysDAL().InsertSessionKey(userID.ToString(), key, ApplicationID:=3))
        Assert.Equal(e.EmployeeID, New EmployeesDAL().RetrieveEmployeeIDBySessionKey(key, 3))
        Assert.Equal(e.EmployeeID, New EmployeesDAL().RetrieveEmployeeIDBySessionKey(key))
        Assert.Equal(0, New EmployeesDAL().RetrieveEmployeeIDBySessionKey(key, 4))
        Assert.Equal(0, New EmployeesDAL().RetrieveEmployeeIDBySessionKey("Unknown" & key))
    End Sub

    <Fact>
    Public Sub J1_11_CurrentNumberOfFronts_CountsRetrievalsSinceClockingIn()
        Dim dal As New EmployeesDAL()
        Dim e = AddEmployee(NewTag())
        AddAction(e.EmployeeID, 2, at:=Minute(2))
        Assert.Equal(0, dal.RetrieveEmployeeCurrentNumberOfFronts(e.EmployeeID))
        ClockIn(e.EmployeeID, 1, Minute(1))
        AddAction(e.EmployeeID, 2)
        AddAction(e.EmployeeID, 2)
        AddAction(e.EmployeeID, 1)
        Assert.Equal(2, dal.RetrieveEmployeeCurrentNumberOfFronts(e.EmployeeID))
    End Sub

    <Fact>
    Public Sub J1_12_PerformanceFigures_PerEmployeeAndPerHour()
        Dim dal As New PerformanceDAL()
        Dim hour = Now.Hour
        Dim parkedBefore = If(dal.GetParkedVehiclesByHour().FirstOrDefault(Function(x) x.Hour = hour)?.TotalVehicles, 0)
        Dim retrievedBefore = If(dal.GetRetrievedVehiclesByHour().FirstOrDefault(Function(x) x.Hour = hour)?.TotalVehicles, 0)
        Dim e = AddEmployee(NewTag())
        Dim location = NewID()
        ClockIn(e.EmployeeID, location, Minute(1))
        Dim ticket = NewID()
        AddAction(e.EmployeeID, 1, ticket)
        AddAction(e.EmployeeID, 1)
        AddAction(e.EmployeeID, 2, ticket)

        Dim mine = dal.GetEmployeePerfomance().Single(Function(x) x.EmployeeID = e.EmployeeID)
        Assert.Equal(Tuple.Create(e.LastName, 2, 1), Tuple.Create(mine.LastName, mine.TotalParks, mine.TotalRetrievals))
        Assert.Contains(dal.GetEmployeePerfomance($"{location},1"), Function(x) x.EmployeeID = e.EmployeeID)
        Assert.DoesNotContain(dal.GetEmployeePerfomance((location - 1).ToString()), Function(x) x.EmployeeID = e.EmployeeID)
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
        Assert.False(New EmployeesDAL().AddUpdateOrDeleteEmployee(e, 9, errorID))
        Assert.Equal(50000, errorID)
        Assert.False(New EmployeeTypesDAL().AddUpdateOrDeleteEmployeeType(New EmployeeType With {.EmployeeTypeDesc = "x"}, User, 9))
        ' No row with the key: RowCount 0.
        Assert.False(New EmployeesDAL().AddUpdateOrDeleteEmployee(New Employee With {.EmployeeID = -5, .StartDate = Today}, Enums.ABCAction.Update))
        Assert.False(New EmployeeActionsDAL().AddUpdateOrDeleteEmployeeActions(New EmployeeActions With {.EmployeeActionID = -5}, User, 3))
        Assert.False(New EmployeeShiftsDAL().AddUpdateOrDeleteEmployeeShift(New EmployeeShift With {.ShiftNumber = -5}, User, 2))
        Assert.False(New EmployeeTimeDAL().AddUpdateOrDeleteEmployeeTime(New EmployeeTime With {.ShiftID = -5}, User, 3))
        Assert.False(New EmployeeTimeDAL().AddEmployeeTimeLog(New EmployeeTimeLog With {.ShiftID = -5, .PreviousValue = "", .FieldChange = "x"}, User))
    End Sub

    <Fact>
    Public Sub EmployeeRetrieves_FilterOfMinusOneLeavesTheParameterOff()
        Dim empA = NewID(), empB = NewID()
        AddAction(empA, 1)
        AddAction(empB, 1)
        Dim all = New EmployeeActionsDAL().RetrieveEmployeeActions()
        Assert.Contains(all, Function(x) x.EmployeeID = empA)
        Assert.Contains(all, Function(x) x.EmployeeID = empB)
        Assert.Equal(empA, Assert.Single(New EmployeeActionsDAL().RetrieveEmployeeActions(-1, empA)).EmployeeID)
        Dim t = ClockIn(empA, 1, Minute(1))
        Assert.Contains(New EmployeeTimeDAL().RetrieveEmployeeTime(), Function(x) x.ShiftID = t.ShiftID)
    End Sub

    <Fact>
    Public Sub EmployeeRetrieves_FailureGivesNothing()
        Assert.Null(New EmployeeShiftsDAL().RetrieveEmployeeShifts(-1, DeadConnection))
        Assert.Null(New EmployeeTypesDAL().RetrieveEmployeeTypes(-1, DeadConnection))
        Assert.Null(New EmployeesDAL().RetrieveEmployees(DeadConnection))
        Assert.Null(New EmployeesDAL().RetrieveClockedInEmployees(DeadConnection))
        Assert.Null(New EmployeeTimeDAL().RetrieveEmployeeTimeByEmployeeID(1, DeadConnection))
    End Sub

#End Region

End Class
