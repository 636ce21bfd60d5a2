' Loads guest arrival records into the database one record per call, and can empty the whole
' arrival list. Each method builds a stored-procedure command and runs it on the caller's
' connection when one is given. Both add a PropertyID parameter only when the configured
' PropertyID is above 1. Both methods log exceptions and then rethrow them, so failures reach the
' caller instead of turning into a False result.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports CommonUtilities.ConnectionHelper
Imports System.Xml.XPath


Namespace ValetHandler
    Public Class ArrivalClientDAL
        Inherits GenericDALv2(Of ArrivalClient)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Function AddArrivalListData(ArrivalClient As ArrivalClient, Optional ByVal conn As SqlClient.SqlConnection = Nothing) As Boolean
            Dim cmd As SqlClient.SqlCommand
            Dim ds As DataSet
            Try
                cmd = New SqlClient.SqlCommand("prk.AddArrivalList")
                cmd.CommandType = CommandType.StoredProcedure

                If Not conn Is Nothing Then
                    cmd.Connection = conn
                End If
                ' A name in "Last,First" form is split at the first comma. For "Smith,John" InStr
                ' gives 6, so the last name is Mid(name, 1, 5) = "Smith" and the first name is
                ' Mid(name, 7, 4) = "John". Nothing is trimmed, so "Smith, John" yields " John".
                ' For "Smith," (length 6, comma at 6) no @GuestFirstName is sent at all.
                If ArrivalClient.Name.Contains(",") Then
                    Dim Pos As Integer
                    Pos = InStr(ArrivalClient.Name, ",")
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@GuestLastName", SqlDbType.NVarChar, 50)).Value = Mid(ArrivalClient.Name, 1, Pos - 1)
                    If ArrivalClient.Name.Length > Pos Then cmd.Parameters.Add(New SqlClient.SqlParameter("@GuestFirstName", SqlDbType.NVarChar, 50)).Value = Mid(ArrivalClient.Name, Pos + 1, ArrivalClient.Name.Length - Pos)

                Else
                    ' Without a comma the whole name goes in as the last name and no first name
                    ' parameter is added.
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@GuestLastName", SqlDbType.NVarChar, 50)).Value = ArrivalClient.Name
                End If
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RoomNumber", SqlDbType.NVarChar, 10)).Value = ArrivalClient.Roomnumber
                ' Arrival and departure go in as strings of at most eight characters, so their
                ' format is whatever the ArrivalClient object holds.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ArrivalDate", SqlDbType.NVarChar, 8)).Value = ArrivalClient.Arrival
                cmd.Parameters.Add(New SqlClient.SqlParameter("@DepartureDate", SqlDbType.NVarChar, 8)).Value = ArrivalClient.Departure
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RegistrationNumber", SqlDbType.NVarChar, 20)).Value = ArrivalClient.ReservationNumber
                cmd.Parameters.Add(New SqlClient.SqlParameter("@GroupCode", SqlDbType.NVarChar, 20)).Value = ArrivalClient.Rate
                cmd.Parameters.Add(New SqlClient.SqlParameter("@VIP", SqlDbType.NVarChar, 1)).Value = ArrivalClient.Vip
                ' With the default "1", or any configured value of 1 or less, @PropertyID is not
                ' added to the command.
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                ' This output value is read only after the data set has been filled, together with
                ' the ErrorNumber column of the first row.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                ds = Me.GetDataSetFromCommand(cmd)
                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' A non-zero ErrorNumber means the procedure reported an error in its
                            ' result row; its Error* columns are copied into the log message.
                            If CInt(ds.Tables(0).Rows(0)("ErrorNumber")) = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        Return True
                                    Else
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        Return False
                                    End If
                                End If
                            Else
                                _log.Error(String.Format("An error ocurred on method {0}, AddArrivalListData. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", _
                                                         "ArrivalClientDAL", _
                                                         ds.Tables(0).Rows(0)("ErrorNumber"), _
                                                         ds.Tables(0).Rows(0)("ErrorSeverity"), _
                                                         ds.Tables(0).Rows(0)("ErrorState"), _
                                                         ds.Tables(0).Rows(0)("ErrorProcedure"), _
                                                         ds.Tables(0).Rows(0)("ErrorLine"), _
                                                         ds.Tables(0).Rows(0)("ErrorMessage")))
                                Return False
                            End If
                        Else
                            _log.Error(String.Format("An error ocurred on method {0}, ArrivalClientDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddArrivalListData"))
                            Return False
                        End If
                    Else
                        _log.Error(String.Format("An error ocurred on method {0}, ArrivalClientDAL. DS.Tables = 0, expecting > 0 ", "AddArrivalListData"))
                        Return False
                    End If
                Else
                    _log.Error(String.Format("An error ocurred on method {0}, ArrivalClientDAL. DS variable is nothing", "AddArrivalListData"))
                    Return False
                End If
                cmd.Parameters.Clear()
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ArrivalClientDAL.", "AddArrivalListData"), ex)
                AddArrivalListData = False
                Throw
            Finally
                If Not cmd Is Nothing Then cmd.Dispose()
                cmd = Nothing
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

        End Function

        ''' <summary>
        ''' Calls ExecuteNonQuery directly rather than a base helper, so the caller must pass a
        ''' connection that is already open; ADO.NET throws when a command has no open connection.
        ''' Any failure is logged and rethrown, so the method either returns True or throws.
        ''' </summary>
        Public Function ClearArrivalListData(Optional ByVal conn As SqlClient.SqlConnection = Nothing) As Boolean
            Dim cmd As SqlClient.SqlCommand
            Dim bResult As Boolean = True
            Try
                cmd = New SqlClient.SqlCommand("prk.ClearArrivalList")
                cmd.CommandType = CommandType.StoredProcedure
                If Not conn Is Nothing Then cmd.Connection = conn
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ArrivalClientDAL.", "AddArrivalListData"), ex)
                bResult = False
                Throw
            End Try
            ' Reached only on success, since the Catch rethrows.
            _log.Info(String.Format("End : {0}", System.Reflection.MethodBase.GetCurrentMethod().Name))
            Return bResult
        End Function


    End Class
End Namespace
