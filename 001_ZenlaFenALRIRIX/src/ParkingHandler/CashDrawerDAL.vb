' Records a cash drawer opening for a user through the prk.AddOpenCashDrawer stored procedure. The
' single method builds the command, adds @PropertyID only for configured property IDs above 1,
' runs it through the GenericDALv2 data set helper, and judges success from the ErrorNumber status
' row and the @RowCount output parameter, the same pattern the parking spot writes follow.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
    ''' <summary>
    ''' The Area type argument only fixes the base class's generic type; the method here uses
    ''' GetDataSetFromCommand, not row mapping.
    ''' </summary>
    Public Class CashDrawerDAL
        Inherits GenericDALv2(Of Area)
        Public Function AddOpenCashDrawer(ByVal UserID As Integer, ByVal Message As String) As Boolean
            Dim ErrorNumber As Integer

            Using Command As New SqlCommand("[prk].[AddOpenCashDrawer]")
                Dim DS As DataSet = Nothing
                Try
                    Command.CommandType = CommandType.StoredProcedure
                    Command.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID
                    Command.Parameters.Add(New SqlParameter("@Message", SqlDbType.NVarChar)).Value = Message
                    Command.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                    Command.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                    'Added 05-18-2021 Added PropertyID
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    ' With the default "1" or any configured value up to 1, no @PropertyID is sent
                    ' to the procedure.
                    If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    DS = MyBase.GetDataSetFromCommand(Command)
                    If DS IsNot Nothing Then
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")

                                'Added line 10-06-2011
                                If ErrorNumber = 0 Then
                                    'Added if statement 11-28-2011
                                    If Command.Parameters.Contains("@RowCount") Then
                                        If CInt(Command.Parameters.Item("@RowCount").Value) > 0 Then
                                            AddOpenCashDrawer = True

                                        Else
                                            'Added return inside else 11-28-2011
                                            AddOpenCashDrawer = False
                                            _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        End If
                                    End If
                                Else
                                    AddOpenCashDrawer = False
                                    ' Every error column of the status row is written to the log
                                    ' before False is returned.
                                    _log.Error(String.Format("An error ocurred on method {0}, CashDrawer. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddOpenCashDrawer", CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")), CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(DS.Tables(0).Rows(0).Item("ErrorState")), CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(DS.Tables(0).Rows(0).Item("ErrorLine")), CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                                End If
                            Else
                                AddOpenCashDrawer = False
                                'Added 11-28-2011
                                _log.Error(String.Format("An error ocurred on method {0}, CashDrawerDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddOpenCashDrawer"))
                            End If
                        Else
                            AddOpenCashDrawer = False
                            'Added 11-28-2011
                            _log.Error(String.Format("An error ocurred on method {0}, CashDrawerDAL. DS.Tables = 0, expecting > 0 ", "AddOpenCashDrawer"))
                        End If
                    Else
                        AddOpenCashDrawer = False
                        'Added 11-28-2011
                        _log.Error(String.Format("An error ocurred on method {0}, CashDrawerDAL. DS variable is nothing", "AddOpenCashDrawer"))
                    End If
                Catch ex As Exception
                    ' The class's full name and the method name are taken by reflection, so the
                    ' log entry identifies this method without a hard-coded string.
                    _log.Error(String.Format("An error Ocurred. {0} - {1}", System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodInfo.GetCurrentMethod().Name), ex)

                    ' As in the other methods, exceptions are logged and rethrown so the caller
                    ' can tell an exception apart from a rejected insert.
                    Throw
                Finally
                    ' The data set is disposed even when an exception is thrown.
                    If DS IsNot Nothing Then DS.Dispose()
                End Try
            End Using
        End Function
    End Class

End Namespace
