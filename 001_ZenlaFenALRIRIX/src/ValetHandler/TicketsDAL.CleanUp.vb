' Runs the currently-parked clean-up stored procedure for one arrival day and reports how it went.
' The day, default rate, employee and location IDs, commit flag and user name go in as parameters.
' The first row of the first returned table carries an error number, and zero means success. On
' success, the output row count is copied back to the caller. A nonzero error, or a missing
' dataset, table or row, is logged and yields False, while exceptions are logged and rethrown.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports System.Data
Imports System.Data.SqlClient
Namespace ValetHandler
    Partial Public Class TicketsDAL
        Inherits GenericDALv2(Of TicketInformation)

        Public Function ClenUpCurrentlyParked(ArrivalDateTime As Date, GuestTypeID As Integer,
RateID As Integer, EmployeeID As Integer, LocationID As Integer, UserName As String,
ByRef ErrorID As Integer, ByRef TotalRowAffected As Integer, Optional Commit As Boolean = False) As Boolean
            Dim retval As Boolean
            Dim ResultError As Integer
            Dim mycommand As SqlClient.SqlCommand
            Dim DS As DataSet

            Try
                mycommand = New SqlClient.SqlCommand("[val].[CurrentlyParkedCleanUp]")

                ' The time of day is discarded, so an arrival at 14:35 is sent as that day's
                ' "00:00:00.000". The invariant culture keeps digits and separators the same
                ' whatever the server's locale.
                mycommand.Parameters.Add(New SqlParameter("@DateTime", SqlDbType.NVarChar)).Value = ArrivalDateTime.ToString("yyyy-MM-dd 00:00:00.000", System.Globalization.CultureInfo.InvariantCulture)

                ' @GuestType is left out entirely when DBHelper.CheckSqlInt maps the ID to DBNull.
                If Not DBHelper.CheckSqlInt(GuestTypeID).Equals(DBNull.Value) Then
                    mycommand.Parameters.Add(New SqlParameter("@GuestType", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(GuestTypeID)
                End If

                mycommand.Parameters.Add(New SqlParameter("@DefaultRateID", SqlDbType.Int)).Value = RateID
                mycommand.Parameters.Add(New SqlParameter("@DefaultEmployeeID", SqlDbType.Int)).Value = EmployeeID
                mycommand.Parameters.Add(New SqlParameter("@DefaultLocationID", SqlDbType.Int)).Value = LocationID

                mycommand.Parameters.Add(New SqlParameter("@Commit", SqlDbType.Bit)).Value = Commit
                ' This is an output parameter, read only after the procedure has run.
                mycommand.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                mycommand.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                ' The property ID comes from configuration and falls back to "1".
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                ' @PropertyID is sent only when the value is above 1, so the default value of 1
                ' adds no parameter.
                If _PropertyID > 1 Then mycommand.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                mycommand.CommandType = CommandType.StoredProcedure

                DS = MyBase.GetDataSetFromCommand(mycommand)

                If Not IsNothing(DS) Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The procedure returns its status as a row rather than raising an
                            ' error, so the status is read from the first row.
                            ResultError = DS.Tables(0).Rows(0).Item("ErrorNumber")
                            ErrorID = ResultError

                            If ResultError = 0 Then
                                If mycommand.Parameters.Contains("@RowCount") Then
                                    Try
                                        ' A negative count leaves the caller's TotalRowAffected as
                                        ' it was.
                                        If mycommand.Parameters("@RowCount").Value > -1 Then TotalRowAffected = mycommand.Parameters("@RowCount").Value
                                    Catch ex As Exception

                                    Finally
                                        ' Because this is in the Finally block, a success reported
                                        ' by the procedure still returns True even if reading the
                                        ' output count throws.
                                        retval = True
                                    End Try

                                End If
                            Else
                                retval = False
                                If DS.Tables(0).Rows.Count > 0 Then
                                    ' All six error columns are logged together with the method
                                    ' name.
                                    _log.Error(
                                                    String.Format("An error ocurred on method {0}, TicketDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                    "ClenUpCurrentlyParked",
                                                    CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")),
                                                    CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")),
                                                    CStr(DS.Tables(0).Rows(0).Item("ErrorState")),
                                                    CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")),
                                                    CStr(DS.Tables(0).Rows(0).Item("ErrorLine")),
                                                    CStr(DS.Tables(0).Rows(0).Item("ErrorMessage")))
                                                )
                                End If
                            End If
                        Else
                            retval = False
                            _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "ClenUpCurrentlyParked"))
                        End If
                    Else
                        retval = False
                        _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. DS.Tables = 0, expecting > 0 ", "ClenUpCurrentlyParked"))
                    End If
                Else
                    retval = False
                    _log.Error(String.Format("An error ocurred on method {0}, TicketDAL. DS variable is nothing", "ClenUpCurrentlyParked"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, TicketDAL.", "ClenUpCurrentlyParked"), ex)
                retval = False
                ' The exception is rethrown, so this path never returns False to the caller; the
                ' Finally block below still runs.
                Throw
            Finally
                ' Disposing here frees the command and the dataset on every path, including the
                ' rethrow.
                If Not mycommand Is Nothing Then mycommand.Dispose()
                mycommand = Nothing
                If Not DS Is Nothing Then DS.Dispose()
                DS = Nothing
            End Try

            Return retval
        End Function

    End Class
End Namespace
