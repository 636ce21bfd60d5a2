''' <summary>
''' What the test classes share: SQL text run against the stand-in (for rows that no DAL call of
''' a job writes), unique tags and IDs so that reruns on the same database pass, and a connection
''' string to a port where nothing listens.
''' </summary>
Public Module TestData

    Public Const DeadConnection As String = "Data Source=127.0.0.1,1;Initial Catalog=ALRIRIX;User ID=x;Password=x;Encrypt=False;Connect Timeout=2"

    Private ReadOnly Rnd As New Random()

    ''' <summary>Runs SQL text, its values as @p0, @p1, ..., and gives the rows it returns.</summary>
    Public Function Table(ByVal text As String, ParamArray args() As Object) As DataTable
        Using conn As New SqlConnection(ConnectionHelper.DefaultConnectionString), cmd As New SqlCommand(text, conn)
            For i = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, args(i))
            Next
            Dim dt As New DataTable()
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>As Table, but gives the first cell (Nothing when there is none).</summary>
    Public Function Scalar(ByVal text As String, ParamArray args() As Object) As Object
        Dim dt = Table(text, args)
        If dt.Rows.Count = 0 OrElse dt.Columns.Count = 0 Then Return Nothing
        Return dt.Rows(0)(0)
    End Function

    ''' <summary>Random lower-case hex characters.</summary>
    Public Function NewTag(Optional ByVal length As Integer = 10) As String
        Return Guid.NewGuid().ToString("N").Substring(0, length)
    End Function

    ''' <summary>A random positive Int32 (IDs of rows the tests seed).</summary>
    Public Function NewId() As Integer
        SyncLock Rnd
            Return Rnd.Next(1000000, 2000000000)
        End SyncLock
    End Function

End Module
