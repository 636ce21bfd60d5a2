' Reads and writes gate-opening records through prk stored procedures, on top of the GenericDALv2
' base, which supplies the command helpers, the _PropertyID field and the _log logger.
' RetrieveOpenGate builds an optionally filtered query and hands it to GetListFromCommand.
' AddUpdateOrDeleteOpenGate packs one record plus an action code into a single procedure call,
' then reads a status row and two output parameters. Both methods re-read PropertyID from
' configuration on each call and send it only when it exceeds 1. Exceptions are logged and
' rethrown, and the command is disposed in a Finally block.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ParkingHandler

    Public Class OpenGateDAL
        Inherits GenericDALv2(Of OpenGate)

        Public Function RetrieveOpenGate(Optional ByVal OpenGateID As Integer = -1, Optional ByVal DeviceID As Integer = -1) As List(Of OpenGate)

            Dim oReturnList As New List(Of OpenGate)
            Dim oCmd As SqlCommand = Nothing

            Try

                oCmd = New SqlCommand("prk.RetrieveOpenGate")
                oCmd.CommandType = CommandType.StoredProcedure

                'Create Parameters if Required   
                If OpenGateID <> -1 Then oCmd.Parameters.Add(New SqlParameter("@OpenGateID", SqlDbType.BigInt)).Value = OpenGateID
                If DeviceID <> -1 Then oCmd.Parameters.Add(New SqlParameter("@DeviceID", SqlDbType.Int)).Value = DeviceID

                'add propertyID
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                ' The configured value defaults to "1" when the key is absent, and a property of 1
                ' or lower is not sent, so the procedure then runs without a property filter.
                If (_PropertyID) > 1 Then
                    oCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                'Get The List of Objects
                oReturnList = GetListFromCommand(oCmd)

            Catch ex As Exception
                ' The exception is logged and then rethrown, so callers get the exception rather
                ' than a list.
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveOpenGate"), ex)
                oReturnList = Nothing
                Throw
            Finally
                ' This runs on success and on exception alike, so the command is released even
                ' when the call fails.
                If oCmd IsNot Nothing Then oCmd.Dispose()
                oCmd = Nothing
            End Try

            Return oReturnList

        End Function

        Public Function AddUpdateOrDeleteOpenGate(ByRef OpenGate As OpenGate, ByVal Action As Integer, ByVal UserName As String) As Boolean

            Dim bResult As Boolean
            Dim oCmd As SqlCommand = Nothing
            Dim oDS As DataSet = Nothing
            Dim ErrorNumber As Integer

            Try

                oCmd = New SqlCommand("prk.AddUpdateOrDeleteOpenGate")

                oCmd.CommandType = CommandType.StoredProcedure

                'call store to Add/Update/Delete
                'Create Parameters
                oCmd.Parameters.Add(New SqlParameter("@OpenGateID", SqlDbType.Int)).Value = OpenGate.OpenGateID

                ' Deletes send only the ID, the action, the user name and the output parameters.
                ' The record's other fields and PropertyID are skipped.
                If Action <> ActionType.Delete Then
                    ' A zero DeviceID or COMPort and an unset OpenGateDateTime (the DateTime
                    ' default) count as not supplied and are left out. IsGateOpen and EmployeeID
                    ' are always sent, including False and 0.
                    If OpenGate.DeviceID <> 0 Then oCmd.Parameters.Add(New SqlParameter("@DeviceID", SqlDbType.Int)).Value = OpenGate.DeviceID
                    If OpenGate.COMPort <> 0 Then oCmd.Parameters.Add(New SqlParameter("@COMPort", SqlDbType.Int)).Value = OpenGate.COMPort
                    If OpenGate.OpenGateDateTime <> Nothing Then oCmd.Parameters.Add(New SqlParameter("@OpenGateDateTime", SqlDbType.DateTime)).Value = OpenGate.OpenGateDateTime
                    oCmd.Parameters.Add(New SqlParameter("@IsGateOpen", SqlDbType.Bit)).Value = OpenGate.IsGateOpen
                    oCmd.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = OpenGate.EmployeeID

                    'add propertyID
                    _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                    If (_PropertyID) > 1 Then
                        oCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If

                End If

                oCmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' The procedure fills @RowCount and @Identity, and they are read back only after
                ' GetDataSetFromCommand returns.
                oCmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                oCmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                oCmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                oDS = GetDataSetFromCommand(oCmd)
                If oDS IsNot Nothing Then
                    If oDS.Tables.Count > 0 Then
                        If oDS.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first result table carries the procedure's
                            ' status. ErrorNumber 0 means success, and the other Error* columns
                            ' describe a failure.
                            ErrorNumber = oDS.Tables(0).Rows(0).Item("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If oCmd.Parameters.Contains("@RowCount") Then
                                    If oCmd.Parameters("@RowCount").Value > 0 Then
                                        bResult = True
                                        ' Example: an insert with OpenGateID 0, where the
                                        ' procedure returns ErrorNumber 0, @RowCount 1 and
                                        ' @Identity 57, sets the caller's OpenGate.OpenGateID to
                                        ' 57 and returns True.
                                        If Action = ActionType.Insert Then
                                            If oCmd.Parameters.Contains("@Identity") Then
                                                OpenGate.OpenGateID = oCmd.Parameters("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        bResult = False
                                        ' A clean run that touched no rows, such as an update to
                                        ' an ID that does not exist, returns False with only a
                                        ' warning.
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                bResult = False
                                _log.Error(String.Format("An error ocurred on method {0}, OpenGateDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteOpenGate",
                                     oDS.Tables(0).Rows(0).Item("ErrorNumber"), oDS.Tables(0).Rows(0).Item("ErrorSeverity"), oDS.Tables(0).Rows(0).Item("ErrorState"),
                                     oDS.Tables(0).Rows(0).Item("ErrorProcedure"), oDS.Tables(0).Rows(0).Item("ErrorLine"), oDS.Tables(0).Rows(0).Item("ErrorMessage")))
                            End If
                        Else
                            bResult = False
                            _log.Error(String.Format("An error ocurred on method {0}, OpenGateDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteOpenGate"))
                        End If
                    Else
                        bResult = False
                        _log.Error(String.Format("An error ocurred on method {0}, OpenGateDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteOpenGate"))
                    End If
                Else
                    bResult = False
                    _log.Error(String.Format("An error ocurred on method {0}, OpenGateDAL. DS variable is nothing", "AddUpdateOrDeleteOpenGate"))
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, OpenGateDAL.", "AddUpdateOrDeleteOpenGate"), ex)
                bResult = False
                Throw
            Finally
                If oCmd IsNot Nothing Then oCmd.Dispose()
                oCmd = Nothing
                If oDS IsNot Nothing Then
                    oDS.Dispose()
                    oDS = Nothing
                End If
            End Try

            Return bResult

        End Function

    End Class

End Namespace
