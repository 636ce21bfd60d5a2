Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class HotelsDAL
    Inherits GenericDALv2(Of BRAMEVEX_Objects.Hotel)

    Public Function RetrieveHotels(Optional ByVal HotelID As Integer = -1,
            Optional ByVal ConnectionString As String = "") As List(Of Hotel)

        Dim cmd As SqlCommand

        Try
            cmd = New SqlCommand("htl.RetrieveHotels")
            cmd.CommandType = CommandType.StoredProcedure

            If HotelID <> -1 Then cmd.Parameters.Add(New SqlParameter("@HotelID", SqlDbType.Int)).Value = HotelID
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

            If Not String.IsNullOrEmpty(ConnectionString) Then cmd.Connection = New SqlConnection(ConnectionString)

            Return Me.GetListFromCommand(cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveHotels"), ex)
            RetrieveHotels = Nothing
            Throw
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
        End Try

    End Function

    Public Function AddUpdateOrDeleteHotel(ByVal Hotel As Hotel,
            ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0,
            Optional ByVal ConnectionString As String = "") As Boolean

        Dim cmd As SqlCommand
        Dim ds As Data.DataSet

        Try
            cmd = New SqlCommand("htl.AddUpdateOrDeleteHotels")
            cmd.CommandType = CommandType.StoredProcedure

            ' @HotelID is sent for every Action. With Action 1 it carries whatever Hotel.HotelID
            ' holds on entry, and that value is replaced from @Identity on success.
            cmd.Parameters.Add(New SqlParameter("@HotelID", SqlDbType.Int)).Value = Hotel.HotelID
            ' Action 3 sends only @HotelID, @Action and the two outputs. Every other Action value,
            ' not only 1, sends the hotel fields.
            If Action <> 3 Then
                ' Empty or Nothing strings are left off, so the procedure default applies instead
                ' of an empty string. InterfaceType is the exception: it is always sent.
                If Not String.IsNullOrEmpty(Hotel.HotelDesc) Then cmd.Parameters.Add(New SqlParameter("@HotelDesc", SqlDbType.NVarChar)).Value = Hotel.HotelDesc
                cmd.Parameters.Add(New SqlParameter("@InterfaceType", SqlDbType.NVarChar)).Value = Hotel.InterfaceType
                ' These NVarChar parameters have no declared size, so SqlClient takes the length
                ' from each value.
                If Not String.IsNullOrEmpty(Hotel.HotelIPAddress) Then cmd.Parameters.Add(New SqlParameter("@HotelIPAddress", SqlDbType.NVarChar)).Value = Hotel.HotelIPAddress
                If Not String.IsNullOrEmpty(Hotel.HotelPort) Then cmd.Parameters.Add(New SqlParameter("@HotelPort", SqlDbType.NVarChar)).Value = Hotel.HotelPort
                If Not String.IsNullOrEmpty(Hotel.InterfaceIPAddress) Then cmd.Parameters.Add(New SqlParameter("@InterfaceIPAddress", SqlDbType.NVarChar)).Value = Hotel.InterfaceIPAddress
                ' A port of 0 or below is sent as -1, so 0 and -5 both become -1, while 8080 is
                ' sent unchanged.
                If Hotel.InterfacePort > 0 Then
                    cmd.Parameters.Add(New SqlParameter("@InterfacePort", SqlDbType.Int)).Value = Hotel.InterfacePort
                Else
                    cmd.Parameters.Add(New SqlParameter("@InterfacePort", SqlDbType.Int)).Value = -1
                End If
                If Not String.IsNullOrEmpty(Hotel.ArrivalListURL) Then cmd.Parameters.Add(New SqlParameter("@ArrivalListURL", SqlDbType.NVarChar)).Value = Hotel.ArrivalListURL
                If Not String.IsNullOrEmpty(Hotel.Shift4AuthToken) Then cmd.Parameters.Add(New SqlParameter("@Shift4AuthToken", SqlDbType.NVarChar)).Value = Hotel.Shift4AuthToken
                If Not String.IsNullOrEmpty(Hotel.Shift4AccessToken) Then cmd.Parameters.Add(New SqlParameter("@Shift4AccessToken", SqlDbType.NVarChar)).Value = Hotel.Shift4AccessToken
                ' PropertyID is sent only when above 1, and never when Action is 3.
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ' Added after the Action branch, so @Action, @RowCount and @Identity are present for
            ' every Action code.
            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' A non-empty ConnectionString gives the command its own new connection. An empty one
            ' leaves cmd.Connection unset for GetDataSetFromCommand.
            If Not String.IsNullOrEmpty(ConnectionString) Then cmd.Connection = New SqlConnection(ConnectionString)

            ds = Me.GetDataSetFromCommand(cmd)

            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first row of the first table is the procedure's status. The nesting
                        ' above turns a missing DataSet, table or row into False, each with its
                        ' own log line.
                        Dim ErrNumber As Integer = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If ErrNumber = 0 Then
                            If cmd.Parameters.Contains("@RowCount") Then
                                ' Example: ErrorNumber 0 with @RowCount 1 returns True, while
                                ' ErrorNumber 0 with @RowCount 0 returns False with only a
                                ' warning.
                                If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                    AddUpdateOrDeleteHotel = True
                                    ' On Action 1 the key the procedure generated comes back
                                    ' through @Identity and is written into Hotel.HotelID.
                                    If Action = 1 Then
                                        ' The output value is assigned straight into HotelID, so
                                        ' the caller's Hotel object carries the new key after the
                                        ' call. Other Action values leave HotelID as passed.
                                        If cmd.Parameters.Contains("@Identity") Then Hotel.HotelID = cmd.Parameters("@Identity").Value
                                    End If
                                Else
                                    AddUpdateOrDeleteHotel = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddUpdateOrDeleteHotel = False
                            ' Example: a status row with ErrorNumber 12 sets ErrorId to 12 and
                            ' returns False. A successful or empty result leaves ErrorId at the
                            ' value the caller passed in.
                            ErrorId = ErrNumber
                            _log.Error(String.Format("An error ocurred on method {0}, HotelsDAL. ErrorNumber:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteHotel", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                        End If
                    Else
                        AddUpdateOrDeleteHotel = False
                        _log.Error(String.Format("An error ocurred on method {0}, HotelsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteHotel"))
                    End If
                Else
                    AddUpdateOrDeleteHotel = False
                    _log.Error(String.Format("An error ocurred on method {0}, HotelsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteHotel"))
                End If
            Else
                AddUpdateOrDeleteHotel = False
                _log.Error(String.Format("An error ocurred on method {0}, HotelsDAL. DS variable is nothing", "AddUpdateOrDeleteHotel"))
            End If
        Catch ex As Exception
            ' The log entry names the declaring type and method through reflection. The exception
            ' is then rethrown, so the False set next is never returned.
            _log.Error(String.Format("{0} - {1}", Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName, Reflection.MethodBase.GetCurrentMethod.Name), ex)
            AddUpdateOrDeleteHotel = False
            Throw
        Finally
            ' Runs after both the normal return and the rethrow, releasing the command and the
            ' DataSet.
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
            If ds IsNot Nothing Then ds.Dispose()
            ds = Nothing
        End Try

    End Function

End Class
End Namespace
