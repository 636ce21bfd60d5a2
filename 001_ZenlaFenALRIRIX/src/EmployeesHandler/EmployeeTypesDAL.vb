' Reads and writes employee type records through two stored procedures: one lists types,
' optionally filtered by ID, and one adds, updates or deletes a type according to an action code.
' Each method builds a SqlCommand, passes it to an inherited helper (GetListFromCommand or
' GetDataSetFromCommand), then disposes it in Finally. The write method checks an error row in the
' first result table and two output parameters for row count and new identity. On an add it copies
' the new identity back into the passed object.
Imports CommonUtilities

Namespace EmployeesHandler
Public Class EmployeeTypesDAL : Inherits GenericDALv2(Of BRAMEVEX_Objects.EmployeeType)

#Region "Public Methods"

    ''' <summary>
    ''' An ID of -1 means no filter. An empty connection string leaves Connection unset, so the
    ''' inherited helper decides the connection. Failures are logged and return Nothing, so callers
    ''' must check for it rather than for an empty list.
    ''' </summary>
    Function RetrieveEmployeeTypes(Optional EmployeeTypeID As Integer = -1, Optional ConnectionString As String = "") As List(Of BRAMEVEX_Objects.EmployeeType)

        Dim Cmd As SqlClient.SqlCommand

        Try

            Cmd = New SqlClient.SqlCommand("prk.RetrieveEmployee_Types")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Clear()

            ' For example, RetrieveEmployeeTypes(5) sends @EmployeeTypeID = 5, while
            ' RetrieveEmployeeTypes() sends no parameters at all.
            If EmployeeTypeID <> -1 Then Cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeTypeID", SqlDbType.Int)).Value = EmployeeTypeID

            If Not String.IsNullOrEmpty(ConnectionString) Then Cmd.Connection = New SqlClient.SqlConnection(ConnectionString)

            Return GetListFromCommand(Cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, EmployeeHandler.EmployeesDAL", "RetrieveEmployeeTypes"), ex)
            Return Nothing
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Cmd = Nothing
        End Try

    End Function

    Public Function AddUpdateOrDeleteEmployeeType(EmployeeType As BRAMEVEX_Objects.EmployeeType, aui As BRAMEVEX_Objects.AuthenticatedUserInformation, Action As Integer) As Boolean

        Dim _Result As Boolean
        Dim Cmd As SqlClient.SqlCommand
        Dim ErrorNumber As Integer
        Dim ds As DataSet

        Try

            Cmd = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteEmployee_Types")
            Cmd.CommandType = CommandType.StoredProcedure

            Cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeTypeID", SqlDbType.Int)).Value = EmployeeType.EmployeeTypeID

            ' A delete sends only the ID, the action and the two output parameters. The
            ' description, the flags and the username are skipped.
            If Action <> CommonUtilities.Enums.ActionsEnum.Delete Then
                ' An empty or null description is omitted entirely rather than sent as an empty
                ' string.
                If Not String.IsNullOrEmpty(EmployeeType.EmployeeTypeDesc) Then Cmd.Parameters.Add(New SqlClient.SqlParameter("@EmployeeTypeDesc", SqlDbType.NVarChar)).Value = EmployeeType.EmployeeTypeDesc

                Cmd.Parameters.Add(New SqlClient.SqlParameter("@IsRequiredTicket", SqlDbType.Bit)).Value = EmployeeType.IsRequiredTicket
                Cmd.Parameters.Add(New SqlClient.SqlParameter("@IsOpenGate", SqlDbType.Bit)).Value = EmployeeType.IsOpenGate
                Cmd.Parameters.Add(New SqlClient.SqlParameter("@IsRequiredTakePicture", SqlDbType.Bit)).Value = EmployeeType.IsRequiredTakePicture
                Cmd.Parameters.Add(New SqlClient.SqlParameter("@Cashier", SqlDbType.Bit)).Value = EmployeeType.Cashier
                Cmd.Parameters.Add(New SqlClient.SqlParameter("@IsPassbackControlled", SqlDbType.Bit)).Value = EmployeeType.IsPassbackControlled
                If Not String.IsNullOrEmpty(aui.Username) Then Cmd.Parameters.Add(New SqlClient.SqlParameter("@Username", SqlDbType.NVarChar)).Value = aui.Username
            End If
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action

            ' These output parameters are read from Cmd after the helper runs, so the helper must
            ' execute this same command object.
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            Cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

            ds = GetDataSetFromCommand(Cmd)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first row of the first result table carries the procedure's error
                        ' columns. Any nonzero ErrorNumber is logged together with its severity,
                        ' state, procedure, line and message, and the method returns False.
                        ErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")
                        If ErrorNumber = 0 Then
                            If Cmd.Parameters.Contains("@RowCount") Then
                                ' A call that succeeds but touches no rows returns False and logs
                                ' only a warning.
                                If CInt(Cmd.Parameters("@RowCount").Value) > 0 Then
                                    _Result = True
                                    If Action = CommonUtilities.Enums.ActionsEnum.Add Then
                                        ' Only on an add does the new ID from @Identity overwrite
                                        ' EmployeeType.EmployeeTypeID, so the caller's object
                                        ' holds the stored key afterwards.
                                        If Cmd.Parameters.Contains("@Identity") Then EmployeeType.EmployeeTypeID = CInt(Cmd.Parameters("@Identity").Value)
                                    End If
                                Else
                                    _Result = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            _Result = False
                            _log.Error(String.Format("An error ocurred on method {0}, EmployeeTypesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteEmployeeType", ds.Tables(0).Rows(0)("ErrorNumber"), ds.Tables(0).Rows(0)("ErrorSeverity"), ds.Tables(0).Rows(0)("ErrorState"), ds.Tables(0).Rows(0)("ErrorProcedure"), ds.Tables(0).Rows(0)("ErrorLine"), ds.Tables(0).Rows(0)("ErrorMessage")))
                        End If
                    Else
                        _Result = False
                        _log.Error(String.Format("An error ocurred on method {0}, EmployeeTypesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteEmployeeType"))
                    End If
                Else
                    _Result = False
                    _log.Error(String.Format("An error ocurred on method {0}, EmployeeTypesDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteEmployeeType"))
                End If
            Else
                _Result = False
                _log.Error(String.Format("An error ocurred on method {0}, EmployeeTypesDAL. DS variable is nothing", "AddUpdateOrDeleteEmployeeType"))
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, EmployeeTypesDAL.", "AddUpdateOrDeleteEmployeeType"), ex)
            _Result = False
            ' Rethrowing hands the exception to the caller instead of returning False. The Finally
            ' block still disposes the command and the dataset.
            Throw
        Finally
            If Cmd IsNot Nothing Then Cmd.Dispose()
            Cmd = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return _Result

    End Function

#End Region

End Class
End Namespace
