' Queries the valet ticket database for vehicle lists, ticket ID lists, ticket history, stacking
' records and currently-parked clean-up data, and runs the currently-parked rate change. Every
' method builds a SqlCommand for one stored procedure in the val schema and adds each optional
' filter only when the caller supplied it. Each call first reloads the shared _PropertyID field
' from configuration, sends it when above 1, and runs the command through the base class's
' GetDataSetFromCommand. The paged methods return a copied DataTable through a ByRef argument plus
' a record count, while the others return List(Of TicketInformation). Each method disposes its
' DataSet and command in Finally, but on failure they differ: some rethrow, some return Nothing,
' and some only log.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data
Imports System.Data.SqlClient
Imports CommonUtilities.ConstantsHandler

Namespace ValetHandler
  Partial Public Class TicketsDAL
    Inherits GenericDALv2(Of TicketInformation)

    ''' <summary>
    ''' Returns one page of hotel vehicles in dt and the total in RecordCount, and returns True
    ''' whenever it completes. Any error is logged and rethrown, so a caller never sees False. dt is
    ''' Nothing when the first result table is missing or has no rows.
    ''' </summary>
    Public Function RetrieveHotelVehiclesDT(ByVal TicketNumber As String, ByVal HotelRoomNumber As String, ByVal License As String, ByVal ModelDesc As String, ByVal MakeDesc As String,
                                            ByVal ColorDesc As String, ByVal ParkedAreaID As Integer, ByVal GuestTypeID As Integer,
                                            ByVal FirstName As String, ByVal LastName As String, ByVal SpaceNumber As String, ByVal VIPNumber As String, ByVal HotelRegistrationNumber As String,
                                            ByVal HotelGroupCode As String, ByVal CheckedInOrOut As String, ByVal PageNumber As Integer, ByVal PageSize As Integer, ByVal SortFields As String,
                                            ByVal SortOrder As String, ByRef RecordCount As Integer, ByRef dt As DataTable, Optional ByVal ConnectionString As String = "") As Boolean

      Dim ds As DataSet
      Dim Command As SqlCommand
      Try
        Command = New SqlCommand("val.[RetrieveHotelVehicles]")
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()

        ' Handles disposing the dt object if RetrieveAllTimeOrCurrentlyParkedVehicles was previously run
        If Not (dt Is Nothing) Then
          dt.Dispose()
          ' Clearing dt before the query means a search with no matching rows hands the caller
          ' Nothing, not the table from its previous search.
          dt = Nothing
        End If

        ' Each string filter is added only when it is non-empty, so Nothing and "" both leave that
        ' filter off the call.
        If Not String.IsNullOrEmpty(TicketNumber) Then
          Command.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
        End If
        If Not String.IsNullOrEmpty(HotelRoomNumber) Then
          Command.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar).Value = HotelRoomNumber
        End If

        If Not String.IsNullOrEmpty(License) Then
          Command.Parameters.Add("@License", SqlDbType.NVarChar).Value = License
        End If
        If Not String.IsNullOrEmpty(ModelDesc) Then
          Command.Parameters.Add("@ModelDesc", SqlDbType.NVarChar).Value = ModelDesc
        End If
        If Not String.IsNullOrEmpty(MakeDesc) Then
          Command.Parameters.Add("@MakeDesc", SqlDbType.NVarChar).Value = MakeDesc
        End If
        If Not String.IsNullOrEmpty(ColorDesc) Then
          Command.Parameters.Add("@ColorDesc", SqlDbType.NVarChar).Value = ColorDesc
        End If
        ' Both -1 and Integer.MinValue mean "no filter" for the two integer IDs. For example,
        ' ParkedAreaID = -1 sends nothing, while ParkedAreaID = 0 sends @ParkedAreaID = 0.
        If ParkedAreaID <> -1 And ParkedAreaID <> Integer.MinValue Then
          Command.Parameters.Add("@ParkedAreaID", SqlDbType.Int).Value = ParkedAreaID
        End If
        If GuestTypeID <> -1 And GuestTypeID <> Integer.MinValue Then
          Command.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = GuestTypeID
        End If
        If Not String.IsNullOrEmpty(LastName) Then
          Command.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = LastName
        End If
        If Not String.IsNullOrEmpty(FirstName) Then
          Command.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = FirstName
        End If
        If Not String.IsNullOrEmpty(SpaceNumber) Then
          Command.Parameters.Add("@SpaceNumber", SqlDbType.NVarChar).Value = SpaceNumber
        End If
        If Not String.IsNullOrEmpty(VIPNumber) Then
          Command.Parameters.Add("@VIPNumber", SqlDbType.NVarChar).Value = VIPNumber
        End If
        If Not String.IsNullOrEmpty(HotelRegistrationNumber) Then
          Command.Parameters.Add("@HotelRegistrationNumber", SqlDbType.NVarChar).Value = HotelRegistrationNumber
        End If
        If Not String.IsNullOrEmpty(HotelGroupCode) Then
          Command.Parameters.Add("@HotelGroupCode", SqlDbType.NVarChar).Value = HotelGroupCode
        End If

        ' Unlike the filters above, CheckedInOrOut is always sent, whatever its value.
        Command.Parameters.Add("@CheckedInOrOut", SqlDbType.NVarChar).Value = CheckedInOrOut

        ' The page number is always sent. A PageSize of -1 omits @intPageSize, leaving the page
        ' size to the procedure.
        Command.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
        If PageSize <> -1 Then
          Command.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize
        End If

        ' The total count is asked for only on the first page. With PageNumber = 2 the flag is 0,
        ' and if the output then comes back null, RecordCount keeps the value the caller passed
        ' in.
        If PageNumber = 1 Then
          Command.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
        Else
          Command.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
        End If

        If Not String.IsNullOrEmpty(SortFields) Then
          Command.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
        End If
        ' Sort order travels only with sort fields. For example, SortFields = "" with SortOrder =
        ' "DESC" sends neither parameter.
        If Not String.IsNullOrEmpty(SortFields) Then
          Command.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder
        End If

        ' Output parameter; its value is read back below, after the command has run.
        Dim CountParam As New SqlParameter("@pRecordCount", SqlDbType.Int)
        CountParam.Direction = ParameterDirection.Output
        Command.Parameters.Add(CountParam)

        ' Multi-Tenant/Multi-Property changes
        _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
        ' The configured value replaces _PropertyID on every call. A property ID of 1 or less
        ' sends no @PropertyID.
        If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

        ' Only a non-empty ConnectionString attaches a connection here. Otherwise the command goes
        ' to the base class with no connection of its own.
        If Not String.IsNullOrEmpty(ConnectionString) Then
          Command.Connection = New SqlConnection(ConnectionString)
        End If

        ds = MyBase.GetDataSetFromCommand(Command)
        If Not ds Is Nothing Then
          If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
              ' Copy detaches the rows from ds, which the Finally block disposes before the method
              ' returns.
              dt = ds.Tables(0).Copy
            End If
          End If
        End If

        ' A DBNull output leaves the caller's RecordCount untouched rather than setting it to
        ' zero.
        If Command.Parameters.Contains("@pRecordCount") Then
          If Not IsDBNull(Command.Parameters("@pRecordCount").Value) Then
            RecordCount = Command.Parameters("@pRecordCount").Value
          End If
        End If

      Catch ex As Exception
        ' The error is logged under this method's name and then rethrown. The Finally block still
        ' disposes ds and Command.
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", System.Reflection.MethodInfo.GetCurrentMethod.Name), ex)
        Throw
      Finally
        If Not ds Is Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If Not Command Is Nothing Then
          Command.Dispose()
          Command = Nothing
        End If
        ' A full garbage collection runs on every exit, whether the call succeeded or failed.
        GC.Collect()
      End Try
      ' Reached only when no exception escaped, so the result is always True.
      Return True
    End Function

    ''' <summary>
    ''' Returns one page of will-call vehicles in dt and the total in RecordCount. It follows the
    ''' same filter, paging, sort and error conventions as RetrieveHotelVehiclesDT. Unlike that
    ''' method, it has no integer ID filters and no connection-string argument.
    ''' </summary>
    Public Function RetrieveWillCallVehiclesDT(ByVal TicketNumber As String, ByVal HotelRoomNumber As String, ByVal License As String, ByVal ModelDesc As String, ByVal MakeDesc As String,
                                           ByVal ColorDesc As String, ByVal WillCallName As String, ByVal SpaceNumber As String, ByVal VIPNumber As String, ByVal PageNumber As Integer, ByVal PageSize As Integer, ByVal SortFields As String,
                                           ByVal SortOrder As String, ByRef RecordCount As Integer, ByRef dt As DataTable, Optional ByVal IncludeRequestedVehicles As Boolean = False,
                                           Optional ByVal ArrivalOrRequest As String = "Arrival") As Boolean

      Dim ds As DataSet
      Dim Command As SqlCommand
      Try
        Command = New SqlCommand("val.[RetrieveWillCallVehicles]")
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()

        ' Handles disposing the dt object if RetrieveAllTimeOrCurrentlyParkedVehicles was previously run
        If Not (dt Is Nothing) Then
          dt.Dispose()
          dt = Nothing
        End If

        If Not String.IsNullOrEmpty(TicketNumber) Then
          Command.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
        End If
        If Not String.IsNullOrEmpty(HotelRoomNumber) Then
          Command.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar).Value = HotelRoomNumber
        End If

        If Not String.IsNullOrEmpty(License) Then
          Command.Parameters.Add("@License", SqlDbType.NVarChar).Value = License
        End If
        If Not String.IsNullOrEmpty(ModelDesc) Then
          Command.Parameters.Add("@ModelDesc", SqlDbType.NVarChar).Value = ModelDesc
        End If
        If Not String.IsNullOrEmpty(MakeDesc) Then
          Command.Parameters.Add("@MakeDesc", SqlDbType.NVarChar).Value = MakeDesc
        End If
        If Not String.IsNullOrEmpty(ColorDesc) Then
          Command.Parameters.Add("@ColorDesc", SqlDbType.NVarChar).Value = ColorDesc
        End If
        If Not String.IsNullOrEmpty(WillCallName) Then
          Command.Parameters.Add("@WillCallName", SqlDbType.NVarChar).Value = WillCallName
        End If
        If Not String.IsNullOrEmpty(SpaceNumber) Then
          Command.Parameters.Add("@SpaceNumber", SqlDbType.NVarChar).Value = SpaceNumber
        End If
        If Not String.IsNullOrEmpty(VIPNumber) Then
          Command.Parameters.Add("@VIPNumber", SqlDbType.NVarChar).Value = VIPNumber
        End If
        ' Always sent. When the caller omits it, the value is "Arrival".
        Command.Parameters.Add("@ArrivalOrRequest", SqlDbType.NVarChar).Value = ArrivalOrRequest

        Command.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
        If PageSize <> -1 Then
          Command.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize
        End If

        If PageNumber = 1 Then
          Command.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
        Else
          Command.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
        End If

        If Not String.IsNullOrEmpty(SortFields) Then
          Command.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
        End If
        If Not String.IsNullOrEmpty(SortFields) Then
          Command.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder
        End If
        ' Always sent as a bit. The default False still goes to the procedure explicitly.
        Command.Parameters.Add("@bIncludeRequestedVehicles", SqlDbType.Bit).Value = IncludeRequestedVehicles

        Dim CountParam As New SqlParameter("@pRecordCount", SqlDbType.Int)
        CountParam.Direction = ParameterDirection.Output
        Command.Parameters.Add(CountParam)

        ' Multi-Tenant/Multi-Property changes
        _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
        If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

        ' No connection is set on this command before it reaches the base class.
        ds = MyBase.GetDataSetFromCommand(Command)
        If Not ds Is Nothing Then
          If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
              dt = ds.Tables(0).Copy
            End If
          End If
        End If

        If Command.Parameters.Contains("@pRecordCount") Then
          If Not IsDBNull(Command.Parameters("@pRecordCount").Value) Then
            RecordCount = Command.Parameters("@pRecordCount").Value
          End If
        End If

      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", System.Reflection.MethodInfo.GetCurrentMethod.Name), ex)
        Throw
      Finally
        If Not ds Is Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If Not Command Is Nothing Then
          Command.Dispose()
          Command = Nothing
        End If
        GC.Collect()
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Returns the hotel tickets that match the check-in state, on-property value, registration
    ''' rules and hotel. On any error it logs and returns Nothing, so callers must tell Nothing
    ''' (failure) apart from an empty list (no result tables).
    ''' </summary>
    Public Function RetrieveHotelTicketTransIDs(ByVal CheckedInOrOut As String, ByVal OnProperty As String, ByVal NoRegistrationNumber As Boolean, ByVal HotelID As Integer,
                                                Optional ByVal RegistrationNumber As String = "", Optional ByVal ContractParkers As Boolean = False) As List(Of TicketInformation)
      Dim ds As DataSet
      Dim Command As SqlCommand
      Try
        Command = New SqlCommand("val.[RetrieveHotelTicketTransIDs]")
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()

        Command.Parameters.Add("@CheckedInOrOut", SqlDbType.NVarChar).Value = CheckedInOrOut
        Command.Parameters.Add("@OnProperty", SqlDbType.NVarChar).Value = OnProperty
        Command.Parameters.Add("@NoRegistrationNumber", SqlDbType.Bit).Value = NoRegistrationNumber
        ' CheckedInOrOut, OnProperty, NoRegistrationNumber, HotelID and ContractParkers are always
        ' sent. Only RegistrationNumber is optional.
        Command.Parameters.Add("@HotelID", SqlDbType.Int).Value = HotelID
        If Not String.IsNullOrEmpty(RegistrationNumber) Then
          ' The parameter is declared with a size of 20.
          Command.Parameters.Add("@RegistrationNumber", SqlDbType.NVarChar, 20).Value = RegistrationNumber
        End If
        Command.Parameters.Add("@ContractParkers", SqlDbType.Bit).Value = ContractParkers

        ' Multi-Tenant/Multi-Property changes
        _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
        If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

        ds = MyBase.GetDataSetFromCommand(Command)
        If Not ds Is Nothing Then
          If ds.Tables.Count > 0 Then
            ' The whole DataSet is passed to DataSetToList, not only its first table.
            Return ConnectionHelper.DataSetToList(Of TicketInformation)(ds)
          Else
            Return New List(Of TicketInformation)
          End If
        Else
          ' This exception is caught just below, so the caller receives Nothing rather than an
          ' exception.
          Throw New Exception("Dataset can not be nothing")
        End If
      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveHotelTicketTransIds"), ex)
        ' A Return inside Catch still runs the Finally block before control leaves the method.
        Return Nothing
      Finally
        If Not ds Is Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If Not Command Is Nothing Then
          Command.Dispose()
          Command = Nothing
        End If
      End Try
    End Function

    ''' <summary>
    ''' Returns the tickets reported by the print-ticket procedure, optionally limited to one
    ''' location. It uses the same Nothing-on-error and empty-list-on-no-tables rules as
    ''' RetrieveHotelTicketTransIDs.
    ''' </summary>
    Public Function RetrievePrintTicketTransIDs(Optional ByVal LocationID As Integer = 0) As List(Of TicketInformation)
      Dim ds As DataSet
      Dim Command As SqlCommand
      Try
        Command = New SqlCommand("val.[RetrievePrintTicketTransIDs]")
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()

        ' A LocationID of 0 (the default) or any negative value sends no location filter.
        If LocationID > 0 Then
          Command.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = LocationID
        End If

        ' Multi-Tenant/Multi-Property changes
        _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
        If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

        ds = MyBase.GetDataSetFromCommand(Command)
        If Not ds Is Nothing Then
          If ds.Tables.Count > 0 Then
            Return ConnectionHelper.DataSetToList(Of TicketInformation)(ds)
          Else
            Return New List(Of TicketInformation)
          End If
        Else
          Throw New Exception("Dataset can not be nothing")
        End If
      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrievePrintTicketTransIds"), ex)
        Return Nothing
      Finally
        If Not ds Is Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If Not Command Is Nothing Then
          Command.Dispose()
          Command = Nothing
        End If
      End Try
    End Function

    ''' <summary>
    ''' Returns the history rows for one ticket number. It returns an empty list when there are no
    ''' rows and rethrows any error after logging it.
    ''' </summary>
    Public Function RetrieveTicketHistory(ByVal TicketNumber As String) As List(Of TicketInformation)
      ' Starting with an empty list means that no tables, or zero rows, still returns an empty
      ' list rather than Nothing.
      Dim tkti As New List(Of TicketInformation)
      Dim ds As DataSet
      ' The command is created before Try, so the Finally block always has a command to dispose.
      Dim Command As New SqlCommand("val.[RetrieveTicketHistory]")
      Try
        With Command
          .CommandType = CommandType.StoredProcedure
          .Parameters.Clear()

          ' An empty TicketNumber sends no @TicketNumber, and the procedure then runs without a
          ' ticket filter.
          If Not String.IsNullOrEmpty(TicketNumber) Then
            .Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
          End If

          ' Multi-Tenant/Multi-Property changes
          _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
          If _PropertyID > 1 Then .Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

          ds = MyBase.GetDataSetFromCommand(Command)
          If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
              If ds.Tables(0).Rows.Count > 0 Then
                ' Only the first table is converted, with ConvertToList rather than the
                ' DataSetToList used elsewhere in this class.
                tkti = ConnectionHelper.ConvertToList(Of TicketInformation)(ds.Tables(0))
              End If
            End If
          End If
        End With
      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketHistory"), ex)
        tkti = Nothing
        ' After the rethrow, the Return below is skipped, so the caller gets the exception rather
        ' than a list.
        Throw
      Finally
        If Not ds Is Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If Not Command Is Nothing Then
          Command.Dispose()
          Command = Nothing
        End If
      End Try
      Return tkti
    End Function

    Public Function RetrieveAdjacentTickets(ByVal ParkedSpace As String) As List(Of TicketInformation)
      Dim ds As DataSet
      Dim Command As SqlCommand
      Try
        Command = New SqlCommand("val.[RetrieveAdjacentTickets]")
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()

        ' Always sent, even when ParkedSpace is empty. The parameter size is 10.
        Command.Parameters.Add("@ParkedSpace", SqlDbType.NVarChar, 10).Value = ParkedSpace

        ds = MyBase.GetDataSetFromCommand(Command)
        If Not ds Is Nothing Then
          If ds.Tables.Count > 0 Then
            Return ConnectionHelper.DataSetToList(Of TicketInformation)(ds)
          Else
            Return New List(Of TicketInformation)
          End If
        Else
          Throw New Exception("Dataset can not be nothing")
        End If
      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveAdjacentTickets"), ex)
        Return Nothing
      Finally
        If Not ds Is Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If Not Command Is Nothing Then
          Command.Dispose()
          Command = Nothing
        End If
      End Try
    End Function

    ''' <summary>
    ''' Returns one page of stacking records in dt and the total in RecordCount. It follows the
    ''' paging, sort, property and rethrow conventions of the vehicle-list methods.
    ''' </summary>
    Public Function RetrieveStackingDT(ByVal TicketNumber As String, ByVal OldParkedSpace As String, ByVal NewParkedSpace As String, ByVal KeysOutEmployeeNumber As String, ByVal KeysInEmployeeNumber As String,
                                           ByVal KeysOutOrHistory As String, ByVal PageNumber As Integer, ByVal PageSize As Integer, ByVal SortFields As String,
                                           ByVal SortOrder As String, ByRef RecordCount As Integer, ByRef dt As DataTable) As Boolean

      Dim ds As DataSet
      Dim Command As SqlCommand
      Try
        Command = New SqlCommand("val.[RetrieveStacking]")
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()

        ' Handles disposing the dt object if RetrieveAllTimeOrCurrentlyParkedVehicles was previously run
        If Not (dt Is Nothing) Then
          dt.Dispose()
          dt = Nothing
        End If

        ' The ticket, both parked spaces and both employee numbers are optional filters, each
        ' added only when non-empty.
        If Not String.IsNullOrEmpty(TicketNumber) Then
          Command.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
        End If
        If Not String.IsNullOrEmpty(OldParkedSpace) Then
          Command.Parameters.Add("@OldParkedSpace", SqlDbType.NVarChar).Value = OldParkedSpace
        End If
        If Not String.IsNullOrEmpty(NewParkedSpace) Then
          Command.Parameters.Add("@NewParkedSpace", SqlDbType.NVarChar).Value = NewParkedSpace
        End If
        If Not String.IsNullOrEmpty(KeysOutEmployeeNumber) Then
          Command.Parameters.Add("@KeysOutEmployeeNumber", SqlDbType.NVarChar).Value = KeysOutEmployeeNumber
        End If
        If Not String.IsNullOrEmpty(KeysInEmployeeNumber) Then
          Command.Parameters.Add("@KeysInEmployeeNumber", SqlDbType.NVarChar).Value = KeysInEmployeeNumber
        End If

        ' Always sent, whatever the caller passes. This is the one required selector for the
        ' stacking query.
        Command.Parameters.Add("@KeysOutOrHistory", SqlDbType.NVarChar).Value = KeysOutOrHistory
        Command.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
        If PageSize <> -1 Then
          Command.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize
        End If

        If PageNumber = 1 Then
          Command.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
        Else
          Command.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
        End If

        If Not String.IsNullOrEmpty(SortFields) Then
          Command.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
        End If
        If Not String.IsNullOrEmpty(SortFields) Then
          Command.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder
        End If

        Dim CountParam As New SqlParameter("@pRecordCount", SqlDbType.Int)
        CountParam.Direction = ParameterDirection.Output
        Command.Parameters.Add(CountParam)

        ' Multi-Tenant/Multi-Property changes
        _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
        If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

        ds = MyBase.GetDataSetFromCommand(Command)
        If Not ds Is Nothing Then
          If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
              dt = ds.Tables(0).Copy
            End If
          End If
        End If

        If Command.Parameters.Contains("@pRecordCount") Then
          If Not IsDBNull(Command.Parameters("@pRecordCount").Value) Then
            RecordCount = Command.Parameters("@pRecordCount").Value
          End If
        End If

      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", System.Reflection.MethodInfo.GetCurrentMethod.Name), ex)
        Throw
      Finally
        If Not ds Is Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If Not Command Is Nothing Then
          Command.Dispose()
          Command = Nothing
        End If
        GC.Collect()
      End Try
      Return True
    End Function

    ''' <summary>
    ''' Returns the currently-parked clean-up rows in dt, optionally filtered by date text and guest
    ''' type. It returns True even when the query fails: the error is logged and dt is left as
    ''' Nothing, so callers must check dt.
    ''' </summary>
    Public Function RetrieveCurrentlyParkedCleanUp(ByRef dt As DataTable, Optional ByVal Datetime As String = "", Optional ByVal GuestType As Integer = -1, Optional ByVal conn As SqlConnection = Nothing) As Boolean
      ' Logs the full type name and method name at entry; a matching line is written at exit.
      _log.Info(String.Format("Begin {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name))

      Dim ds As DataSet
      Dim Command As SqlCommand
      Try
        Command = New SqlCommand("val.[RetrieveCurrentlyParkedCleanUp]")
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()

        If Not conn Is Nothing Then
          ' A connection supplied by the caller is attached as it is. It is not closed or disposed
          ' here, so it stays the caller's to manage.
          Command.Connection = conn
        End If

        If Not String.IsNullOrEmpty(Datetime) Then
          ' The date is sent as text, not as a date type, so its format is whatever string the
          ' caller passes.
          Command.Parameters.Add("@pDatetime", SqlDbType.NVarChar).Value = Datetime
        End If

        ' Only -1 (the default) leaves the guest-type filter off. Unlike the vehicle-list method,
        ' Integer.MinValue is sent as a real value.
        If GuestType <> -1 Then
          Command.Parameters.Add("@pGuestType", SqlDbType.Int).Value = GuestType
        End If

        If Not dt Is Nothing Then
          dt.Dispose()
          dt = Nothing
        End If

        ' CommandTimeout is in seconds, so this allows the procedure 2000 seconds (about 33
        ' minutes).
        Command.CommandTimeout = 2000

        ' Multi-Tenant/Multi-Property changes
        _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
        If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

        ds = MyBase.GetDataSetFromCommand(Command)
        If Not ds Is Nothing Then
          If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
              ' dt stays Nothing both on error and when the first table has no rows.
              dt = ds.Tables(0).Copy
            End If
          End If
        End If

      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveCurrentlyParkedCleanUp"), ex)
        ' Setting dt to Nothing here, instead of rethrowing, lets the method fall through to the
        ' End log line and Return True.
        dt = Nothing
      Finally
        If Not ds Is Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If Not Command Is Nothing Then
          Command.Dispose()
          Command = Nothing
        End If
        GC.Collect()
      End Try

      _log.Info(String.Format("End {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name))
      Return True
    End Function

    Public Function RetrieveCurrentlyParkedRateClean(ByVal RateID As Integer, ByRef RecordCount As Integer, Optional ByVal Commit As Integer = 0, Optional conn As SqlConnection = Nothing) As Boolean
      Dim ds As DataSet
      Dim Command As SqlCommand
      Dim valueReturn As Boolean = False
      Try
        Command = New SqlCommand("[val].[CurrentlyParkedRateChange]")
        Command.CommandType = CommandType.StoredProcedure
        Command.Parameters.Clear()

        Command.Parameters.Add("@RateID", SqlDbType.Int).Value = RateID
        ' @RowCount is an output parameter. Its value is copied into RecordCount only on the
        ' success path below.
        Dim CountParam As New SqlParameter("@RowCount", SqlDbType.Int)
        CountParam.Direction = ParameterDirection.Output
        Command.Parameters.Add(CountParam)

        ' Commit is an Integer sent as a bit: 0 sends false and any non-zero value sends true.
        Command.Parameters.Add("@Commit", SqlDbType.Bit).Value = Commit

        ' Allows 2000 seconds, the same limit used by the clean-up query.
        Command.CommandTimeout = 2000

        ' Multi-Tenant/Multi-Property changes
        _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
        If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

        ds = MyBase.GetDataSetFromCommand(Command)
        If Not ds Is Nothing Then
          If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
              ' The first column of the first row is the status. For example, a returned 0 with
              ' @RowCount = 15 sets RecordCount to 15 and the result to True. A returned 1, no
              ' rows or a null @RowCount leaves the result False.
              If ds.Tables(0).Rows(0).Item(0) = 0 Then
                If Command.Parameters.Contains("@RowCount") Then
                  If Not IsDBNull(Command.Parameters("@RowCount").Value) Then
                    RecordCount = Command.Parameters("@RowCount").Value
                    valueReturn = True
                  End If
                End If
              End If
            End If
          End If
        End If
      Catch ex As Exception
        ' Errors are logged and not rethrown, so a failure looks the same to the caller as a
        ' non-zero status.
        valueReturn = False
        _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", System.Reflection.MethodInfo.GetCurrentMethod.Name), ex)
      Finally
        If Not ds Is Nothing Then
          ds.Dispose()
          ds = Nothing
        End If
        If Not Command Is Nothing Then
          Command.Dispose()
          Command = Nothing
        End If
        GC.Collect()
      End Try
      ' valueReturn starts as False and is set to True only inside the innermost success branch
      ' above.
      Return valueReturn
    End Function

  End Class

End Namespace
