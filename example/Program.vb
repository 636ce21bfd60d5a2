Imports CommonUtilities
Imports ZenlaFen.ALRIRIX.EmployeesHandler
Imports ZenlaFen.BRAMEVEX_Objects

''' <summary>
''' How a caller uses Back end: adds two employees through EmployeesDAL, lists the employees and
''' prints the two it added as they came back. The database is the one that the ConnectionString
''' setting of app.config names (the SQL Server stand-in, started by stubs/SqlServer/start).
''' </summary>
Module Program

    Function Main() As Integer
        Dim dal As New EmployeesDAL()
        Dim stamp As String = DateTime.Now.ToString("MMddHHmmss")
        Dim added As New List(Of Employee)
        For Each name In {({"Ana", "Lopez"}), ({"Ben", "Okafor"})}
            Dim employee As New Employee With {.EmployeeNumber = name(0).Substring(0, 1) & stamp, .FirstName = name(0),
                .LastName = name(1), .Title = "Valet", .StartDate = Today, .IsAvailable = True}
            If Not dal.AddUpdateOrDeleteEmployee(employee, Enums.ABCAction.Create) Then
                Console.WriteLine($"Could not add {name(0)} {name(1)}.")
                Return 1
            End If
            Console.WriteLine($"Added {employee.FirstName} {employee.LastName}: EmployeeID {employee.EmployeeID}")
            added.Add(employee)
        Next

        Dim employees As List(Of Employee) = dal.RetrieveEmployees()
        If employees Is Nothing Then
            Console.WriteLine("Could not list the employees.")
            Return 1
        End If
        Console.WriteLine($"RetrieveEmployees gave {employees.Count} employees; the two added:")
        For Each e In employees.Where(Function(x) added.Any(Function(a) a.EmployeeID = x.EmployeeID))
            Console.WriteLine($"  {e.EmployeeID,5}  {e.EmployeeNumber,-12} {e.FirstName} {e.LastName}, {e.Title}, " &
                              $"started {e.StartDate:yyyy-MM-dd}, available: {e.IsAvailable}")
        Next
        Return 0
    End Function

End Module
