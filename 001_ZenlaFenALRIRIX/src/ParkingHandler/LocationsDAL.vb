' Reads and writes parking locations through the syst.RetrieveLocations and
' syst.AddUpdateOrDeleteLocations stored procedures, building SqlCommands and handing them to the
' list and DataSet helpers of the generic base class. The filtered read and the write both consult
' the PropertyID configuration value and add @PropertyID only when it is above 1, while the
' all-locations read always sends it as NULL. Writes report success through a status row plus the
' @RowCount output parameter, and inserts copy the new @Identity back into the caller's Location.
' Every method logs and rethrows exceptions and disposes its command in Finally.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Imports System.Data.SqlClient

Namespace ParkingHandler
''' <summary>
''' Generated DAL component for LocationDAL
''' </summary>
''' <remarks>Generated on 07/22/2009 10:59 PM</remarks>
Public Class LocationsDAL
    Inherits GenericDALv2(Of Location)


#Region " Retrieve following DataIndex Logic "

#Region " Retrieve Sproc "
    ''' <summary>
    ''' Returns the locations for one LocationID or, when LocationID is left at -1, the unfiltered
    ''' list for the configured property. An explicit conn takes priority over conn_string; with
    ''' neither, the command reaches GetListFromCommand with no connection set on it.
    ''' </summary>
    Public Function RetrieveLocations(Optional ByVal LocationID As Integer = -1, Optional ByVal conn_string As String = "", Optional ByVal conn As System.Data.SqlClient.SqlConnection = Nothing) As List(Of Location)
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("syst.RetrieveLocations")
            cmd.CommandType = CommandType.StoredProcedure
            If conn IsNot Nothing Then
                cmd.Connection = conn
            ElseIf Not String.IsNullOrEmpty(conn_string) Then
                cmd.Connection = New SqlConnection(conn_string)
            End If
            ' -1 is the no-filter sentinel, so in that case @LocationID is simply left out of the
            ' call.
            If LocationID <> -1 Then
                cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = LocationID
            End If
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            _log.Info(String.Format("{0}:{1}", "RetrieveLocations PropertyID", _PropertyID))
            ' A PropertyID of 1, or a missing setting that falls back to "1", sends no
            ' @PropertyID; a setting of 3 adds @PropertyID = 3.
            If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            Return GetListFromCommand(cmd)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetreiveLocations"), ex)
            RetrieveLocations = Nothing
            ' Throw rethrows the original exception after it has been logged, so the caller still
            ' sees the failure with its stack trace.
            Throw
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    Public Function RetrieveAllLocations(Optional ByVal conn_string As String = "") As List(Of BRAMEVEX_Objects.Location)
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("syst.RetrieveLocations")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = DBNull.Value
            Return GetListFromCommand(cmd, conn_string)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetreiveLocations"), ex)
            RetrieveAllLocations = Nothing
            Throw
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
        End Try
    End Function
#End Region

#End Region

#Region "Update Delete Insert"
    Public Function AddUpdateOrDeleteLocation(ByRef Location As Location, ByVal Action As Integer, ByVal UserName As String) As Boolean
        Dim cmd As SqlCommand
        Dim RowCount As Integer
        Dim ds As DataSet
        Dim ErrorNumber As Integer

        Try
            cmd = New SqlCommand("syst.AddUpdateOrDeleteLocations")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = Location.LocationID
            If Action <> 3 Then
                ' Empty strings and negative HotelID or GroupArea values are left out rather than
                ' sent. For example, HotelID 0 is passed but HotelID -1 is not.
                If Not String.IsNullOrEmpty(Location.LocationDesc) Then cmd.Parameters.Add(New SqlParameter("@LocationDesc", SqlDbType.NVarChar)).Value = Location.LocationDesc
                If Not String.IsNullOrEmpty(Location.LocationCode) Then cmd.Parameters.Add(New SqlParameter("@LocationCode", SqlDbType.NVarChar)).Value = Location.LocationCode
                If Not String.IsNullOrEmpty(Location.LocationColor) Then cmd.Parameters.Add(New SqlParameter("@LocationColor", SqlDbType.NVarChar)).Value = Location.LocationColor
                If Not String.IsNullOrEmpty(Location.LocationPrinter) Then cmd.Parameters.Add(New SqlParameter("@LocationPrinter", SqlDbType.NVarChar)).Value = Location.LocationPrinter
                If Location.HotelID > -1 Then cmd.Parameters.Add(New SqlParameter("@HotelID", SqlDbType.Int)).Value = Location.HotelID
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                If Location.GroupArea > -1 Then cmd.Parameters.Add(New SqlParameter("@GroupArea", SqlDbType.Int)).Value = Location.GroupArea

            End If
            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action

            ' @RowCount and @Identity are output parameters, and their values are read back only
            ' after the DataSet has been filled.
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            'Just in case it comes in handy.
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ds = Me.GetDataSetFromCommand(cmd)

            ' A missing DataSet, a DataSet with no tables, or an empty first table each log an
            ' error and return False without throwing.
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then

                        ' The first row of the first table is read as a status row whose
                        ' ErrorNumber is 0 on success; the other Error columns are read only to
                        ' build the log message when it is not.
                        ErrorNumber = ds.Tables(0).Rows(0).Item("ErrorNumber")
                        If ErrorNumber = 0 Then
                            If cmd.Parameters.Contains("@RowCount") Then
                                If CType(cmd.Parameters.Item("@RowCount").Value, Integer) > 0 Then
                                    AddUpdateOrDeleteLocation = True
                                    'Load ID if Inserting
                                    If Action = 1 Then
                                        If cmd.Parameters.Contains("@Identity") Then
                                            ' Copies the generated key into the caller's Location,
                                            ' which is visible to the caller because the argument
                                            ' is ByRef.
                                            Location.LocationID = cmd.Parameters.Item("@Identity").Value
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeleteLocation = False
                                    ' A run that reports no error but affects no rows still
                                    ' returns False, logged as a warning rather than an error.
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddUpdateOrDeleteLocation = False
                            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                  "AddUpdateOrDeleteTax",
                                                  CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")),
                                                  CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")),
                                                  CStr(ds.Tables(0).Rows(0).Item("ErrorState")),
                                                  CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")),
                                                  CStr(ds.Tables(0).Rows(0).Item("ErrorLine")),
                                                  CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))

                        End If
                    Else
                        AddUpdateOrDeleteLocation = False
                        _log.Error(String.Format("An error ocurred on method {0}, LocationsDAL. " & "DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteLocation"))
                    End If
                Else
                    AddUpdateOrDeleteLocation = False
                    _log.Error(String.Format("An error ocurred on method {0}, LocationsDAL. " & "DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteLocation"))
                End If
            Else
                AddUpdateOrDeleteLocation = False
                _log.Error(String.Format("An error ocurred on method {0}, LocationsDAL. " & "DS variable is nothing", "AddUpdateOrDeleteLocation"))
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, LocationsDAL.", "AddUpdateOrDeleteLocation"), ex)
            AddUpdateOrDeleteLocation = False
            Throw
        Finally
            If Not cmd Is Nothing Then cmd.Dispose()
            cmd = Nothing
            ' The DataSet is disposed together with the command whether the call returned normally
            ' or threw.
            If Not ds Is Nothing Then ds.Dispose()
            ds = Nothing
        End Try

    End Function


#End Region

End Class
End Namespace
