' Reads and writes parking guest-type records and creates ticket-generation requests by running
' SQL Server stored procedures through data helpers inherited from CommonUtilities.GenericDALv2.
' Each method builds a fresh SqlCommand, adds its parameters, hands it to GetListFromCommand,
' GetItemFromCommand or GetDataSetFromCommand, and disposes the command in a Finally block. Before
' most calls, the inherited _PropertyID is reloaded from the PropertyID configuration value, and
' @PropertyID is added only when that value exceeds 1. The read methods log any exception and
' return Nothing. The two methods that read a status row combine its ErrorNumber column with the
' @RowCount and @Identity outputs to decide success, and they report the error number through a
' ByRef argument.
#Region "Used Namespaces"

Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects

#End Region 'Used Namespaces

Namespace ParkingHandler

    ''' <summary>
    ''' Gets the data helpers, _log and _PropertyID from GenericDALv2 closed over the Application
    ''' type. It declares no fields of its own, so calls share state only through _PropertyID, which
    ''' every configuration-reading method overwrites.
    ''' </summary>
    Public Class GuestTypesDAL

        Inherits CommonUtilities.GenericDALv2(Of ZenlaFen.BRAMEVEX_Objects.Application)

#Region "Public Function"

#Region "Select"

        Public Function RetrieveGuestTypes(Optional ConnectionString As String = "") As System.Collections.Generic.List(Of ZenlaFen.BRAMEVEX_Objects.GuestType)
            Dim cmd As SqlCommand = Nothing
            Dim results As System.Collections.Generic.List(Of ZenlaFen.BRAMEVEX_Objects.GuestType) = Nothing

            Try

                cmd = New SqlCommand("prk.RetrieveGuestTypes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                ' With an empty or missing ConnectionString, no connection is set on the command
                ' here.
                If (Not (String.IsNullOrEmpty(ConnectionString))) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                ' _PropertyID is reloaded from configuration with a default of "1". For example, a
                ' configured value of 3 sends @PropertyID = 3, while a missing setting, or a
                ' setting of 1, sends no @PropertyID parameter at all.
                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")

                ' Any value of 1 or less, including 0, leaves the parameter off the command, so
                ' property scoping applies only to IDs from 2 upward.
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                results = GetListFromCommand(Of ZenlaFen.BRAMEVEX_Objects.GuestType)(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveGuestTypes"), ex)
                results = Nothing
            Finally
                ' This block runs on success and on failure alike, so the command is disposed even
                ' when an exception was caught and logged.
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            Return results

        End Function

        ''' <summary>
        ''' Lists system guest types from syst.RetrieveSystemGuestTypes with no parameters. It takes
        ''' no connection string and applies no property filter, so nothing about the connection or
        ''' the property is set here.
        ''' </summary>
        Public Function RetrieveSystemGuestTypes() As System.Collections.Generic.List(Of ZenlaFen.BRAMEVEX_Objects.SystemGuestType)
            Dim cmd As SqlCommand = Nothing
            Dim results As System.Collections.Generic.List(Of ZenlaFen.BRAMEVEX_Objects.SystemGuestType) = Nothing


            Try

                cmd = New SqlCommand("syst.RetrieveSystemGuestTypes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                results = GetListFromCommand(Of ZenlaFen.BRAMEVEX_Objects.SystemGuestType)(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveGuestTypes"), ex)
                results = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            Return results

        End Function

        ''' <summary>
        ''' Returns the single GuestType produced by prk.RetrieveDefaultGuestType, scoped by
        ''' property when _PropertyID exceeds 1. Unlike RetrieveGuestTypes, the connection string is
        ''' passed to GetItemFromCommand rather than attached to the command.
        ''' </summary>
        Public Function RetrieveDefaultGuestType(Optional ConnectionString As String = "") As ZenlaFen.BRAMEVEX_Objects.GuestType
            Dim cmd As SqlCommand = Nothing
            Dim results As ZenlaFen.BRAMEVEX_Objects.GuestType = Nothing

            Try

                cmd = New SqlCommand("prk.RetrieveDefaultGuestType")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")

                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                ' ConnectionString is handed to the helper unchanged, even when it is empty.
                results = GetItemFromCommand(Of ZenlaFen.BRAMEVEX_Objects.GuestType)(cmd, ConnectionString)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveDefaultGuestType"), ex)
                results = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            Return results

        End Function


        Public Function RetrieveGuestType(GuestTypeID As Integer, Optional ConnectionString As String = "") As ZenlaFen.BRAMEVEX_Objects.GuestType
            Dim cmd As SqlCommand = Nothing
            Dim results As ZenlaFen.BRAMEVEX_Objects.GuestType = Nothing

            Try

                cmd = New SqlCommand("prk.RetrieveGuestTypes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@GuestTypeID", SqlDbType.Int)).Value = GuestTypeID

                results = GetItemFromCommand(Of ZenlaFen.BRAMEVEX_Objects.GuestType)(cmd, ConnectionString)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveGuestType"), ex)
                results = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            Return results

        End Function

        ''' <summary>
        ''' Fetches one system guest type by ID from the same procedure that
        ''' RetrieveSystemGuestTypes calls without parameters. It takes no connection string and
        ''' sends no property scoping.
        ''' </summary>
        Public Function RetrieveSystemGuestType(SystemGuestTypeID As Integer) As ZenlaFen.BRAMEVEX_Objects.SystemGuestType
            Dim cmd As SqlCommand = Nothing
            Dim results As ZenlaFen.BRAMEVEX_Objects.SystemGuestType = Nothing

            Try

                cmd = New SqlCommand("syst.RetrieveSystemGuestTypes")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@SystemGuestTypeID", SqlDbType.Int)).Value = SystemGuestTypeID

                results = GetItemFromCommand(Of ZenlaFen.BRAMEVEX_Objects.SystemGuestType)(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveSystemGuestType"), ex)
                results = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            Return results

        End Function

        ''' <summary>
        ''' Asks prk.RetrieveGuestTypeByTicketRange for the GuestType that matches a ticket number
        ''' and optional prefix, scoped by property when _PropertyID exceeds 1. On any exception it
        ''' logs and returns Nothing.
        ''' </summary>
        Public Function RetrieveGuestTypeByTicketRange(TicketNumber As Integer, Optional TicketPrefix As String = "", Optional ConnectionString As String = "") As ZenlaFen.BRAMEVEX_Objects.GuestType
            Dim cmd As SqlCommand = Nothing
            Dim results As ZenlaFen.BRAMEVEX_Objects.GuestType = Nothing

            Try
                cmd = New SqlCommand("prk.RetrieveGuestTypeByTicketRange")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                cmd.Parameters.Add("@TicketNumber", SqlDbType.Int).Value = TicketNumber
                ' @TicketPrefix is always sent. When the argument is omitted, it goes as an empty
                ' string rather than as NULL.
                cmd.Parameters.Add("@TicketPrefix", SqlDbType.NVarChar).Value = TicketPrefix

                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")

                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                ' The connection is attached after the parameters, and GetItemFromCommand is
                ' called without a connection string. A non-empty ConnectionString therefore
                ' reaches the query only through cmd.Connection.
                If (Not (String.IsNullOrEmpty(ConnectionString))) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                results = GetItemFromCommand(Of ZenlaFen.BRAMEVEX_Objects.GuestType)(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveGuestTypeByTicketRange"), ex)
                results = Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            Return results

        End Function


#End Region 'Select

#Region "Insert, update and delete"

        ''' <summary>
        ''' Runs prk.AddGenerateTicketRequest_Generate for the configured property and reports only
        ''' whether it ran without an exception. It returns True unless something threw, and the
        ''' returned DataSet is not inspected.
        ''' </summary>
        Public Function AddGenerateTicketRequest_Generate(Optional ConnectionString As String = "", Optional conn As SqlConnection = Nothing) As Boolean
            Dim cmd As SqlCommand = Nothing
            Dim results As ZenlaFen.BRAMEVEX_Objects.GuestType = Nothing

            Try
                cmd = New SqlCommand("[prk].[AddGenerateTicketRequest_Generate]")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()

                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")

                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                Dim ds As DataSet
                ' A non-empty ConnectionString takes precedence, and conn is then ignored.
                ' Otherwise a supplied conn is attached to the command; with neither, no
                ' connection is set here. This method does not close or dispose conn itself, so
                ' the caller keeps ownership of it.
                If Not (String.IsNullOrEmpty(ConnectionString)) Then
                    ds = GetDataSetFromCommand(cmd, ConnectionString)
                Else
                    If conn IsNot Nothing Then
                        cmd.Connection = conn
                    End If
                    ds = GetDataSetFromCommand(cmd)
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, GuestTypeDal.", "AddGenerateTicketRequest_Generate"), ex)
                results = Nothing
                ' Returning from inside Catch still runs the Finally block, so the command is
                ' disposed before False reaches the caller.
                Return False
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            Return True

        End Function


        Public Function AddUpdateOrDeleteGuestType(ByRef GuestType As GuestType, Action As Integer, UserName As String, ByRef ErrorID As Integer, Optional ConnectionString As String = "") As Boolean
            Dim IsSuccessful As Boolean
            Dim ProcedureErrorNumber As Integer
            Dim cmd As SqlCommand = Nothing

            Dim ds As DataSet = Nothing

            Try

                cmd = New SqlCommand("prk.AddUpdateOrDeleteGuestTypes")
                cmd.CommandType = CommandType.StoredProcedure

                If (Not (String.IsNullOrEmpty(ConnectionString))) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                ' @GuestTypeID is sent for every action. For Action 1, the value already on the
                ' object is sent and then replaced by @Identity on success.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@GuestTypeID", SqlDbType.Int)).Value = GuestType.GuestTypeID

                ' Every action other than 3 sends the full field set. Example: Action 2 with an
                ' empty TicketPrefix omits @TicketPrefix but still sends @TicketStart, @TicketEnd
                ' and every flag.
                If Action <> 3 Then

                    ' Description and prefix are added only when non-empty, so an empty value
                    ' sends no parameter at all rather than an empty string.
                    If Not (String.IsNullOrEmpty(GuestType.GuestTypeDesc)) Then
                        cmd.Parameters.Add(New SqlClient.SqlParameter("@GuestTypeDesc", SqlDbType.NVarChar)).Value = GuestType.GuestTypeDesc
                    End If
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@SystemGuestTypeID", SqlDbType.Int)).Value = GuestType.SystemGuestTypeID
                    If Not (String.IsNullOrEmpty(GuestType.TicketPrefix)) Then
                        cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketPrefix", SqlDbType.NVarChar)).Value = GuestType.TicketPrefix
                    End If
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketStart", SqlDbType.NVarChar)).Value = GuestType.TicketStart
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketEnd", SqlDbType.NVarChar)).Value = GuestType.TicketEnd
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@DefaultRateID", SqlDbType.Int)).Value = GuestType.DefaultRateID
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@RequestPriority", SqlDbType.Int)).Value = GuestType.RequestPriority
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@AllowValetPleaseRequest", SqlDbType.Bit)).Value = GuestType.AllowValetPleaseRequest
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@AllowSMSRequest", SqlDbType.Bit)).Value = GuestType.AllowSMSRequest
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@UseAsDefault", SqlDbType.Bit)).Value = GuestType.UseAsDefault
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@AutomaticallyRetrieveAndDeliver", SqlDbType.Bit)).Value = GuestType.AutomaticallyRetrieveAndDeliver
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@IsSelfParking", SqlDbType.Bit)).Value = GuestType.IsSelfParking

                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Shift4AuthToken", SqlDbType.NVarChar)).Value = GuestType.Shift4AuthToken
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@Shift4AccessToken", SqlDbType.NVarChar)).Value = GuestType.Shift4AccessToken
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@SixCardMerchantNumber", SqlDbType.NVarChar)).Value = GuestType.SixCardMerchantNumber
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@SixCardValidationCode", SqlDbType.NVarChar)).Value = GuestType.SixCardValidationCode

                    ' Property scoping sits inside the non-3 branch, so Action 3 never sends
                    ' @PropertyID, whatever the configuration says.
                    _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")

                    If _PropertyID > 1 Then
                        cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If
                End If

                ' @Action and @UserName are sent for every action, including 3.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' @RowCount and @Identity are output parameters, read back from the command after
                ' GetDataSetFromCommand has returned the DataSet.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                ds = GetDataSetFromCommand(cmd)

                ' The procedure is expected to return a status row in its first table. A missing
                ' DataSet, table or row each sets failure and logs which level was absent, leaving
                ' ErrorID at 0.
                If (ds IsNot Nothing) Then
                    If (ds.Tables.Count > 0) Then
                        If (ds.Tables(0).Rows.Count > 0) Then
                            ' ErrorNumber is read from the first row. A value of 0 means no
                            ' reported error, 1030 is returned to the caller through ErrorID
                            ' without an error log, and any other number is logged with the row's
                            ' severity, state, procedure, line and message.
                            ProcedureErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")
                            If (ProcedureErrorNumber = 0) Then
                                If (cmd.Parameters.Contains("@RowCount")) Then
                                    ' A zero @RowCount with ErrorNumber 0 counts as failure, and
                                    ' only a warning is logged, so the caller sees False with
                                    ' ErrorID 0. A DBNull @RowCount makes CInt throw, which is
                                    ' handled by the Catch below.
                                    If (CInt(cmd.Parameters("@RowCount").Value) > 0) Then
                                        IsSuccessful = True
                                        ' Only for Action 1 is @Identity copied back, and the new
                                        ' ID is written into the GuestType passed in.
                                        If (Action = 1) Then
                                            If (cmd.Parameters.Contains("@Identity")) Then
                                                GuestType.GuestTypeID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        IsSuccessful = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            ElseIf (ProcedureErrorNumber = 1030) Then

                                IsSuccessful = False
                                ErrorID = ProcedureErrorNumber
                            Else
                                IsSuccessful = False
                                _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteTax", ds.Tables(0).Rows(0)("ErrorNumber"), ds.Tables(0).Rows(0)("ErrorSeverity"), ds.Tables(0).Rows(0)("ErrorState"), ds.Tables(0).Rows(0)("ErrorProcedure"), ds.Tables(0).Rows(0)("ErrorLine"), ds.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            IsSuccessful = False
                            _log.Error(String.Format("An error ocurred on method {0}, GuestTypesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteGuestType"))
                        End If
                    Else
                        IsSuccessful = False
                        _log.Error(String.Format("An error ocurred on method {0}, GuestTypesDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteGuestType"))
                    End If
                Else
                    IsSuccessful = False
                    _log.Error(String.Format("An error ocurred on method {0}, GuestTypesDAL. DS variable is nothing", "AddUpdateOrDeleteGuestType"))
                End If

            Catch ex As Exception
                ' Unlike the other methods here, this one rethrows after logging. The caller
                ' receives the exception, and the ErrorID assignment after the Try block is
                ' skipped.
                _log.Error(String.Format("An error ocurred on method {0}, GuestTypesDAL.", "AddUpdateOrDeleteGuestType"), ex)
                IsSuccessful = False
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                ' The DataSet is disposed in Finally, after every status value and output
                ' parameter has already been read.
                If (ds IsNot Nothing) Then

                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            ' ErrorID is overwritten here with the status number on every path that does not
            ' throw. It stays 0 when no status row was read, so the Boolean result, not ErrorID,
            ' is the success signal.
            ErrorID = ProcedureErrorNumber

            Return IsSuccessful

        End Function

        ''' <summary>
        ''' Creates a ticket-generation request for a device and guest type through
        ''' prk.AddGenerateTicketRequest, and returns the generated ticket number and request ID
        ''' through ByRef arguments. Unlike AddUpdateOrDeleteGuestType, it turns exceptions into a
        ''' False result. It also passes ConnectionString straight to GetDataSetFromCommand, even
        ''' when empty.
        ''' </summary>
        Public Function AddGenerateTicketRequest(DeviceID As Integer, GuestTypeID As Integer, ByRef TicketNumber As String, UserName As String, ByRef ErrorID As Integer, ByRef GenerateTicketRequestID As Long, Optional ConnectionString As String = "") As Boolean

            ' The Begin and End log lines take the class's full name and the method name by
            ' reflection, so the two entries bracket this call in the log.
            _log.Info(String.Format("Begin.. {0} - {1}.", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))

            Dim IsSuccessful As Boolean
            Dim ProcedureErrorNumber As Integer
            Dim cmd As SqlCommand = Nothing

            Dim ds As DataSet = Nothing

            Try

                cmd = New SqlCommand("prk.AddGenerateTicketRequest")
                cmd.CommandType = CommandType.StoredProcedure
                ' CommandTimeout is in seconds, so 1000000 lets the command run for about 11.6
                ' days before the client stops waiting.
                cmd.CommandTimeout = 1000000
                cmd.Parameters.Add(New SqlClient.SqlParameter("@GuestTypeID", SqlDbType.Int)).Value = GuestTypeID
                cmd.Parameters.Add(New SqlClient.SqlParameter("@DeviceID", SqlDbType.Int)).Value = DeviceID
                ' An nvarchar output parameter needs an explicit size, and 13 caps the returned
                ' ticket number at 13 characters.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar, 13)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                ' An empty UserName is only logged; it is still sent as @UserName.
                If String.IsNullOrEmpty(UserName) Then
                    _log.Info("Username is nothing")
                End If
                cmd.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")

                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                ds = GetDataSetFromCommand(cmd, ConnectionString)

                If (ds IsNot Nothing) Then
                    If (ds.Tables.Count > 0) Then
                        If (ds.Tables(0).Rows.Count > 0) Then
                            ProcedureErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")
                            If (ProcedureErrorNumber = 0) Then
                                If (cmd.Parameters.Contains("@RowCount")) Then
                                    ' IsNumeric guards CInt, so a DBNull or non-numeric @RowCount
                                    ' falls to the failure branch instead of throwing. Example:
                                    ' @RowCount returned as DBNull gives IsSuccessful False, while
                                    ' @Identity is still copied into GenerateTicketRequestID.
                                    If (IsNumeric(cmd.Parameters("@RowCount").Value)) AndAlso CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        _log.Info("AddGenerateTicketRequest CInt(cmd.Parameters(@RowCount).Value) > 0")
                                        IsSuccessful = True
                                        _log.Info("Result = True")
                                        If (cmd.Parameters.Contains("@Identity")) Then
                                            _log.Info("cmd.Parameters.Contains(@Identity)")
                                            ' TicketNumber is set only on success, together with
                                            ' GenerateTicketRequestID. On the zero-row path, only
                                            ' GenerateTicketRequestID is overwritten; on every
                                            ' other failure path, the caller's prior values stay
                                            ' untouched.
                                            GenerateTicketRequestID = cmd.Parameters("@Identity").Value
                                            TicketNumber = cmd.Parameters("@TicketNumber").Value
                                            _log.Info(String.Format("AddGenerateTicketRequest TicketNumber={0}", TicketNumber.ToString()))
                                            _log.Info(String.Format("AddGenerateTicketRequest GenerateTicketRequestID={0}", GenerateTicketRequestID.ToString()))
                                        End If
                                    Else
                                        IsSuccessful = False
                                        _log.Info("AddGenerateTicketRequest Result = False")
                                        If (cmd.Parameters.Contains("@Identity")) Then
                                            GenerateTicketRequestID = cmd.Parameters("@Identity").Value
                                        End If
                                        _log.Warn("AddGenerateTicketRequest  Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                _log.Info("Failure Result = False")
                                IsSuccessful = False
                                ' Error -110 is passed back through ErrorID and logged at Info
                                ' level. Other nonzero numbers are logged as errors with the
                                ' status row's details.
                                If (ProcedureErrorNumber = -110) Then
                                    ErrorID = ProcedureErrorNumber
                                    _log.Info(String.Format("AddGenerateTicketRequest errorNumber={0}", ProcedureErrorNumber))
                                Else
                                    _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddGenerateTicketRequest", ds.Tables(0).Rows(0)("ErrorNumber"), ds.Tables(0).Rows(0)("ErrorSeverity"), ds.Tables(0).Rows(0)("ErrorState"), ds.Tables(0).Rows(0)("ErrorProcedure"), ds.Tables(0).Rows(0)("ErrorLine"), ds.Tables(0).Rows(0)("ErrorMessage")))
                                End If
                            End If
                        Else
                            IsSuccessful = False
                            _log.Error(String.Format("An error ocurred on method {0}, GuestTypesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddGenerateTicketRequest"))
                        End If
                    Else
                        IsSuccessful = False
                        _log.Error(String.Format("An error ocurred on method {0}, GuestTypesDAL. DS.Tables = 0, expecting > 0 ", "AddGenerateTicketRequest"))
                    End If
                Else
                    IsSuccessful = False
                    _log.Error(String.Format("An error ocurred on method {0}, GuestTypesDAL. DS variable is nothing", "AddGenerateTicketRequest"))
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, GuestTypesDAL.", "AddGenerateTicketRequest"), ex)
                ' Exceptions are logged and turned into False. ErrorID still receives
                ' ProcedureErrorNumber below: whatever was read before the failure, or 0.
                IsSuccessful = False
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If (ds IsNot Nothing) Then

                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            _log.Info(String.Format("End {0} - {1}.", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name))
            ' This assignment runs on every path, so any nonzero status number, not only -110,
            ' reaches the caller through ErrorID.
            ErrorID = ProcedureErrorNumber

            Return IsSuccessful


        End Function


#End Region 'Insert, update and delete

#End Region 'Public Function

    End Class 'GuestTypesDAL

End Namespace 'ZenlaFen.ALRIRIX.ParkingHandler
