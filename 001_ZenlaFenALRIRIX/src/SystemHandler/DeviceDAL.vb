Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient


Namespace SystemHandler
    ''' <summary>
    ''' Registers, updates, deletes and looks up devices, checks a MAC against a session and stores
    ''' device notes, all through syst stored procedures.
    ''' </summary>
    Public Class DeviceDAL
        Inherits GenericDALv2(Of Device)

        ''' <summary>
        ''' Each filter left at -1 is not sent. IsActive sends True for 1 and False for 0, and any
        ''' other value also sends no filter. Returns a copy of the first table, or Nothing when
        ''' there is no table, no rows, or an error. Errors are logged and not rethrown.
        ''' </summary>
        Public Function RetrieveDevices(Optional DeviceId As Integer = -1, Optional DeviceTypeID As Integer = -1, Optional IsActive As Integer = -1, Optional ConnectionString As String = "") As DataTable
            ' Both start as Nothing so the Finally block disposes only what was created before any
            ' failure, including when the command constructor itself throws.
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            Dim dtList As DataTable = Nothing
            Try
                cmd = New SqlCommand("syst.RetrieveDevices")
                ' The value -1 means "no filter", and the parameter is then left out so the stored
                ' procedure decides. For example, RetrieveDevices(5) sends only @DeviceId = 5,
                ' while RetrieveDevices(, 3, 1) sends @DeviceTypeID = 3 and @IsActive = True.
                If Not DeviceId.Equals(-1) Then
                    cmd.Parameters.Add(New SqlParameter("@DeviceId", SqlDbType.Int)).Value = DeviceId
                End If
                If Not DeviceTypeID.Equals(-1) Then
                    cmd.Parameters.Add(New SqlParameter("@DeviceTypeID", SqlDbType.Int)).Value = DeviceTypeID
                End If

                If Not IsActive.Equals(-1) Then
                    ' The Bit parameter receives a Boolean, so the integer flag is mapped to True
                    ' or False here rather than sent as a number.
                    If IsActive = 1 Then
                        cmd.Parameters.Add(New SqlParameter("@IsActive", SqlDbType.Bit)).Value = True
                    ElseIf IsActive = 0 Then
                        cmd.Parameters.Add(New SqlParameter("@IsActive", SqlDbType.Bit)).Value = False
                    End If
                End If

                ' A non-empty ConnectionString gives the command its own new connection; otherwise
                ' the base helper supplies one.
                If (Not String.IsNullOrEmpty(ConnectionString)) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                ' The command text is a procedure name, so CommandType must be StoredProcedure
                ' before the base helper runs the command.
                cmd.CommandType = CommandType.StoredProcedure

                ' The base helper runs the command and returns its result sets. A Nothing result,
                ' a result with no tables and a table with no rows each lead to a Nothing return
                ' below.
                DS = MyBase.GetDataSetFromCommand(cmd)

                ' Only the first table is read. Any further result sets the procedure returns are
                ' ignored and disposed with the data set.
                If DS IsNot Nothing AndAlso DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' A copy detaches the returned table from the data set that the Finally
                        ' block disposes.
                        dtList = DS.Tables(0).Copy
                        Return dtList
                    Else
                        ' dtList has not been assigned on this path, so the method returns Nothing
                        ' when the first table has no rows.
                        If dtList IsNot Nothing Then
                            dtList.Dispose()
                            dtList = Nothing
                        End If
                        Return dtList
                    End If
                Else
                    ' As in the empty-rows branch, dtList is still Nothing here, so a missing data
                    ' set or a data set with zero tables also returns Nothing.
                    If dtList IsNot Nothing Then
                        dtList.Dispose()
                        dtList = Nothing
                    End If
                    Return dtList
                End If
            Catch ex As Exception
                ' The exception is swallowed and Nothing is returned. Callers therefore receive
                ' the same Nothing for a failure as for an empty result.
                _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveDevice"), ex)
                Return Nothing
            Finally
                ' Finally runs after each Return above, so the command and data set are disposed
                ' on success, on an empty result and after a caught error.
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function
        ''' <summary>
        ''' Returns the first row from RetrieveDevices for DeviceId as a Device, or Nothing. Errors
        ''' are logged and not rethrown. When RetrieveDevices gives Nothing, this also returns
        ''' Nothing.
        ''' </summary>
        Public Function RetrieveDevice(DeviceId As Integer, Optional ConnectionString As String = "") As Device
            Dim dtList As DataTable = Nothing
            Dim device As Device = Nothing

            Try

                ' Only the ID filter is set, and the type and active filters are skipped, so
                ' inactive devices are returned too. If DeviceId is -1, no filter is sent at all,
                ' and the result is the first row of the unfiltered list.
                dtList = RetrieveDevices(DeviceId, , , ConnectionString)

                ' Nothing and zero rows both end in a Nothing return. When several rows come back,
                ' all but the first are ignored.
                If dtList IsNot Nothing AndAlso dtList.Rows.Count > 0 Then
                    ' The Device is built before the Finally block disposes the table.
                    device = ConnectionHelper.ConvertToList(Of Device)(dtList)(0)
                    Return device

                Else
                    Return Nothing
                End If


            Catch ex As Exception
                ' Errors are logged and swallowed, so a failed lookup and an unknown ID both
                ' return Nothing.
                _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveDevice"), ex)
                Return Nothing
            Finally

                ' This runs after the Return above, disposing the table that RetrieveDevices
                ' handed over.
                If dtList IsNot Nothing Then
                    dtList.Dispose()
                    dtList = Nothing
                End If


                If dtList IsNot Nothing Then

                    dtList.Dispose()
                    If dtList IsNot Nothing Then
                        dtList.Dispose()
                        dtList = Nothing
                    End If
                End If
            End Try
        End Function
        Public Function AddUpdateOrDeleteDevice(device As Device, Action As Enums.Actions, UserName As String, ByRef ErrorID As Integer) As Boolean
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            ' This is filled from the ErrorNumber column of the first row and decides between the
            ' success and failure branches.
            Dim _ErrorNumber As Integer

            Try

                cmd = New SqlCommand("syst.AddUpdateOrDeleteDevice")
                ' @DeviceID goes out for every action, including Add, where the new ID is read
                ' back from @Identity afterwards.
                cmd.Parameters.Add(New SqlParameter("@DeviceID", SqlDbType.Int)).Value = device.DeviceID
                ' Delete and DeleteByMAC send only @DeviceID, @MAC, @Action, @UserName and the two
                ' output parameters. Every other action sends the full device record.
                If Not Action = Enums.Actions.Delete And Not Action = Enums.Actions.DeleteByMAC Then
                    cmd.Parameters.Add(New SqlParameter("@DeviceName", SqlDbType.NVarChar)).Value = device.DeviceName
                    cmd.Parameters.Add(New SqlParameter("@MAC", SqlDbType.NVarChar)).Value = device.MAC
                    ' TinyInt holds 0 to 255, so a DeviceTypeID outside that range cannot be sent
                    ' in this parameter.
                    cmd.Parameters.Add(New SqlParameter("@DeviceTypeID", SqlDbType.TinyInt)).Value = device.DeviceTypeID
                    ' Empty optional strings are left out rather than sent as empty values.
                    If Not String.IsNullOrEmpty(device.Notes) Then
                        cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.NVarChar)).Value = device.Notes
                    End If
                    If Not String.IsNullOrEmpty(device.DeviceModel) Then
                        cmd.Parameters.Add(New SqlParameter("@DeviceModel", SqlDbType.NVarChar)).Value = device.DeviceModel
                    End If
                    If Not String.IsNullOrEmpty(device.iOSVersion) Then
                        cmd.Parameters.Add(New SqlParameter("@iOSVersion", SqlDbType.NVarChar)).Value = device.iOSVersion
                    End If
                    ' IsActive and ActivationCode are sent for every non-delete action, even when
                    ' they are empty.
                    cmd.Parameters.Add(New SqlParameter("@IsActive", SqlDbType.Bit)).Value = device.IsActive
                    cmd.Parameters.Add(New SqlParameter("@ActivationCode", SqlDbType.NVarChar)).Value = device.ActivationCode

                    ' Only kiosk and mobile workstations send EntryExit, Major, Minor and
                    ' MobileGateVend.
                    If device.DeviceTypeID = Config.DeviceType.KioskWorkstation Or device.DeviceTypeID = Config.DeviceType.MobileWorkstation Then
                        cmd.Parameters.Add(New SqlParameter("@EntryExit", SqlDbType.NVarChar)).Value = device.EntryExit
                        cmd.Parameters.Add(New SqlParameter("@Major", SqlDbType.NVarChar)).Value = device.Major
                        cmd.Parameters.Add(New SqlParameter("@Minor", SqlDbType.NVarChar)).Value = device.Minor
                        cmd.Parameters.Add(New SqlParameter("@MobileGateVend", SqlDbType.Bit)).Value = device.MobileGateVend

                    End If
                    ' ProximityID and BeaconDistance are sent for every device type, not only for
                    ' kiosk and mobile workstations.
                    cmd.Parameters.Add(New SqlParameter("@ProximityID", SqlDbType.NVarChar)).Value = device.ProximityID
                    cmd.Parameters.Add(New SqlParameter("@BeaconDistance", SqlDbType.NVarChar)).Value = device.BeaconDistance
                Else
                    cmd.Parameters.Add(New SqlParameter("@MAC", SqlDbType.NVarChar)).Value = device.MAC
                End If
                ' The enum goes out as its integer value, which the procedure uses to choose the
                ' operation.
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action

                ' The two output parameters are filled by the procedure and read after execution.
                ' @RowCount gives the number of affected rows, and @Identity gives the new ID on
                ' Add.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                cmd.CommandType = CommandType.StoredProcedure
                DS = MyBase.GetDataSetFromCommand(cmd)

                If DS IsNot Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The value is converted implicitly to Integer. A missing ErrorNumber
                            ' column or a DBNull value throws, which leads to the Catch block and
                            ' a rethrow.
                            _ErrorNumber = DS.Tables(0).Rows(0)("ErrorNumber")
                            If _ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' CInt of a DBNull output throws, and the exception is
                                    ' rethrown to the caller. For example, @RowCount = 1 gives
                                    ' True, while 0 gives False with a warning.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        ' Assigning to the function name sets the return value.
                                        ' Execution continues through Finally, and this value is
                                        ' returned.
                                        AddUpdateOrDeleteDevice = True

                                        If Action = Enums.Actions.Add Then
                                            ' On Add, the caller's device object receives the new
                                            ' ID from @Identity, so the same instance can be used
                                            ' afterwards without a reload.
                                            If cmd.Parameters.Contains("@Identity") Then device.DeviceID = CInt(cmd.Parameters("@Identity").Value)
                                        End If
                                    Else
                                        AddUpdateOrDeleteDevice = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If


                            Else
                                AddUpdateOrDeleteDevice = False
                                _log.Info("Registration device Falied")
                                ' Error 100 is passed back to the caller through ErrorID instead
                                ' of being logged in detail. Other error numbers leave ErrorID
                                ' unchanged.
                                If _ErrorNumber = 100 Then
                                    ' Example: when ErrorNumber is 100, the method returns False
                                    ' with ErrorID = 100 and logs only the info line. When
                                    ' ErrorNumber is 50000, the method returns False, logs all six
                                    ' error columns and leaves ErrorID unchanged.
                                    ErrorID = _ErrorNumber
                                Else
                                    If DS.Tables(0).Rows.Count > 0 Then
                                        _log.Error(String.Format("An error ocurred on method {0}, DeviceDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteDevice",
                                                                           DS.Tables(0).Rows(0)("ErrorNumber"),
                                                                           DS.Tables(0).Rows(0)("ErrorSeverity"),
                                                                           DS.Tables(0).Rows(0)("ErrorState"),
                                                                           DS.Tables(0).Rows(0)("ErrorProcedure"),
                                                                           DS.Tables(0).Rows(0)("ErrorLine"),
                                                                           DS.Tables(0).Rows(0)("ErrorMessage")))
                                    End If
                                End If
                            End If
                        Else
                            AddUpdateOrDeleteDevice = False
                            _log.Error(String.Format("An error ocurred on method {0}, DeviceDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteDevice"))
                        End If
                    Else
                        AddUpdateOrDeleteDevice = False
                        _log.Error(String.Format("An error ocurred on method {0}, DeviceDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteDevice"))
                    End If
                Else
                    AddUpdateOrDeleteDevice = False
                    _log.Error(String.Format("An error ocurred on method {0}, DeviceDAL. DS variable is nothing", "AddUpdateOrDeleteDevice"))
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, DeviceDAL.", "AddUpdateOrDeleteDevice"), ex)

                ' Throw rethrows the original exception after logging, so callers must handle
                ' failures of this method themselves.
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

        Public Function RetrieveDeviceByMACAddresses(MACs As String, Optional ConnectionString As String = "") As Device
            Dim cmd As SqlCommand = Nothing

            Try
                cmd = New SqlCommand("syst.RetrieveDeviceByMACAddresses")
                cmd.CommandType = CommandType.StoredProcedure
                If MACs <> "" Then
                    cmd.Parameters.Add(New SqlParameter("@MACAddresses", SqlDbType.NVarChar)).Value = MACs
                End If
                If (Not String.IsNullOrEmpty(ConnectionString)) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                ' The Return expression is evaluated before Finally disposes the command.
                Return GetItemFromCommand(Of Device)(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveDeviceByMACAddresses"), ex)
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' In VB, Nothing compares equal to "", so a Nothing or empty MAC or SessionKey omits its
        ''' parameter. The scalar result is converted to Boolean on assignment. Errors are logged
        ''' and rethrown.
        ''' </summary>
        Public Function DeviceMACMatchesSessionMAC(MAC As String, SessionKey As String) As Boolean
            Dim cmd As SqlCommand = Nothing
            ' This starts as False, but it is replaced by the scalar result on success. On error
            ' the method rethrows instead of returning it.
            Dim valToReturn As Boolean = False

            Try
                cmd = New SqlCommand("syst.DeviceMACMatchesSessionMAC")
                cmd.CommandType = CommandType.StoredProcedure

                If MAC <> "" Then
                    cmd.Parameters.Add(New SqlParameter("@MACAddress", SqlDbType.NVarChar)).Value = MAC
                End If

                If SessionKey <> "" Then
                    cmd.Parameters.Add(New SqlParameter("@SessionKey", SqlDbType.NVarChar)).Value = SessionKey
                End If

                valToReturn = GetValueFromCommand(cmd)

                Return valToReturn
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "DeviceMACMatchesSessionMAC"), ex)
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Sends the notes for the given employee and returns the procedure's scalar result
        ''' converted to String. Errors are logged and rethrown.
        ''' </summary>
        Public Function SendDeviceNotes(EmployeeID As Integer, DeviceNotes As String) As String
            Dim cmd As SqlCommand = Nothing
            Dim valToReturn As String = ""

            Try
                cmd = New SqlCommand("syst.SendDeviceNotes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Add(New SqlParameter("@EmployeeID", SqlDbType.Int)).Value = EmployeeID
                ' The notes are sent as given, without the empty-string check used for the
                ' optional strings in AddUpdateOrDeleteDevice.
                cmd.Parameters.Add(New SqlParameter("@DeviceNotes", SqlDbType.NVarChar)).Value = DeviceNotes

                valToReturn = GetValueFromCommand(cmd)

                Return valToReturn
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "SendDeviceNotes"), ex)
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Returns the devices from RetrieveDevices_Lanes as a list, or Nothing when there is no
        ''' table, no rows or an error. Errors are logged, not rethrown.
        ''' </summary>
        Public Function RetrieveDevicesLanes(Optional ConnectionString As String = "") As List(Of Device)
            ' Reads all devices from [syst].[RetrieveDevices_Lanes], takes no filters, and can run
            ' on its own connection when ConnectionString is not empty.
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            Dim dtList As DataTable = Nothing
            Dim deviceLanesList As List(Of Device) = Nothing

            Try
                cmd = New SqlCommand("[syst].[RetrieveDevices_Lanes]")
                cmd.CommandType = CommandType.StoredProcedure

                If (Not String.IsNullOrEmpty(ConnectionString)) Then
                    ' A non-empty ConnectionString gives the command a new connection; otherwise
                    ' the base helper supplies one, as in RetrieveDevices.
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                DS = MyBase.GetDataSetFromCommand(cmd)

                If DS IsNot Nothing AndAlso DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then

                        ' The list is built before the Finally block disposes the data set.
                        deviceLanesList = ConnectionHelper.ConvertToList(Of Device)(DS.Tables(0))


                        Return deviceLanesList
                    Else
                        If dtList IsNot Nothing Then
                            dtList.Dispose()
                            dtList = Nothing
                        End If
                        ' deviceLanesList is still Nothing here, so an empty first table gives
                        ' Nothing rather than an empty list. Callers must check for Nothing.
                        Return deviceLanesList
                    End If
                Else
                    If dtList IsNot Nothing Then
                        dtList.Dispose()
                        dtList = Nothing
                    End If
                    Return deviceLanesList
                End If
            Catch ex As Exception
                ' Errors are logged and swallowed, so a failure returns the same Nothing as an
                ' empty result.
                _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "[RetrieveDevices_Lanes]"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
                If DS IsNot Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function


    End Class

End Namespace
