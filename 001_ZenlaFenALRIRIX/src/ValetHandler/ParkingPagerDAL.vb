' Writes and reads parking pager records through two stored procedures in the val schema. The
' write method serves add, update and delete with one procedure, choosing which parameters to send
' from the Action value. It judges success from a status row plus the @RowCount output and reports
' failures only through its return value and ErrorID. The read method filters by device and,
' optionally, by parking transaction, and maps the first result table to ParkingPager objects. It
' logs and rethrows any exception.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ValetHandler
Public Class ParkingPagerDAL
    Inherits GenericDALv2(Of ParkingPager)

    ''' <summary>
    ''' Adds, Updates or deletes a parking pager record
    ''' </summary>
    ''' <param name="ErrorID">Error Number returned by the SP in case of error.</param>
    ''' <param name="ConnectionString"> Optional argument: specify a different connection string from the db in UseDB.config file</param>
    ''' <returns>True or False</returns>
    Public Function AddUpdateOrDeleteParkingPager(ByVal ParkingPager As ParkingPager, Action As CommonUtilities.Enums.Actions, ByRef ErrorID As Integer, Optional ConnectionString As String = "") As Boolean
        ' Returns True only when ErrorNumber is 0 and @RowCount is above zero. ErrorID is set only
        ' for a nonzero ErrorNumber and otherwise keeps the caller's value. Any exception is
        ' caught and logged, and the call returns False.
        Dim blnReturnedValue As Boolean
        Dim intErrorNumber As Integer


        Try

            'We need to create sql parameters to be used by the generic DAL insert command
            Dim myCmd As SqlClient.SqlCommand
            myCmd = New SqlClient.SqlCommand("val.AddUpdateOrDeleteParkingPager")

            myCmd.CommandType = System.Data.CommandType.StoredProcedure


            ' ParkingTransID is the only pager field sent for every action, so a delete identifies
            ' its record by this ID alone.
            myCmd.Parameters.Add(New SqlParameter("@ParkingTransID", Data.SqlDbType.BigInt)).Value = ParkingPager.ParkingTransID

            ' For a Delete, the request, delivery and page times, the pager number and @PropertyID
            ' are all left out; only the ID, @Action and @RowCount go to the procedure.
            If Action <> CommonUtilities.Enums.Actions.Delete Then
                myCmd.Parameters.Add(New SqlParameter("@RequestDateTime", Data.SqlDbType.DateTime)).Value = CommonUtilities.DBHelper.CheckSqlDateTime(ParkingPager.RequestDateTime)
                ' Date.MinValue is treated as unset, and such a time is left out rather than sent,
                ' while RequestDateTime is always sent. Example: with PageDateTime set and
                ' DeliveryDateTime at Date.MinValue, @PageDateTime is added and @DeliveryDateTime
                ' is not.
                If ParkingPager.DeliveryDateTime <> Date.MinValue Then
                    myCmd.Parameters.Add(New SqlParameter("@DeliveryDateTime", Data.SqlDbType.DateTime)).Value = CommonUtilities.DBHelper.CheckSqlDateTime(ParkingPager.DeliveryDateTime)
                End If
                If ParkingPager.PageDateTime <> Date.MinValue Then
                    myCmd.Parameters.Add(New SqlParameter("@PageDateTime", Data.SqlDbType.DateTime)).Value = CommonUtilities.DBHelper.CheckSqlDateTime(ParkingPager.PageDateTime)
                End If
                myCmd.Parameters.Add(New SqlParameter("@PagerNumber", Data.SqlDbType.NVarChar)).Value = ParkingPager.PagerNumber
                ' The same PropertyID rule as the other DAL methods applies: the configured value
                ' is sent only when above 1, and here only for add and update.
                _PropertyID = CType(CommonUtilities.ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"), Integer)
                If _PropertyID > 1 Then
                    myCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
            End If

            ' The enum goes out as its underlying integer, so the procedure receives the numeric
            ' values of Actions; renumbering the enum changes what the procedure is told to do.
            myCmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action

            myCmd.Parameters.Add(New SqlParameter("@RowCount", Data.SqlDbType.Int)).Direction = Data.ParameterDirection.Output

            ' ConnectionString is passed through as given, even when empty, so how an empty value
            ' is handled rests with GetDataSetFromCommand.
            Dim ds As DataSet = GetDataSetFromCommand(myCmd, ConnectionString)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The status row must carry ErrorNumber, and for a nonzero value every
                        ' error column logged below; a missing column or a DBNull ErrorNumber
                        ' throws and ends in the Catch.
                        intErrorNumber = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If intErrorNumber = 0 Then
                            If myCmd.Parameters.Contains("@RowCount") Then
                                If CType(myCmd.Parameters("@RowCount").Value, Integer) > 0 Then
                                    blnReturnedValue = True
                                Else
                                    blnReturnedValue = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            blnReturnedValue = False
                            ErrorID = intErrorNumber
                            _log.Error(String.Format("An error ocurred on method {0}, ParkingPagerDAL. ErrorNumber:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteParkingPager", ds.Tables(0).Rows(0).Item("ErrorNumber"), ds.Tables(0).Rows(0).Item("ErrorSeverity"), ds.Tables(0).Rows(0).Item("ErrorState"), ds.Tables(0).Rows(0).Item("ErrorProcedure"), ds.Tables(0).Rows(0).Item("ErrorLine"), ds.Tables(0).Rows(0).Item("ErrorMessage")))
                        End If
                    Else
                        blnReturnedValue = False
                        _log.Error(String.Format("An error ocurred on method {0}, HotelsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteParkingPager"))
                    End If
                Else
                    blnReturnedValue = False
                    _log.Error(String.Format("An error ocurred on method {0}, HotelsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteParkingPager"))
                End If
            Else
                blnReturnedValue = False
                _log.Error(String.Format("An error ocurred on method {0}, HotelsDAL. DS variable is nothing", "AddUpdateOrDeleteParkingPager"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingPagerDAL.", "AddUpdateOrDeleteParkingPager"), ex)

        End Try

        Return blnReturnedValue

    End Function

    ''' <summary>
    ''' Retrieves a list of ParkingPager for the specified ParkingTransID 
    ''' </summary>
    ''' <param name="ParkingTransID">The ParkingTransID for the ParkingPager we want to query.</param>
    ''' <param name="ConnectionString">Optional argument: specify a different connection string from the db in UseDB.config file</param>
    ''' <returns>A list of ParkingPager</returns>
    Public Function RetrieveParkingPager(DeviceID As Integer, Optional ByVal ParkingTransID As Int64 = 0, Optional ByVal ConnectionString As String = "") As List(Of ParkingPager)
        ' The list starts as Nothing and is replaced only when the first table has rows, so an
        ' empty result returns Nothing rather than an empty list.
        Dim lstReturnValue As List(Of ParkingPager) = Nothing
        Dim ds As DataSet = Nothing
        Dim myCmd As SqlClient.SqlCommand = Nothing
        Dim myConn As SqlConnection = Nothing

        Try
            myCmd = New SqlClient.SqlCommand("val.[RetrieveParkingPager]")
            myCmd.CommandType = System.Data.CommandType.StoredProcedure
            myCmd.Parameters.Clear()

            ' A non-empty ConnectionString builds a SqlConnection and attaches it to the command;
            ' this method owns that connection and disposes it in Finally.
            If Not String.IsNullOrEmpty(ConnectionString) Then
                myConn = New SqlConnection(ConnectionString)
                myCmd.Connection = myConn
            End If

            ' @DeviceID is always sent, 0 included. ParkingTransID is added only when above 0, so
            ' the default of 0 sends no transaction filter.
            myCmd.Parameters.Add(New SqlParameter("@DeviceID", Data.SqlDbType.Int)).Value = DeviceID
            If ParkingTransID > 0 Then
                myCmd.Parameters.Add(New SqlParameter("@ParkingTransID", Data.SqlDbType.BigInt)).Value = ParkingTransID
            End If
            _PropertyID = CType(CommonUtilities.ConfigHandler.GetConfigValue(Of String)("PropertyID", "1"), Integer)
            If _PropertyID > 1 Then
                myCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ds = GetDataSetFromCommand(myCmd)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then

                        lstReturnValue = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingPager)(ds.Tables(0))

                    End If
                End If
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveParkingPager"), ex)
            ' Unlike AddUpdateOrDeleteParkingPager, failures here are logged and rethrown, so
            ' callers see an exception instead of a Nothing result.
            Throw
        Finally
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If myCmd IsNot Nothing Then myCmd.Dispose()
            ' The connection is disposed only when this method created it; without a
            ' ConnectionString, myConn stays Nothing and nothing is disposed here.
            If myConn IsNot Nothing Then myConn.Dispose()
            myCmd = Nothing
            GC.Collect()
        End Try

        Return lstReturnValue
    End Function


End Class
End Namespace
