' Wraps two stored procedures that read and write employee action records. Each call builds a
' fresh SqlCommand, hands it to the inherited GenericDALv2 helpers and disposes it afterwards.
' RetrieveEmployeeActions adds filter parameters only for arguments the caller supplied, and
' returns the mapped list, or Nothing after logging any exception.
' AddUpdateOrDeleteEmployeeActions sends the record with an Action code, then judges success from
' an ErrorNumber row in the first result table and from the @RowCount output parameter, copying
' @Identity back onto the object for inserts. Both methods read PropertyID from configuration on
' every call and store it in the inherited _PropertyID field.
Imports System.Data
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace EmployeesHandler
    Public Class EmployeeActionsDAL
        Inherits GenericDALv2(Of EmployeeActions)

#Region "Methods"
        ''' <summary>
        ''' -1 is the "no filter" value for both IDs, so an ID of -1 can't be searched for; with
        ''' both left at -1 the procedure gets no ID parameters at all.
        ''' </summary>
        Public Function RetrieveEmployeeActions(Optional ByVal EmployeeActionID As Integer = -1, Optional ByVal EmployeeID As Integer = -1) As List(Of EmployeeActions)
            Dim cmd As SqlCommand = Nothing
            Try
                cmd = New SqlCommand("prk.RetrieveEmployee_Actions")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                If EmployeeActionID <> -1 Then
                    Dim oParam As SqlParameter = New SqlParameter("@EmployeeActionID", SqlDbType.Int)
                    oParam.Value = EmployeeActionID
                    cmd.Parameters.Add(oParam)
                End If
                If EmployeeID <> -1 Then
                    Dim oParam As SqlParameter = New SqlParameter("@EmployeeID", SqlDbType.Int)
                    oParam.Value = EmployeeID
                    cmd.Parameters.Add(oParam)
                End If
                ' PropertyID is re-read from configuration on every call, with "1" as the default;
                ' a value CInt can't convert throws and lands in the Catch below. Only values
                ' above 1 are sent, so 1, 0 or a negative number all call the procedure without
                ' @PropertyID.
                _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                If _PropertyID > 1 Then
                    Dim oParam As SqlParameter = New SqlParameter("@PropertyID", SqlDbType.Int)
                    oParam.Value = _PropertyID
                    cmd.Parameters.Add(oParam)
                End If
                Return GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveEmployeeActions)}, EmployeeHandler.EmployeeActionsDAL", ex)
                ' Any failure returns Nothing rather than an empty list, so callers must check for
                ' Nothing before iterating.
                Return Nothing
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try
        End Function

        Public Function AddUpdateOrDeleteEmployeeActions(ByVal EmployeeAction As EmployeeActions, ByVal aui As AuthenticatedUserInformation, ByVal Action As Integer, Optional ByVal ConnectionString As String = "") As Boolean
            Dim cmd As SqlCommand = Nothing
            Dim ds As DataSet = Nothing
            Try

                cmd = New SqlCommand("prk.AddUpdateOrDeleteEmployee_Actions")
                cmd.CommandType = CommandType.StoredProcedure
                Dim oParam As SqlParameter = New SqlParameter("@EmployeeActionID", SqlDbType.Int)
                oParam.Value = EmployeeAction.EmployeeActionID
                cmd.Parameters.Add(oParam)
                oParam = New SqlParameter("@EmployeeID", SqlDbType.Int)
                oParam.Value = EmployeeAction.EmployeeID
                cmd.Parameters.Add(oParam)
                oParam = New SqlParameter("@ParkingTransID", SqlDbType.Int)
                oParam.Value = EmployeeAction.ParkingTransID
                cmd.Parameters.Add(oParam)
                ' A non-empty connection string attaches a new SqlConnection to the command;
                ' otherwise no connection is set here.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If
                ' The date is sent only when it is set: a value formatting as 01010001 is the
                ' default Date (January 1 of year 1), which lies outside the SmallDateTime range
                ' starting in 1900, so @ActionDateTime is left off instead.
                If Action <> 3 Then
                    'Set the date from the object
                    If Not String.IsNullOrEmpty(EmployeeAction.ActionDateTime) AndAlso EmployeeAction.ActionDateTime.ToString("MMddyyyy") <> "01010001" Then
                        oParam = New SqlParameter("@ActionDateTime", SqlDbType.SmallDateTime)
                        oParam.Value = EmployeeAction.ActionDateTime
                        cmd.Parameters.Add(oParam)
                    End If
                    oParam = New SqlParameter("@ActionType", SqlDbType.Decimal)
                    oParam.Value = EmployeeAction.ActionType
                    cmd.Parameters.Add(oParam)
                    ' Username is optional: a Nothing user object or an empty name just omits
                    ' @Username, so this method accepts aui = Nothing.
                    If aui IsNot Nothing Then
                        If Not String.IsNullOrEmpty(aui.Username) Then
                            oParam = New SqlParameter("@Username", SqlDbType.NVarChar)
                            oParam.Value = aui.Username
                            cmd.Parameters.Add(oParam)
                        End If
                    End If
                    _PropertyID = CInt(ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"))
                    If _PropertyID > 1 Then
                        oParam = New SqlParameter("@PropertyID", SqlDbType.Int)
                        oParam.Value = _PropertyID
                        cmd.Parameters.Add(oParam)
                    End If
                End If
                oParam = New SqlParameter("@Action", SqlDbType.Int)
                oParam.Value = Action
                cmd.Parameters.Add(oParam)
                ' @RowCount and @Identity are output parameters filled by the procedure and are
                ' read only after GetDataSetFromCommand returns.
                oParam = New SqlParameter("@RowCount", SqlDbType.Int)
                oParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(oParam)
                oParam = New SqlParameter("@Identity", SqlDbType.Int)
                oParam.Direction = ParameterDirection.Output
                cmd.Parameters.Add(oParam)

                ds = GetDataSetFromCommand(cmd)

                ' The first row of the first result table must carry ErrorNumber, with 0 meaning
                ' success, plus the ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine and
                ' ErrorMessage columns used in the log below; a missing dataset, table or row is
                ' logged and counts as failure.
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim errNum As Integer = CInt(ds.Tables(0).Rows(0).Item("ErrorNumber"))
                            If errNum = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' Example: an insert reporting ErrorNumber 0, @RowCount 1 and
                                    ' @Identity 57 sets EmployeeActionID to 57 and returns True,
                                    ' while @RowCount 0 with no error only warns and returns
                                    ' False.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        'Retrieve the EmployeeActionID if Action = 1 (Insert)
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                EmployeeAction.EmployeeActionID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                        Return True
                                    Else
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        Return False
                                    End If
                                End If
                            Else
                                _log.Error(
                                    $"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeActions)}, EmployeeActionsDAL. ErrorNumer:{CStr(ds.Tables(0).Rows(0).Item("ErrorNumber"))}, Severity:{CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity"))}, State:{CStr(ds.Tables(0).Rows(0).Item("ErrorState"))}, Procedure:{CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure"))}, Line:{CStr(ds.Tables(0).Rows(0).Item("ErrorLine"))}, Message:{CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))} ")
                                Return False
                            End If
                        Else
                            _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeActions)}, EmployeeActionsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")
                            Return False
                        End If
                    Else
                        _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeActions)}, EmployeeActionsDAL. DS.Tables = 0, expecting > 0 ")
                        Return False
                    End If
                Else
                    'the ds is nothing
                    _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeActions)}, EmployeeActionsDAL. DS variable is nothing")
                    Return False
                End If
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteEmployeeActions)}, EmployeeActionsDAL.", ex)
                ' Unlike RetrieveEmployeeActions, this method lets exceptions reach the caller
                ' after logging them.
                Throw
            Finally
                ' Command and dataset are disposed on every path, including the early Returns and
                ' the rethrow.
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
                If Not ds Is Nothing Then ds.Dispose()
                ds = Nothing
            End Try
        End Function

#End Region

    End Class
End Namespace
