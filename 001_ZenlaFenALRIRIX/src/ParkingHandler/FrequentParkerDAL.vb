' Reads and writes frequent parker activity records through stored procedures in the val schema,
' building on GenericDALv2 of FrequentParkerActivity and its GetDataSetFromCommand and _log
' members. The two write methods build the same parameter set for the same procedure, choose which
' parameters to send by the Action code, and judge success from an ErrorNumber row in the first
' result table plus the @RowCount output. They differ in how the connection is set and in which ID
' field receives @Identity: the first fills FrequentParkerActivityID, the AtMaster variant fills
' MasterFrequentParkerActivityID. The read method sends only the filters that carry values and
' returns a copy of the first result table. Every method logs failures, rethrows exceptions and
' disposes its command and dataset in Finally.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ParkingHandler
''' <summary>
''' A Class that handles Frequent Parker Activity
''' </summary>
''' <remarks>This class handles loading, inserting and updating Frequent Parker Activity</remarks>
Public Class FrequentParkerDAL
    Inherits GenericDALv2(Of FrequentParkerActivity)

    Public Function AddUpdateOrDeleteFrequentParkerActivity(ByRef FrequentParker As FrequentParkerActivity, Action As Integer, AUI As AuthenticatedUserInformation, Optional Connection As SqlConnection = Nothing, Optional ConnectionString As String = "") As Boolean
        Dim cmdToExecute As SqlCommand
        Dim ds As DataSet
        Dim intErrNum As Integer
        Try
            cmdToExecute = New SqlCommand("val.AddUpdateOrDeleteFrequentParkerActivity")
            cmdToExecute.CommandType = CommandType.StoredProcedure
            ' A caller-supplied connection is used as is. Otherwise a new connection is built from
            ' ConnectionString, and this method never disposes it.
            If Connection Is Nothing Then Connection = New SqlConnection(ConnectionString)
            cmdToExecute.Connection = Connection

            ' Actions 2 and 3 send every field without checks, so the object should be fully
            ' populated. An Action other than 1, 2 or 3 sends only @Action, the two outputs and
            ' @Username.
            If Action = 3 Or Action = 2 Then
                cmdToExecute.Parameters.Add(New SqlParameter("@FrequentParkerActivityID", SqlDbType.BigInt)).Value = FrequentParker.FrequentParkerActivityID
                cmdToExecute.Parameters.Add(New SqlParameter("@MasterDriverID", SqlDbType.BigInt)).Value = FrequentParker.MasterDriverID
                cmdToExecute.Parameters.Add(New SqlParameter("@MasterVehicleID", SqlDbType.BigInt)).Value = FrequentParker.MasterVehicleID
                cmdToExecute.Parameters.Add(New SqlParameter("@CheckIn_DateTime", SqlDbType.DateTime)).Value = FrequentParker.CheckIn_DateTime
                cmdToExecute.Parameters.Add(New SqlParameter("@PaidDateTime", SqlDbType.DateTime)).Value = FrequentParker.PaidDateTime
                cmdToExecute.Parameters.Add(New SqlParameter("@LotID", SqlDbType.NVarChar)).Value = FrequentParker.LotId
                cmdToExecute.Parameters.Add(New SqlParameter("@Points", SqlDbType.Int)).Value = FrequentParker.Points
                cmdToExecute.Parameters.Add(New SqlParameter("@TotalFee", SqlDbType.Money)).Value = FrequentParker.TotalFee
                cmdToExecute.Parameters.Add(New SqlParameter("@Status", SqlDbType.TinyInt)).Value = FrequentParker.Status
                cmdToExecute.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = FrequentParker.TicketNumber
                cmdToExecute.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = FrequentParker.ParkingTransID
            End If

            ' Action 1 is the only case that sends @MasterFrequentParkerActivityID and the only
            ' one that reads @Identity back.
            If Action = 1 Then
                cmdToExecute.Parameters.Add(New SqlParameter("@FrequentParkerActivityID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(FrequentParker.FrequentParkerActivityID)
                ' Each value goes through String.IsNullOrEmpty, so it is judged by its string
                ' form. A value whose string form is empty leaves the parameter out, and the
                ' procedure then applies its own default for that parameter.
                If Not String.IsNullOrEmpty(FrequentParker.MasterDriverID) Then cmdToExecute.Parameters.Add(New SqlParameter("@MasterDriverID", SqlDbType.BigInt)).Value = FrequentParker.MasterDriverID
                If Not String.IsNullOrEmpty(FrequentParker.MasterVehicleID) Then cmdToExecute.Parameters.Add(New SqlParameter("@MasterVehicleID", SqlDbType.BigInt)).Value = FrequentParker.MasterVehicleID
                If Not String.IsNullOrEmpty(FrequentParker.CheckIn_DateTime) Then cmdToExecute.Parameters.Add(New SqlParameter("@CheckIn_DateTime", SqlDbType.DateTime)).Value = FrequentParker.CheckIn_DateTime
                If Not String.IsNullOrEmpty(FrequentParker.PaidDateTime) Then cmdToExecute.Parameters.Add(New SqlParameter("@PaidDateTime", SqlDbType.DateTime)).Value = FrequentParker.PaidDateTime
                If Not String.IsNullOrEmpty(FrequentParker.LotId) Then cmdToExecute.Parameters.Add(New SqlParameter("@LotID", SqlDbType.NVarChar)).Value = FrequentParker.LotId
                If Not String.IsNullOrEmpty(FrequentParker.Points) Then cmdToExecute.Parameters.Add(New SqlParameter("@Points", SqlDbType.Int)).Value = FrequentParker.Points
                If Not String.IsNullOrEmpty(FrequentParker.TotalFee) Then cmdToExecute.Parameters.Add(New SqlParameter("@TotalFee", SqlDbType.Money)).Value = FrequentParker.TotalFee
                If Not String.IsNullOrEmpty(FrequentParker.Status) Then cmdToExecute.Parameters.Add(New SqlParameter("@Status", SqlDbType.Int)).Value = FrequentParker.Status
                If Not String.IsNullOrEmpty(FrequentParker.TicketNumber) Then cmdToExecute.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = FrequentParker.TicketNumber
                If Not String.IsNullOrEmpty(FrequentParker.ParkingTransID) Then cmdToExecute.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = FrequentParker.ParkingTransID
                cmdToExecute.Parameters.Add(New SqlParameter("@MasterFrequentParkerActivityID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(FrequentParker.MasterFrequentParkerActivityID)
            End If

            ' @Action is always sent, so the procedure decides the operation from it, not from
            ' which parameters are present.
            cmdToExecute.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' @RowCount and @Identity are output parameters. Their values are read only after
            ' GetDataSetFromCommand has returned.
            cmdToExecute.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmdToExecute.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' @Username is omitted when the user name is empty. AUI itself must not be Nothing, or
            ' this line throws.
            If Not String.IsNullOrEmpty(AUI.Username) Then cmdToExecute.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username
            ds = GetDataSetFromCommand(cmdToExecute)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first row of the first table must carry an ErrorNumber column. The
                        ' other Error columns are read only when it is non-zero.
                        intErrNum = CInt(ds.Tables(0).Rows(0).Item("ErrorNumber"))
                        If intErrNum = 0 Then
                            If cmdToExecute.Parameters.Contains("@RowCount") Then
                                ' An ErrorNumber of 0 with a @RowCount of 0 counts as a failure
                                ' and returns False with a warning, not an error. For example, a
                                ' row count of 0 on Action 2 gives False.
                                If CInt(cmdToExecute.Parameters("@RowCount").Value) > 0 Then
                                    AddUpdateOrDeleteFrequentParkerActivity = True
                                    If Action = 1 Then
                                        ' CInt narrows the output value, which was declared as
                                        ' Int, before it is stored in the ID field.
                                        If cmdToExecute.Parameters.Contains("@Identity") Then FrequentParker.FrequentParkerActivityID = CInt(cmdToExecute.Parameters("@Identity").Value)
                                    End If
                                Else
                                    AddUpdateOrDeleteFrequentParkerActivity = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            ' A non-zero ErrorNumber returns False and logs all six Error columns
                            ' from the same row. The CStr calls throw if any of those columns is
                            ' DBNull.
                            AddUpdateOrDeleteFrequentParkerActivity = False
                            _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteModel", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                        End If
                    Else
                        AddUpdateOrDeleteFrequentParkerActivity = False
                        _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteFrequentParkerActivity"))
                    End If
                Else
                    AddUpdateOrDeleteFrequentParkerActivity = False
                    _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteFrequentParkerActivity"))
                End If
            Else
                AddUpdateOrDeleteFrequentParkerActivity = False
                _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL. DS variable is nothing", "AddUpdateOrDeleteFrequentParkerActivity"))
            End If
        Catch ex As Exception
            ' After logging, the exception is rethrown. The caller therefore sees the exception
            ' and never the False assigned on the next line.
            _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL.", "AddUpdateOrDeleteFrequentParkerActivity"), ex)
            AddUpdateOrDeleteFrequentParkerActivity = False
            Throw
        Finally
            ' The command and dataset are disposed here whether the call succeeded or threw. The
            ' connection is left open or closed as it was.
            If cmdToExecute IsNot Nothing Then
                cmdToExecute.Dispose()
            End If
            cmdToExecute = Nothing

            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
    End Function
    Public Function AddUpdateOrDeleteFrequentParkerActivityAtMaster(ByRef FrequentParker As FrequentParkerActivity, Action As Integer, AUI As AuthenticatedUserInformation, Optional Connection As SqlConnection = Nothing) As Boolean
        Dim cmdToExecute As SqlCommand
        Dim ds As DataSet
        Dim intErrNum As Integer
        Try
            cmdToExecute = New SqlCommand("val.AddUpdateOrDeleteFrequentParkerActivity")
            cmdToExecute.CommandType = CommandType.StoredProcedure
            ' Without a Connection argument, no connection is attached here, and whatever
            ' GetDataSetFromCommand does with a connectionless command applies.
            If Not Connection Is Nothing Then cmdToExecute.Connection = Connection

            If Action = 3 Or Action = 2 Then
                cmdToExecute.Parameters.Add(New SqlParameter("@FrequentParkerActivityID", SqlDbType.BigInt)).Value = FrequentParker.FrequentParkerActivityID
                cmdToExecute.Parameters.Add(New SqlParameter("@MasterDriverID", SqlDbType.BigInt)).Value = FrequentParker.MasterDriverID
                cmdToExecute.Parameters.Add(New SqlParameter("@MasterVehicleID", SqlDbType.BigInt)).Value = FrequentParker.MasterVehicleID
                cmdToExecute.Parameters.Add(New SqlParameter("@CheckIn_DateTime", SqlDbType.DateTime)).Value = FrequentParker.CheckIn_DateTime
                cmdToExecute.Parameters.Add(New SqlParameter("@PaidDateTime", SqlDbType.DateTime)).Value = FrequentParker.PaidDateTime
                cmdToExecute.Parameters.Add(New SqlParameter("@LotID", SqlDbType.NVarChar)).Value = FrequentParker.LotId
                cmdToExecute.Parameters.Add(New SqlParameter("@Points", SqlDbType.Int)).Value = FrequentParker.Points
                cmdToExecute.Parameters.Add(New SqlParameter("@TotalFee", SqlDbType.Money)).Value = FrequentParker.TotalFee
                cmdToExecute.Parameters.Add(New SqlParameter("@Status", SqlDbType.TinyInt)).Value = FrequentParker.Status
                cmdToExecute.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = FrequentParker.TicketNumber
                cmdToExecute.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = FrequentParker.ParkingTransID
            End If

            ' As in the first method, Action 1 sends the optional fields only when their string
            ' form is not empty, and always sends @MasterFrequentParkerActivityID.
            If Action = 1 Then
                cmdToExecute.Parameters.Add(New SqlParameter("@FrequentParkerActivityID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(FrequentParker.FrequentParkerActivityID)
                If Not String.IsNullOrEmpty(FrequentParker.MasterDriverID) Then cmdToExecute.Parameters.Add(New SqlParameter("@MasterDriverID", SqlDbType.BigInt)).Value = FrequentParker.MasterDriverID
                If Not String.IsNullOrEmpty(FrequentParker.MasterVehicleID) Then cmdToExecute.Parameters.Add(New SqlParameter("@MasterVehicleID", SqlDbType.BigInt)).Value = FrequentParker.MasterVehicleID
                If Not String.IsNullOrEmpty(FrequentParker.CheckIn_DateTime) Then cmdToExecute.Parameters.Add(New SqlParameter("@CheckIn_DateTime", SqlDbType.DateTime)).Value = FrequentParker.CheckIn_DateTime
                If Not String.IsNullOrEmpty(FrequentParker.PaidDateTime) Then cmdToExecute.Parameters.Add(New SqlParameter("@PaidDateTime", SqlDbType.DateTime)).Value = FrequentParker.PaidDateTime
                If Not String.IsNullOrEmpty(FrequentParker.LotId) Then cmdToExecute.Parameters.Add(New SqlParameter("@LotID", SqlDbType.NVarChar)).Value = FrequentParker.LotId
                If Not String.IsNullOrEmpty(FrequentParker.Points) Then cmdToExecute.Parameters.Add(New SqlParameter("@Points", SqlDbType.Int)).Value = FrequentParker.Points
                If Not String.IsNullOrEmpty(FrequentParker.TotalFee) Then cmdToExecute.Parameters.Add(New SqlParameter("@TotalFee", SqlDbType.Money)).Value = FrequentParker.TotalFee
                If Not String.IsNullOrEmpty(FrequentParker.Status) Then cmdToExecute.Parameters.Add(New SqlParameter("@Status", SqlDbType.Int)).Value = FrequentParker.Status
                If Not String.IsNullOrEmpty(FrequentParker.TicketNumber) Then cmdToExecute.Parameters.Add(New SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = FrequentParker.TicketNumber
                If Not String.IsNullOrEmpty(FrequentParker.ParkingTransID) Then cmdToExecute.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = FrequentParker.ParkingTransID
                cmdToExecute.Parameters.Add(New SqlParameter("@MasterFrequentParkerActivityID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(FrequentParker.MasterFrequentParkerActivityID)
            End If

            cmdToExecute.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            cmdToExecute.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmdToExecute.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            If Not String.IsNullOrEmpty(AUI.Username) Then cmdToExecute.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username
            ' Success is judged exactly as in the first method: ErrorNumber 0 in the first row and
            ' a positive @RowCount.
            ds = GetDataSetFromCommand(cmdToExecute)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        intErrNum = CInt(ds.Tables(0).Rows(0).Item("ErrorNumber"))
                        If intErrNum = 0 Then
                            If cmdToExecute.Parameters.Contains("@RowCount") Then
                                If CInt(cmdToExecute.Parameters("@RowCount").Value) > 0 Then
                                    AddUpdateOrDeleteFrequentParkerActivityAtMaster = True
                                    If Action = 1 Then
                                        ' On Action 1 this method writes the identity into
                                        ' MasterFrequentParkerActivityID and leaves
                                        ' FrequentParkerActivityID unchanged.
                                        If cmdToExecute.Parameters.Contains("@Identity") Then FrequentParker.MasterFrequentParkerActivityID = CInt(cmdToExecute.Parameters("@Identity").Value)
                                    End If
                                Else
                                    AddUpdateOrDeleteFrequentParkerActivityAtMaster = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddUpdateOrDeleteFrequentParkerActivityAtMaster = False
                            _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteModel", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                        End If
                    Else
                        AddUpdateOrDeleteFrequentParkerActivityAtMaster = False
                        _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteFrequentParkerActivity"))
                    End If
                Else
                    AddUpdateOrDeleteFrequentParkerActivityAtMaster = False
                    _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteFrequentParkerActivity"))
                End If
            Else
                AddUpdateOrDeleteFrequentParkerActivityAtMaster = False
                _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL. DS variable is nothing", "AddUpdateOrDeleteFrequentParkerActivity"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, FrequentParkerDAL.", "AddUpdateOrDeleteFrequentParkerActivity"), ex)
            AddUpdateOrDeleteFrequentParkerActivityAtMaster = False
            ' Rethrows after logging, the same as the first method.
            Throw
        Finally
            If cmdToExecute IsNot Nothing Then
                cmdToExecute.Dispose()
            End If
            cmdToExecute = Nothing

            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Returns True whenever no exception occurs, including when nothing matched. Callers must
    ''' therefore test dt for Nothing rather than rely on the return value. dt is ByRef so that any
    ''' table passed in is disposed and replaced.
    ''' </summary>
    Public Function RetrieveFrequentParkerActivity(ByVal FrequentParkerActivityID As Long, ParkingTransID As Long, TicketNumber As String, MasterDriverID As Long, StartDate As DateTime, EndDate As DateTime, ByRef dt As DataTable) As Boolean
        Dim ds As DataSet

        Dim cmdToExecute As SqlCommand
        Try
            cmdToExecute = New SqlCommand("[val].[RetrieveFrequentParkerActivity]")
            cmdToExecute.CommandType = CommandType.StoredProcedure
            cmdToExecute.Parameters.Clear()
            ' The incoming table is disposed and cleared first, so on an empty result dt comes
            ' back as Nothing rather than holding stale rows.
            If Not dt Is Nothing Then
                dt.Dispose()
                dt = Nothing
            End If

            ' IDs of zero or less are treated as "no filter" and omitted. For example, passing 0
            ' for everything except MasterDriverID filters only by driver.
            If FrequentParkerActivityID > 0 Then cmdToExecute.Parameters.Add("@FrequentParkerActivityID", SqlDbType.BigInt).Value = FrequentParkerActivityID
            If ParkingTransID > 0 Then cmdToExecute.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = ParkingTransID
            ' In Visual Basic, a Nothing string compares equal to "", so both leave the ticket
            ' filter out. The parameter size is 13, so longer ticket values are cut to 13
            ' characters.
            If TicketNumber <> "" Then cmdToExecute.Parameters.Add("@TicketNumber", SqlDbType.NVarChar, 13).Value = TicketNumber
            If MasterDriverID > 0 Then cmdToExecute.Parameters.Add("@MasterDriverID", SqlDbType.BigInt).Value = MasterDriverID
            ' Each date is sent only if DBHelper.IsValidSqlDateTime accepts it, so either bound
            ' can be left open.
            If DBHelper.IsValidSqlDateTime(StartDate) Then cmdToExecute.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = StartDate
            If DBHelper.IsValidSqlDateTime(EndDate) Then cmdToExecute.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = EndDate

            ' The result is copied into dt only when the first table has at least one row.
            ds = GetDataSetFromCommand(cmdToExecute)
            If (Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0) Then
                ' DataTable.Copy makes an independent table, so dt stays usable after ds is
                ' disposed in Finally.
                dt = ds.Tables(0).Copy
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveFrequentParkerActivity"), ex)
            Throw
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If cmdToExecute IsNot Nothing Then
                cmdToExecute.Dispose()
            End If
            cmdToExecute = Nothing
            ' Forces a full garbage collection after every call, whether or not it succeeded.
            GC.Collect()
        End Try
        ' Reached only when no exception was thrown, because the Catch block always rethrows.
        Return True
    End Function
End Class
End Namespace
