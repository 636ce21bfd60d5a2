' Provides data access for the vehicle reference lists (makes, models and colors) by building
' stored-procedure commands in the prk schema and handing them to helpers inherited from
' GenericDALv2. Retrieve methods return typed lists, filtered by an ID when one is given and
' optionally bound to an explicit connection string. The IsValid methods turn a single-item lookup
' into a Boolean. The three AddUpdateOrDelete methods send an Action code plus entity fields and
' judge success from a status row in the first result table together with a @RowCount output,
' while CheckAndAddMakeAndModel uses only that status row. Every method owns its SqlCommand,
' disposes it in Finally, and logs then rethrows any exception.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports CommonUtilities
Imports CommonUtilities.DBHelper
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
    ''' <summary>
    ''' Although the base type is closed over VehicleMake, the methods call the helpers with
    ''' explicit type arguments such as VehicleModel and VehicleColor, so the class type parameter
    ''' does not limit which entity types these methods return.
    ''' </summary>
    Public Class VehiclesDAL
        Inherits GenericDALv2(Of BRAMEVEX_Objects.VehicleMake)

#Region " Vehicle Makes "

        Public Function RetrieveVehicleMakes(Optional ByVal MakeID As Integer = -1, Optional ConnectionString As String = "") As List(Of BRAMEVEX_Objects.VehicleMake)
            Dim CMD As SqlCommand

            Try
                CMD = New SqlCommand("prk.RetrieveVehicleMakes")
                CMD.CommandType = CommandType.StoredProcedure
                If MakeID <> -1 Then
                    CMD.Parameters.Add("@MakeID", SqlDbType.Int).Value = MakeID
                End If

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    CMD.Connection = New SqlConnection(ConnectionString)
                End If
                Return GetListFromCommand(Of BRAMEVEX_Objects.VehicleMake)(CMD)
            Catch ex As Exception

                ' The failure is logged with the method name and then rethrown unchanged, so the
                ' caller still receives the original exception and its stack.
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveVehicleMakes"), ex)
                RetrieveVehicleMakes = Nothing
                Throw

            Finally
                ' Runs on both the success and the exception path; CMD is tested against Nothing
                ' because the Try could fail before New SqlCommand assigned it.
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

            End Try
        End Function

        Public Function AddUpdateOrDeleteMake(ByVal VehicleMake As BRAMEVEX_Objects.VehicleMake, ByVal Action As Integer, ByVal AUI As AuthenticatedUserInformation) As Boolean
            Dim CMD As SqlCommand
            Dim DS As DataSet
            Dim ErrorNumber As Integer
            ' Assigning Nothing to a Boolean result yields False, so any path that sets no value
            ' returns False.
            AddUpdateOrDeleteMake = Nothing
            Try

                CMD = New SqlCommand("prk.AddUpdateOrDeleteVehicleMakes")
                CMD.CommandType = CommandType.StoredProcedure

                ' Example: with Action = 3 the block below is skipped, so the command carries only
                ' @MakeID, @Action, the two outputs and possibly @Username.
                If Action = 3 Or Action = 2 Then CMD.Parameters.Add(New SqlParameter("@MakeID", SqlDbType.Int)).Value = VehicleMake.MakeID

                ' Empty or Nothing strings are left out instead of being sent as empty values, so
                ' the procedure gets no parameter at all for that field.
                If Action <> 3 Then
                    If Not String.IsNullOrEmpty(VehicleMake.MakeDesc) Then CMD.Parameters.Add(New SqlParameter("@MakeDesc", SqlDbType.NVarChar)).Value = VehicleMake.MakeDesc
                    If Not String.IsNullOrEmpty(VehicleMake.ImageFileName) Then CMD.Parameters.Add(New SqlParameter("@ImageFileName", SqlDbType.NVarChar)).Value = VehicleMake.ImageFileName
                End If

                CMD.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' Both outputs are declared up front so their values can be read from
                ' CMD.Parameters once GetDataSetFromCommand has run the procedure.
                CMD.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                CMD.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                ' @Username is omitted when AUI.Username is empty; AUI itself is dereferenced
                ' here, so a Nothing AUI raises an exception that the Catch logs and rethrows.
                If Not String.IsNullOrEmpty(AUI.Username) Then CMD.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username

                ' The first row of the first table is read as a status row with ErrorNumber,
                ' ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine and ErrorMessage columns;
                ' the nested checks below log a separate message for a missing data set, for no
                ' tables and for no rows.
                DS = GetDataSetFromCommand(CMD)
                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The item is converted implicitly to Integer, so a DBNull value here
                            ' raises an exception that ends in the Catch rather than in a False
                            ' result.
                            ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If CMD.Parameters.Contains("@RowCount") Then
                                    ' Worked case: Action = 1, ErrorNumber 0, @RowCount 1 and
                                    ' @Identity 57 return True and set VehicleMake.MakeID to 57;
                                    ' the same call with @RowCount 0 returns False and only logs a
                                    ' warning, since no error was reported.
                                    If CInt(CMD.Parameters.Item("@RowCount").Value) > 0 Then
                                        AddUpdateOrDeleteMake = True
                                        If Action = 1 Then
                                            If CMD.Parameters.Contains("@Identity") Then
                                                VehicleMake.MakeID = CMD.Parameters.Item("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        AddUpdateOrDeleteMake = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                AddUpdateOrDeleteMake = False
                                ' A non-zero ErrorNumber returns False without throwing; the
                                ' status row's columns are converted with CStr and written to the
                                ' log, so callers see only False.
                                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteMake", CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")), CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(DS.Tables(0).Rows(0).Item("ErrorState")), CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(DS.Tables(0).Rows(0).Item("ErrorLine")), CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                            End If
                        Else
                            AddUpdateOrDeleteMake = False
                            _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteMakes"))
                        End If
                    Else
                        AddUpdateOrDeleteMake = False
                        _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteMakes"))
                    End If
                Else
                    AddUpdateOrDeleteMake = False
                    _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS variable is nothing", "AddUpdateOrDeleteMakes"))
                End If

            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL.", "AddUpdateOrDeleteMakes"), ex)
                AddUpdateOrDeleteMake = False
                Throw

            Finally
                ' DS is disposed together with CMD here; by this point the output parameters and
                ' the status row have already been read.
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

        Public Function RetrieveVehicleModels(Optional ByVal ModelID As Integer = -1) As List(Of BRAMEVEX_Objects.VehicleModel)
            Dim CMD As SqlCommand

            Try
                CMD = New SqlCommand("prk.RetrieveVehicleModels")
                CMD.CommandType = CommandType.StoredProcedure
                If ModelID <> -1 Then
                    CMD.Parameters.Add("@ModelID", SqlDbType.Int).Value = ModelID
                End If

                Return GetListFromCommand(Of BRAMEVEX_Objects.VehicleModel)(CMD)
            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveVehicleModels"), ex)
                RetrieveVehicleModels = Nothing
                Throw

            Finally
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

            End Try
        End Function

        Public Function AddUpdateOrDeleteModel(ByVal VehicleModel As BRAMEVEX_Objects.VehicleModel, ByVal Action As Integer, ByVal AUI As AuthenticatedUserInformation) As Boolean
            Dim CMD As SqlCommand
            Dim DS As DataSet
            Dim ErrorNumber As Integer
            ' Starts as False for the same reason as in AddUpdateOrDeleteMake.
            AddUpdateOrDeleteModel = Nothing
            Try

                CMD = New SqlCommand("prk.AddUpdateOrDeleteVehicleModels")
                CMD.CommandType = CommandType.StoredProcedure

                If Action = 3 Or Action = 2 Then
                    CMD.Parameters.Add(New SqlParameter("@ModelID", SqlDbType.Int)).Value = VehicleModel.ModelID
                    CMD.Parameters.Add(New SqlParameter("@MakeID", SqlDbType.Int)).Value = VehicleModel.MakeID
                    CMD.Parameters.Add(New SqlParameter("@ModelDesc", SqlDbType.NVarChar)).Value = VehicleModel.ModelDesc
                End If

                If Action = 1 Then
                    If Not String.IsNullOrEmpty(VehicleModel.MakeID) Then CMD.Parameters.Add(New SqlParameter("@MakeID", SqlDbType.Int)).Value = VehicleModel.MakeID
                    If Not String.IsNullOrEmpty(VehicleModel.ModelDesc) Then CMD.Parameters.Add(New SqlParameter("@ModelDesc", SqlDbType.NVarChar)).Value = VehicleModel.ModelDesc

                End If
                ' OversizedRateID passes through CheckSqlInt before being sent and is added for
                ' every Action, including 3.
                CMD.Parameters.Add(New SqlParameter("@OversizedRateID", SqlDbType.Int)).Value = CheckSqlInt(VehicleModel.OversizedRateID)
                CMD.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                CMD.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                CMD.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                If Not String.IsNullOrEmpty(AUI.Username) Then CMD.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username

                ' Status-row and @RowCount handling below mirrors AddUpdateOrDeleteMake step for
                ' step, differing only in the entity and the log text.
                DS = GetDataSetFromCommand(CMD)
                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If CMD.Parameters.Contains("@RowCount") Then
                                    If CInt(CMD.Parameters.Item("@RowCount").Value) > 0 Then
                                        AddUpdateOrDeleteModel = True
                                        If Action = 1 Then
                                            If CMD.Parameters.Contains("@Identity") Then
                                                ' Only for Action 1 does the key from @Identity
                                                ' overwrite VehicleModel.ModelID, so the caller's
                                                ' object carries its new key after a successful
                                                ' call.
                                                VehicleModel.ModelID = CMD.Parameters.Item("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        AddUpdateOrDeleteModel = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                AddUpdateOrDeleteModel = False
                                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteModel", CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")), CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(DS.Tables(0).Rows(0).Item("ErrorState")), CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(DS.Tables(0).Rows(0).Item("ErrorLine")), CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                            End If
                        Else
                            AddUpdateOrDeleteModel = False
                            _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteModel"))
                        End If
                    Else
                        AddUpdateOrDeleteModel = False
                        _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteModel"))
                    End If
                Else
                    AddUpdateOrDeleteModel = False
                    _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS variable is nothing", "AddUpdateOrDeleteModel"))
                End If

            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL.", "AddUpdateOrDeleteModel"), ex)
                AddUpdateOrDeleteModel = False
                Throw

            Finally
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

        Public Function RetrieveVehicleColors(Optional ByVal ColorID As Integer = -1, Optional ConnectionString As String = "") As List(Of BRAMEVEX_Objects.VehicleColor)
            Dim CMD As SqlCommand

            Try
                CMD = New SqlCommand("prk.RetrieveVehicleColors")
                CMD.CommandType = CommandType.StoredProcedure
                If ColorID <> -1 Then
                    CMD.Parameters.Add("@ColorID", SqlDbType.Int).Value = ColorID
                End If

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    CMD.Connection = New SqlConnection(ConnectionString)
                End If

                Return GetListFromCommand(Of BRAMEVEX_Objects.VehicleColor)(CMD)
            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveVehicleColors"), ex)
                RetrieveVehicleColors = Nothing
                Throw

            Finally
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

            End Try
        End Function

        ''' <summary>
        ''' Action 2 or 3 sends the key and all three text fields unconditionally, even when they
        ''' are empty, so unlike makes a delete also carries the descriptive fields. Action 1 sends
        ''' no key and includes each text field only when non-empty; for example, a new color with
        ''' no LabelColorHex arrives without that parameter. Result handling follows
        ''' AddUpdateOrDeleteMake.
        ''' </summary>
        Public Function AddUpdateOrDeleteColors(ByVal VehicleColor As BRAMEVEX_Objects.VehicleColor, ByVal Action As Integer, ByVal AUI As AuthenticatedUserInformation) As Boolean
            Dim CMD As SqlCommand
            Dim DS As DataSet
            Dim ErrorNumber As Integer
            AddUpdateOrDeleteColors = Nothing
            Try

                CMD = New SqlCommand("prk.AddUpdateOrDeleteVehicleColors")
                CMD.CommandType = CommandType.StoredProcedure

                If Action = 3 Or Action = 2 Then
                    CMD.Parameters.Add(New SqlParameter("@ColorID", SqlDbType.Int)).Value = VehicleColor.ColorID
                    CMD.Parameters.Add(New SqlParameter("@ColorDesc", SqlDbType.NVarChar)).Value = VehicleColor.ColorDesc
                    CMD.Parameters.Add(New SqlParameter("@ColorHex", SqlDbType.NVarChar)).Value = VehicleColor.ColorHex
                    CMD.Parameters.Add(New SqlParameter("@LabelColorHex", SqlDbType.NVarChar)).Value = VehicleColor.LabelColorHex

                End If

                ' For Action 1 no @ColorID is added, because the key comes back through @Identity.
                If Action = 1 Then
                    If Not String.IsNullOrEmpty(VehicleColor.ColorDesc) Then CMD.Parameters.Add(New SqlParameter("@ColorDesc", SqlDbType.NVarChar)).Value = VehicleColor.ColorDesc
                    If Not String.IsNullOrEmpty(VehicleColor.ColorHex) Then CMD.Parameters.Add(New SqlParameter("@ColorHex", SqlDbType.NVarChar)).Value = VehicleColor.ColorHex
                    If Not String.IsNullOrEmpty(VehicleColor.LabelColorHex) Then CMD.Parameters.Add(New SqlParameter("@LabelColorHex", SqlDbType.NVarChar)).Value = VehicleColor.LabelColorHex
                End If
                CMD.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                CMD.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                CMD.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                If Not String.IsNullOrEmpty(AUI.Username) Then CMD.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username

                ' Success again needs both ErrorNumber 0 in the status row and an @RowCount above
                ' 0.
                DS = GetDataSetFromCommand(CMD)
                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If CMD.Parameters.Contains("@RowCount") Then
                                    If CInt(CMD.Parameters.Item("@RowCount").Value) > 0 Then
                                        AddUpdateOrDeleteColors = True
                                        If Action = 1 Then
                                            If CMD.Parameters.Contains("@Identity") Then
                                                ' Action 1 only: the ColorID from @Identity is
                                                ' written back into the VehicleColor passed in.
                                                VehicleColor.ColorID = CMD.Parameters.Item("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        AddUpdateOrDeleteColors = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                AddUpdateOrDeleteColors = False
                                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteColors", CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")), CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(DS.Tables(0).Rows(0).Item("ErrorState")), CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(DS.Tables(0).Rows(0).Item("ErrorLine")), CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                            End If
                        Else
                            AddUpdateOrDeleteColors = False
                            _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteColors"))
                        End If
                    Else
                        AddUpdateOrDeleteColors = False
                        _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteColors"))
                    End If
                Else
                    AddUpdateOrDeleteColors = False
                    _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS variable is nothing", "AddUpdateOrDeleteColors"))
                End If

            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL.", "AddUpdateOrDeleteColors"), ex)
                AddUpdateOrDeleteColors = False
                Throw

            Finally
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function

        Public Function RetrieveVehicleModesByMake(ByVal MakeID As Integer, Optional ConnectionString As String = "") As List(Of BRAMEVEX_Objects.VehicleModel)
            Dim CMD As SqlCommand

            Try
                CMD = New SqlCommand("prk.RetrieveVehicleModels")
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.Clear()
                CMD.Parameters.Add("@MakeID", SqlDbType.Int).Value = MakeID
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    CMD.Connection = New SqlConnection(ConnectionString)
                End If

                Return GetListFromCommand(Of BRAMEVEX_Objects.VehicleModel)(CMD)
            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveVehicleModesByMake"), ex)
                RetrieveVehicleModesByMake = Nothing
                Throw

            Finally
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

            End Try
        End Function

        ''' <summary>
        ''' Fetches one make through prk.RetrieveVehicleMakes and returns True when
        ''' GetItemFromCommand yields an object, or False when it yields Nothing; exceptions are
        ''' logged and rethrown, not turned into False. MakeID is always sent, so -1 goes to the
        ''' procedure as a literal key rather than meaning all.
        ''' </summary>
        Public Function IsValidVehicleMake(ByVal MakeID As Integer, Optional ConnectionString As String = "") As Boolean
            Dim CMD As SqlCommand
            Dim CVPObj As BRAMEVEX_Objects.VehicleMake
            Try
                CMD = New SqlCommand("prk.RetrieveVehicleMakes")
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.Clear()
                CMD.Parameters.Add("@MakeID", SqlDbType.Int).Value = MakeID

                ' Here the connection string is passed to GetItemFromCommand as an argument,
                ' instead of being set on CMD.Connection as the Retrieve methods do.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    CVPObj = GetItemFromCommand(Of BRAMEVEX_Objects.VehicleMake)(CMD, ConnectionString)
                Else
                    CVPObj = GetItemFromCommand(Of BRAMEVEX_Objects.VehicleMake)(CMD)
                End If

            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "IsValidVehicleMake"), ex)
                CVPObj = Nothing
                Throw

            Finally
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

            End Try
            ' The check follows the Try block, so it runs only when no exception was thrown; a
            ' rethrown exception leaves the method before reaching it.
            If CVPObj Is Nothing Then
                Return False
            Else
                CVPObj = Nothing
                Return True
            End If
        End Function

        Public Function IsValidVehicleModel(ByVal ModelID As Integer, Optional ConnectionString As String = "") As Boolean
            Dim CMD As SqlCommand
            Dim CVPObj As BRAMEVEX_Objects.VehicleModel
            Try
                CMD = New SqlCommand("prk.RetrieveVehicleModels")
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.Clear()
                CMD.Parameters.Add("@ModelID", SqlDbType.Int).Value = ModelID

                ' The connection string, when given, travels as an argument to GetItemFromCommand
                ' rather than on CMD.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    CVPObj = GetItemFromCommand(Of BRAMEVEX_Objects.VehicleModel)(CMD, ConnectionString)
                Else
                    CVPObj = GetItemFromCommand(Of BRAMEVEX_Objects.VehicleModel)(CMD)
                End If

            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "IsValidVehicleModel"), ex)
                CVPObj = Nothing
                Throw

            Finally
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

            End Try
            If CVPObj Is Nothing Then
                Return False
            Else
                CVPObj = Nothing
                Return True
            End If
        End Function

        Public Function IsValidVehicleColor(ByVal ColorID As Integer, Optional ConnectionString As String = "") As Boolean
            Dim CMD As SqlCommand
            Dim CVPObj As BRAMEVEX_Objects.VehicleColor
            Try
                CMD = New SqlCommand("prk.RetrieveVehicleColors")
                CMD.CommandType = CommandType.StoredProcedure
                CMD.Parameters.Clear()
                CMD.Parameters.Add("@ColorID", SqlDbType.Int).Value = ColorID

                If Not String.IsNullOrEmpty(ConnectionString) Then
                    CVPObj = GetItemFromCommand(Of BRAMEVEX_Objects.VehicleColor)(CMD, ConnectionString)
                Else
                    CVPObj = GetItemFromCommand(Of BRAMEVEX_Objects.VehicleColor)(CMD)
                End If

            Catch ex As Exception

                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "IsValidVehicleColor"), ex)
                CVPObj = Nothing
                Throw

            Finally
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

            End Try
            If CVPObj Is Nothing Then
                Return False
            Else
                CVPObj = Nothing
                Return True
            End If
        End Function

        Public Function CheckAndAddMakeAndModel(ByVal MakeDesc As String, ByVal ModelDesc As String) As Boolean
            Dim CMD As SqlCommand
            Dim DS As DataSet
            Dim ErrorNumber As Integer
            Try

                CMD = New SqlCommand("[prk].[CheckAndAddMakeAndModel]")
                CMD.CommandType = CommandType.StoredProcedure

                CMD.Parameters.Add(New SqlParameter("@MakeDesc", SqlDbType.NVarChar)).Value = MakeDesc
                CMD.Parameters.Add(New SqlParameter("@ModelDesc", SqlDbType.NVarChar)).Value = ModelDesc
                ' The username is a fixed literal instead of coming from an
                ' AuthenticatedUserInformation as in the AddUpdateOrDelete methods.
                CMD.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = "ISL"

                ' A missing data set, an empty table list or a table without rows each returns
                ' False with its own log entry, as in the other write methods.
                DS = GetDataSetFromCommand(CMD)
                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")
                            ' ErrorNumber 0 alone makes the result True here, with no row-count
                            ' condition.
                            If ErrorNumber = 0 Then
                                CheckAndAddMakeAndModel = True
                            Else
                                CheckAndAddMakeAndModel = False
                                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "CheckAndAddMakeAndModel", CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")), CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(DS.Tables(0).Rows(0).Item("ErrorState")), CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(DS.Tables(0).Rows(0).Item("ErrorLine")), CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                            End If
                        Else
                            CheckAndAddMakeAndModel = False
                            _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "CheckAndAddMakeAndModel"))
                        End If
                    Else
                        CheckAndAddMakeAndModel = False
                        _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS.Tables = 0, expecting > 0 ", "CheckAndAddMakeAndModel"))
                    End If
                Else
                    CheckAndAddMakeAndModel = False
                    _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL. DS variable is nothing", "CheckAndAddMakeAndModel"))
                End If

            Catch ex As Exception

                ' Logged and rethrown like the other methods; the False assignment is not seen by
                ' the caller because the exception propagates.
                _log.Error(String.Format("An error ocurred on method {0}, VehicleDAL.", "CheckAndAddMakeAndModel"), ex)
                CheckAndAddMakeAndModel = False
                Throw

            Finally
                ' Disposes CMD and DS on every path, after the status row has been read.
                If Not CMD Is Nothing Then CMD.Dispose()
                CMD = Nothing

                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
        End Function


#End Region


    End Class
End Namespace
