' Builds SQL Server stored-procedure calls that search parked valet tickets by optional filters,
' paging and sorting, and hands them to the base data-access class to run. Each of the three
' functions fills a new SqlCommand and adds a parameter only when its filter has a value. After
' the base class runs the command, each function reads the rows and the @pRecordCount output back
' from that same command. The tabular and count functions return rows through a ByRef DataTable.
' The visual function maps rows into TicketInformationVisualMode objects and builds an image path
' for each one from configuration. All three reload the shared _PropertyID field from
' configuration on every call before deciding whether to send it.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities


Namespace ValetHandler
Partial Public Class TicketsDAL
    Inherits GenericDALv2(Of TicketInformation)

    ''' <summary>
    ''' Runs the search procedure and returns the first result table through dt and the total row
    ''' count through RecordCount. The Boolean result is True on every path that returns; any
    ''' failure is logged and rethrown instead. dt comes back as Nothing when the procedure yields
    ''' no table or an empty one, so callers must test it before use. RecordCount is only written
    ''' when the output parameter holds a value, so otherwise it keeps whatever the caller passed
    ''' in.
    ''' </summary>
    Public Function RetrieveAllTimeOrCurrentlyParkedVehiclesDT(
                               ByVal TicketNumber As String,
                               ByVal HotelRoomNumber As String,
                               ByVal License As String,
                               ByVal ModelDesc As String,
                               ByVal MakeDesc As String,
                               ByVal ColorDesc As String,
                               ByVal ParkedAreaID As Integer,
                               ByVal GuestTypeID As Integer,
                               ByVal FirstName As String,
                               ByVal LastName As String,
                               ByVal SpaceNumber As String,
                               ByVal VIPNumber As String,
                               ByVal ExternalTicket As String,
                               ByVal AllTimeOrCurrently As String,
                               ByVal BeginDate As String,
                               ByVal EndDate As String,
                               ByVal PageNumber As Integer,
                               ByVal PageSize As Integer,
                               ByVal SortFields As String,
                               ByVal SortOrder As String,
                               ByRef RecordCount As Integer,
                               ByRef dt As DataTable,
                               Optional ByVal IncludeRequestedVehicles As Boolean = False,
                               Optional ByVal ArrivalOrRequest As String = "Arrival",
                               Optional ByVal ReturnRecordCount As Boolean = True,
                               Optional ByVal UseArchive As Boolean = False,
                               Optional ByVal SearchBy As String = "",
                               Optional ByVal PhoneNumber As String = "") As Boolean
        Dim dsView As DataSet = Nothing
        Dim dcView As SqlCommand = Nothing
        Try
            dcView = New SqlCommand("val.[RetrieveAllTimeOrCurrentlyParkedVehicles]")
            dcView.CommandType = CommandType.StoredProcedure
            dcView.Parameters.Clear()

            ''Release DataTable object
            If dt IsNot Nothing Then
                ' Any table the caller passed in is disposed and dropped first, so a search that
                ' finds no rows leaves dt as Nothing rather than still holding the previous
                ' results.
                dt.Dispose()
                dt = Nothing
            End If

            ' Empty or Nothing text filters are not sent at all, so the procedure sees them as
            ' absent rather than being asked to match an empty string.
            If Not String.IsNullOrEmpty(TicketNumber) Then dcView.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
            If Not String.IsNullOrEmpty(HotelRoomNumber) Then dcView.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar).Value = HotelRoomNumber
            If Not String.IsNullOrEmpty(License) Then dcView.Parameters.Add("@License", SqlDbType.NVarChar).Value = License
            If Not String.IsNullOrEmpty(ModelDesc) Then dcView.Parameters.Add("@ModelDesc", SqlDbType.NVarChar).Value = ModelDesc
            If Not String.IsNullOrEmpty(MakeDesc) Then dcView.Parameters.Add("@MakeDesc", SqlDbType.NVarChar).Value = MakeDesc
            If Not String.IsNullOrEmpty(ColorDesc) Then dcView.Parameters.Add("@ColorDesc", SqlDbType.NVarChar).Value = ColorDesc
            ' -1 and Integer.MinValue both mean no area or guest-type filter; any other value,
            ' including 0, is sent. And evaluates both comparisons, which has no effect here
            ' because neither side has side effects.
            If (ParkedAreaID <> -1) And (ParkedAreaID <> Integer.MinValue) Then dcView.Parameters.Add("@ParkedAreaID", SqlDbType.Int).Value = ParkedAreaID
            If (GuestTypeID <> -1) And (GuestTypeID <> Integer.MinValue) Then dcView.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = GuestTypeID
            If Not String.IsNullOrEmpty(LastName) Then dcView.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = LastName
            If Not String.IsNullOrEmpty(FirstName) Then dcView.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = FirstName
            If Not String.IsNullOrEmpty(SpaceNumber) Then dcView.Parameters.Add("@SpaceNumber", SqlDbType.NVarChar).Value = SpaceNumber
            If Not String.IsNullOrEmpty(VIPNumber) Then dcView.Parameters.Add("@VIPNumber", SqlDbType.NVarChar).Value = VIPNumber
            If Not String.IsNullOrEmpty(ExternalTicket) Then dcView.Parameters.Add("@ExternalTicket", SqlDbType.NVarChar).Value = ExternalTicket
            ' @AllTimeOrCurrently is always sent. The HISTORY check is an ordinal, case-sensitive
            ' comparison, so "history" skips the date range and arrival/request parameters. A
            ' Nothing value makes Equals throw, which the Catch logs and rethrows.
            dcView.Parameters.Add("@AllTimeOrCurrently", SqlDbType.NVarChar).Value = AllTimeOrCurrently
            If AllTimeOrCurrently.Equals("HISTORY") Then
                dcView.Parameters.Add("@BeginDate", SqlDbType.NVarChar).Value = BeginDate
                dcView.Parameters.Add("@EndDate", SqlDbType.NVarChar).Value = EndDate
                dcView.Parameters.Add("@ArrivalOrRequest", SqlDbType.NVarChar).Value = ArrivalOrRequest
            End If
            ' @intPageNo is always sent; @intPageSize is left out when PageSize is -1.
            dcView.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
            If (PageSize <> -1) Then dcView.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize

            ' The record count is asked for only on the first page and only when ReturnRecordCount
            ' is True. For example, PageNumber 3 sends 0 even with ReturnRecordCount True, so a
            ' total for later pages has to come from the page-1 call.
            If (PageNumber = 1) Then
                If ReturnRecordCount Then
                    dcView.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
                Else
                    dcView.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
                End If
            Else
                dcView.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
            End If

            ' SortOrder is sent only together with SortFields; a sort order given without sort
            ' fields is dropped.
            If Not String.IsNullOrEmpty(SortFields) Then dcView.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
            If Not String.IsNullOrEmpty(SortFields) Then dcView.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder

            dcView.Parameters.Add("@bIncludeRequestedVehicles", SqlDbType.Bit).Value = IncludeRequestedVehicles
            dcView.Parameters.Add("@UseArchive", SqlDbType.Bit).Value = UseArchive
            ' The output parameter is declared on this command and read back from it after
            ' execution, so dcView itself must be the object passed to GetDataSetFromCommand.
            dcView.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

            '******************************** Sproc RetrieveAllTimeOrCurrentlyParkedVehicles now has a property ID
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            ' _PropertyID is reloaded from configuration, with "1" as the default argument, on
            ' each call. @PropertyID is sent only for values above 1, so for property 1 the
            ' parameter is left out.
            If _PropertyID > 1 Then
                dcView.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            '********************************

            If Not String.IsNullOrEmpty(SearchBy) Then dcView.Parameters.Add("@SearchBy", SqlDbType.NVarChar).Value = SearchBy
            If Not String.IsNullOrEmpty(PhoneNumber) Then dcView.Parameters.Add("@PhoneNumber", SqlDbType.NVarChar).Value = PhoneNumber
            ' CommandTimeout is measured in seconds, so a query may run up to 2000 seconds before
            ' ADO.NET abandons it.
            dcView.CommandTimeout = 2000

            ' The base class runs the command; the rows and the output parameter are then read
            ' from objects this method still holds.
            dsView = MyBase.GetDataSetFromCommand(dcView)

            If dsView IsNot Nothing AndAlso dsView.Tables.Count > 0 Then
                ' The first table is copied because dsView is disposed in the Finally block; the
                ' copy gives the caller a table that stands apart from that DataSet.
                If dsView.Tables(0).Rows.Count > 0 Then
                    'Copy table
                    dt = dsView.Tables(0).Copy()
                End If
            End If

            If (dcView.Parameters.Contains("@pRecordCount")) Then
                ' A DBNull output leaves RecordCount at the value the caller passed in.
                If Not IsDBNull(dcView.Parameters("@pRecordCount").Value) Then
                    RecordCount = CType(dcView.Parameters("@pRecordCount").Value, Integer)
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveAllTimeOrCurrentlyParkedVehicles"), ex)
            ' Throw without an argument rethrows the original exception with its stack trace after
            ' it has been logged.
            Throw
        Finally
            ' The Finally block runs on success and on failure alike. It disposes the DataSet and
            ' the command, then forces a full garbage collection on every call.
            If Not dsView Is Nothing Then
                dsView.Dispose()
                dsView = Nothing
            End If

            If Not dcView Is Nothing Then dcView.Dispose()
            dcView = Nothing
            GC.Collect()
        End Try

        Return True
    End Function

    Public Function RetrieveAllTimeOrCurrentlyParkedVehiclesVisualMode(
                               ByVal TicketNumber As String,
                               ByVal HotelRoomNumber As String,
                               ByVal License As String,
                               ByVal ModelDesc As String,
                               ByVal MakeDesc As String,
                               ByVal ColorDesc As String,
                               ByVal ParkedAreaID As Integer,
                               ByVal GuestTypeID As Integer,
                               ByVal FirstName As String,
                               ByVal LastName As String,
                               ByVal AllTimeOrCurrently As String,
                               ByVal BeginDate As String,
                               ByVal EndDate As String,
                               ByVal PageNumber As Integer,
                               ByVal PageSize As Integer,
                               ByVal SortFields As String,
                               ByVal SortOrder As String,
                               ByRef RecordCount As Integer,
                               Optional ImagePath As String = "") As List(Of TicketInformationVisualMode)
        Dim _tickets As New List(Of TicketInformationVisualMode)
        Dim imageDirectory As String
        ' _imageExtension starts as "X" and is then overwritten from the imageToDisplayVisualMode
        ' setting, with "X" passed again as the second argument of GetConfigByKey.
        Dim _imageExtension As String = "X"
        Try

            ' A caller-supplied ImagePath replaces only the directory; the extension still comes
            ' from configuration. Without ImagePath, the directory is read from
            ' app_VehicleImagesPath.
            If Not String.IsNullOrEmpty(ImagePath) Then
                imageDirectory = ImagePath
                Dim _configDal As New SystemHandler.ConfigSystemItemsDAL
                _imageExtension = _configDal.GetConfigByKey("imageToDisplayVisualMode", "X", -1, Nothing, "").ConfigValue
                _configDal = Nothing
            Else
                Dim _configDal As New SystemHandler.ConfigSystemItemsDAL
                imageDirectory = _configDal.GetConfigByKey("app_VehicleImagesPath", "", -1, Nothing, "").ConfigValue
                _imageExtension = _configDal.GetConfigByKey("imageToDisplayVisualMode", "X", -1, Nothing, "").ConfigValue
                _configDal = Nothing
            End If


            Dim dcView As New SqlCommand("val.[RetrieveAllTimeOrCurrentlyParkedVehicles]")
            dcView.CommandType = CommandType.StoredProcedure
            dcView.Parameters.Clear()
            ' @Mode VISUAL is what sets this call apart from the tabular search, which calls the
            ' same procedure without it.
            dcView.Parameters.Add("@Mode", SqlDbType.NVarChar).Value = "VISUAL"
            If Not String.IsNullOrEmpty(TicketNumber) Then dcView.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
            If Not String.IsNullOrEmpty(HotelRoomNumber) Then dcView.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar).Value = HotelRoomNumber
            If Not String.IsNullOrEmpty(License) Then dcView.Parameters.Add("@License", SqlDbType.NVarChar).Value = License
            If Not String.IsNullOrEmpty(ModelDesc) Then dcView.Parameters.Add("@ModelDesc", SqlDbType.NVarChar).Value = ModelDesc
            If Not String.IsNullOrEmpty(MakeDesc) Then dcView.Parameters.Add("@MakeDesc", SqlDbType.NVarChar).Value = MakeDesc
            If Not String.IsNullOrEmpty(ColorDesc) Then dcView.Parameters.Add("@ColorDesc", SqlDbType.NVarChar).Value = ColorDesc
            ' Only -1 is treated as no filter here, so Integer.MinValue would be sent as a real
            ' value.
            If ParkedAreaID <> -1 Then dcView.Parameters.Add("@ParkedAreaID", SqlDbType.Int).Value = ParkedAreaID
            If GuestTypeID <> -1 Then dcView.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = GuestTypeID
            If Not String.IsNullOrEmpty(LastName) Then dcView.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = LastName
            If Not String.IsNullOrEmpty(FirstName) Then dcView.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = FirstName
            dcView.Parameters.Add("@AllTimeOrCurrently", SqlDbType.NVarChar).Value = AllTimeOrCurrently
            If AllTimeOrCurrently.Equals("HISTORY") Then
                dcView.Parameters.Add("@BeginDate", SqlDbType.NVarChar).Value = BeginDate
                dcView.Parameters.Add("@EndDate", SqlDbType.NVarChar).Value = EndDate
            End If
            dcView.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
            If PageSize <> -1 Then dcView.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize
            ' The count is requested on every page, so RecordCount is refreshed on each call
            ' rather than only on page 1.
            dcView.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
            If Not String.IsNullOrEmpty(SortFields) Then dcView.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
            If Not String.IsNullOrEmpty(SortFields) Then dcView.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder
            dcView.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output

            '******************************** Sproc RetrieveAllTimeOrCurrentlyParkedVehicles now has a property ID
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                dcView.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            '********************************

            _tickets = MyBase.GetListFromCommand(Of TicketInformationVisualMode)(dcView)

            ' If GetListFromCommand gives Nothing, the image settings are skipped and Nothing is
            ' returned, while RecordCount is still read below.
            If _tickets IsNot Nothing Then
                Dim colImageConfigs As List(Of BRAMEVEX_Objects.ConfigSystemItem) = GetImageConfig()

                Dim a As Integer
                Dim _imageEntryDriverSideLetter As String
                Dim _imageEntryDriverFrontLetter As String
                Dim _imageEntryPassengerFrontLetter As String
                Dim _imageEntryPassengerSideLetter As String
                Dim _imageEntryPassengerRearLetter As String
                Dim _imageEntryDriverRearLetter As String
                Dim _imageEntryHoodLetter As String
                Dim _imageEntryRoofLetter As String
                Dim _imageExitDriverSideLetter As String
                Dim _imageExitDriverFrontLetter As String
                Dim _imageExitPassengerFrontLetter As String
                Dim _imageExitPassengerSideLetter As String
                Dim _imageExitPassengerRearLetter As String
                Dim _imageExitDriverRearLetter As String
                Dim _imageExitHoodLetter As String
                Dim _imageExitRearLetter As String
                Dim _imageEntryLprLetter As String
                Dim _imageType As String


                ' Each recognised key in the image configuration list is copied into its matching
                ' local. Unrecognised keys are ignored, and a key missing from the list leaves its
                ' variable as Nothing.
                For a = 0 To colImageConfigs.Count - 1
                    Select Case colImageConfigs(a).ConfigKey
                        Case "image_imageType"
                            _imageType = colImageConfigs(a).ConfigValue
                        Case "images_entryLprLetter"
                            _imageEntryLprLetter = colImageConfigs(a).ConfigValue
                        Case "image_entryDriverSideLetter"
                            _imageEntryDriverSideLetter = colImageConfigs(a).ConfigValue
                        Case "image_entryDriverFrontLetter"
                            _imageEntryDriverFrontLetter = colImageConfigs(a).ConfigValue
                        Case "image_entryPassengerFrontLetter"
                            _imageEntryPassengerFrontLetter = colImageConfigs(a).ConfigValue
                        Case "image_entryPassengerSideLetter"
                            _imageEntryPassengerSideLetter = colImageConfigs(a).ConfigValue
                        Case "image_entryPassengerRearLetter"
                            _imageEntryPassengerRearLetter = colImageConfigs(a).ConfigValue
                        Case "image_entryDriverRearLetter"
                            _imageEntryDriverRearLetter = colImageConfigs(a).ConfigValue
                        Case "image_entryHoodLetter"
                            _imageEntryHoodLetter = colImageConfigs(a).ConfigValue
                        Case "image_entryRoofLetter"
                            _imageEntryRoofLetter = colImageConfigs(a).ConfigValue
                        Case "image_exitDriverSideLetter"
                            _imageExitDriverSideLetter = colImageConfigs(a).ConfigValue
                        Case "image_exitDriverFrontLetter"
                            _imageExitDriverFrontLetter = colImageConfigs(a).ConfigValue
                        Case "image_exitPassengerFrontLetter"
                            _imageExitPassengerFrontLetter = colImageConfigs(a).ConfigValue
                        Case "image_exitPassengerSideLetter"
                            _imageExitPassengerSideLetter = colImageConfigs(a).ConfigValue
                        Case "image_exitPassengerRearLetter"
                            _imageExitPassengerRearLetter = colImageConfigs(a).ConfigValue
                        Case "image_exitDriverRearLetter"
                            _imageExitDriverRearLetter = colImageConfigs(a).ConfigValue
                        Case "image_exitHoodLetter"
                            _imageExitHoodLetter = colImageConfigs(a).ConfigValue
                        Case "image_exitRoofLetter"
                            _imageExitRearLetter = colImageConfigs(a).ConfigValue
                    End Select
                Next
                colImageConfigs = Nothing

                Dim _keyLetter As String = String.Empty
                For Each ticket As TicketInformationVisualMode In _tickets
                    ' The arrival date and time become path parts. The yyyyMMdd date names a
                    ' folder, and the 24-hour HHmm time follows the ticket number in the file
                    ' name; for example, 14:07 becomes 1407.
                    Dim arvDate As String = ticket.ArrivalDateTime.ToString("yyyyMMdd")
                    Dim arvTime = ticket.ArrivalDateTime.ToString("HHmm")
                    ' The http test is a case-sensitive substring check anywhere in the directory.
                    ' A local directory gives directory\date\ticket_time<extension>.<type>; for
                    ' example, ticket 1234 at 14:07 with extension X and type jpg ends in
                    ' \1234_1407X.jpg, and the whole path then passes through RemoveDoubleWhack. A
                    ' URL base is joined with no separator before the date, so it needs its own
                    ' trailing slash. If image_imageType was absent from the configuration,
                    ' String.Format renders it as empty and the path ends in a dot.
                    If Not imageDirectory.Contains("http") Then
                        ticket.ImagePath = UtilsHandler.RemoveDoubleWhack(String.Format("{0}\{1}\{2}_{3}{4}.{5}", imageDirectory, arvDate, ticket.TicketNumber, arvTime, _imageExtension, _imageType))
                    Else
                        ticket.ImagePath = String.Format("{0}{1}/{2}_{3}{4}.{5}", imageDirectory, arvDate, ticket.TicketNumber, arvTime, "X", _imageType)
                    End If
                Next

            End If

            ' The output is read after the list is built; a DBNull value leaves RecordCount at the
            ' caller's value.
            If Not IsDBNull(dcView.Parameters("@pRecordCount").Value) Then
                RecordCount = CInt(dcView.Parameters("@pRecordCount").Value)
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, Class:TicketDAL, Namespace:ValetHandler.", "RetrieveAllTimeOrCurrentlyParkedVehiclesVisualMode"), ex)
            _tickets = Nothing
            Throw
        End Try

        Return _tickets

    End Function

    Public Function RetrieveCurrentlyParkedVehiclesOnlyCountByFilter(
                               ByVal TicketNumber As String,
                               ByVal HotelRoomNumber As String,
                               ByVal License As String,
                               ByVal ModelDesc As String,
                               ByVal MakeDesc As String,
                               ByVal ColorDesc As String,
                               ByVal ParkedAreaID As Integer,
                               ByVal GuestTypeID As Integer,
                               ByVal FirstName As String,
                               ByVal LastName As String,
                               ByVal SpaceNumber As String,
                               ByVal VIPNumber As String,
                               ByVal AllTimeOrCurrently As String,
                               ByVal BeginDate As String,
                               ByVal EndDate As String,
                               ByVal PageNumber As Integer,
                               ByVal PageSize As Integer,
                               ByVal SortFields As String,
                               ByVal SortOrder As String,
                               ByRef dt As DataTable,
                               Optional ByVal IncludeRequestedVehicles As Boolean = False,
                               Optional ByVal ArrivalOrRequest As String = "Arrival",
                               Optional ByVal FilterField As String = "",
                               Optional ByVal FilterContains As String = ""
                               ) As Integer
        Dim dsView As DataSet = Nothing
        Dim dcView As SqlCommand = Nothing
        ' _RecordCount starts at 0, so a DBNull output makes the function return 0.
        Dim _RecordCount As Integer = 0
        Try
            dcView = New SqlCommand("val.[RetrieveCurrentlyParkedVehiclesOnlyCountByFilter]")
            dcView.CommandType = CommandType.StoredProcedure
            dcView.Parameters.Clear()

            ''Release DataTable object
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If

            If Not String.IsNullOrEmpty(TicketNumber) Then dcView.Parameters.Add("@TicketNumber", SqlDbType.NVarChar).Value = TicketNumber
            If Not String.IsNullOrEmpty(HotelRoomNumber) Then dcView.Parameters.Add("@HotelRoomNumber", SqlDbType.NVarChar).Value = HotelRoomNumber
            If Not String.IsNullOrEmpty(License) Then dcView.Parameters.Add("@License", SqlDbType.NVarChar).Value = License
            If Not String.IsNullOrEmpty(ModelDesc) Then dcView.Parameters.Add("@ModelDesc", SqlDbType.NVarChar).Value = ModelDesc
            If Not String.IsNullOrEmpty(MakeDesc) Then dcView.Parameters.Add("@MakeDesc", SqlDbType.NVarChar).Value = MakeDesc
            If Not String.IsNullOrEmpty(ColorDesc) Then dcView.Parameters.Add("@ColorDesc", SqlDbType.NVarChar).Value = ColorDesc
            If (ParkedAreaID <> -1) And (ParkedAreaID <> Integer.MinValue) Then dcView.Parameters.Add("@ParkedAreaID", SqlDbType.Int).Value = ParkedAreaID
            If (GuestTypeID <> -1) And (GuestTypeID <> Integer.MinValue) Then dcView.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = GuestTypeID
            If Not String.IsNullOrEmpty(LastName) Then dcView.Parameters.Add("@LastName", SqlDbType.NVarChar).Value = LastName
            If Not String.IsNullOrEmpty(FirstName) Then dcView.Parameters.Add("@FirstName", SqlDbType.NVarChar).Value = FirstName
            If Not String.IsNullOrEmpty(SpaceNumber) Then dcView.Parameters.Add("@SpaceNumber", SqlDbType.NVarChar).Value = SpaceNumber
            If Not String.IsNullOrEmpty(VIPNumber) Then dcView.Parameters.Add("@VIPNumber", SqlDbType.NVarChar).Value = VIPNumber
            dcView.Parameters.Add("@AllTimeOrCurrently", SqlDbType.NVarChar).Value = AllTimeOrCurrently
            If AllTimeOrCurrently.Equals("HISTORY") Then
                dcView.Parameters.Add("@BeginDate", SqlDbType.NVarChar).Value = BeginDate
                dcView.Parameters.Add("@EndDate", SqlDbType.NVarChar).Value = EndDate
                dcView.Parameters.Add("@ArrivalOrRequest", SqlDbType.NVarChar).Value = ArrivalOrRequest
            End If
            dcView.Parameters.Add("@intPageNo", SqlDbType.Int).Value = PageNumber
            If (PageSize <> -1) Then dcView.Parameters.Add("@intPageSize", SqlDbType.Int).Value = PageSize

            ' There is no ReturnRecordCount switch here. Page 1 always requests the count and
            ' every other page sends 0, so the value returned for later pages depends on what the
            ' procedure writes to the output in that case.
            If (PageNumber = 1) Then
                dcView.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 1
            Else
                dcView.Parameters.Add("@blnGetRecordCount", SqlDbType.Bit).Value = 0
            End If
            If Not String.IsNullOrEmpty(SortFields) Then dcView.Parameters.Add("@strSort", SqlDbType.NVarChar).Value = SortFields
            If Not String.IsNullOrEmpty(SortFields) Then dcView.Parameters.Add("@strSortOrder", SqlDbType.NVarChar).Value = SortOrder

            dcView.Parameters.Add("@bIncludeRequestedVehicles", SqlDbType.Bit).Value = IncludeRequestedVehicles
            dcView.Parameters.Add(New SqlParameter("@pRecordCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' FilterField and FilterContains are sent on their own as @Field and @FilterContains,
            ' so supplying only one of them still sends that one.
            If Not String.IsNullOrEmpty(FilterField) Then dcView.Parameters.Add("@Field", SqlDbType.NVarChar).Value = FilterField
            If Not String.IsNullOrEmpty(FilterContains) Then dcView.Parameters.Add("@FilterContains", SqlDbType.NVarChar).Value = FilterContains


            '******************************** PropertyID
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            ' Same rule as the other searches: the reloaded _PropertyID is sent only when it is
            ' above 1.
            If _PropertyID > 1 Then
                dcView.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ' As in the tabular search, dt is replaced by a copy only when the first table has
            ' rows, because dsView is disposed in the Finally block.
            dsView = MyBase.GetDataSetFromCommand(dcView)

            If dsView IsNot Nothing AndAlso dsView.Tables.Count > 0 Then
                If dsView.Tables(0).Rows.Count > 0 Then
                    'Copy table
                    dt = dsView.Tables(0).Copy()
                End If
            End If


            If (dcView.Parameters.Contains("@pRecordCount")) Then
                If Not IsDBNull(dcView.Parameters("@pRecordCount").Value) Then
                    _RecordCount = CType(dcView.Parameters("@pRecordCount").Value, Integer)
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveCurrentlyParkedVehiclesOnlyCountByFilter"), ex)
            Throw
        Finally
            ' Cleanup matches the tabular search: the DataSet and command are disposed and a
            ' garbage collection is forced whether or not the call succeeded.
            If Not dsView Is Nothing Then
                dsView.Dispose()
                dsView = Nothing
            End If

            If Not dcView Is Nothing Then dcView.Dispose()
            dcView = Nothing
            GC.Collect()
        End Try

        ' The count comes only from the output parameter, not from the number of rows placed in
        ' dt.
        Return _RecordCount
    End Function

End Class
End Namespace
