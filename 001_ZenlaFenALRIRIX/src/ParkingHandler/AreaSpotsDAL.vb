' Reads and writes parking area spots through stored procedures in the prk schema, with one class
' for spot records and one for spot-distance results. Each method builds a SqlCommand, adds only
' the parameters that carry a value, and hands it to the GenericDALv2 base, which returns a list,
' a data set or a single value. The three retrieve methods, IsValidSpot and the non-delete path of
' AddUpdateOrDeleteAreaSpot add @PropertyID from configuration when that value is above 1. The two
' write methods judge success from an ErrorNumber row in the first result table plus the @RowCount
' output parameter, and every method logs and rethrows exceptions.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
    ''' <summary>
    ''' Data access for AreaSpot records; each method builds a stored-procedure command without a
    ''' connection and leaves execution and row mapping to the GenericDALv2 base.
    ''' </summary>
    Public Class AreaSpotsDAL
        Inherits GenericDALv2(Of AreaSpot)


        Public Function RetrieveAreaSpots(Optional ByVal AreaSpotID As Integer = -1) As List(Of AreaSpot)
            Using Command As New SqlCommand("prk.RetrieveAreaSpots")
                Try
                    Command.CommandType = CommandType.StoredProcedure

                    'if parameter is sent, set the filter
                    If AreaSpotID <> -1 Then Command.Parameters.Add(New SqlParameter("@AreaSpotID", SqlDbType.Int)).Value = AreaSpotID

                    'Added 05-18-2021 Added PropertyID
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    ' The configured value is read as a string with a default of "1" and compared
                    ' numerically here, so @PropertyID is sent only for property IDs above 1; with
                    ' the default nothing is added.
                    If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                    ' The base runs the command and maps each row to an AreaSpot; any exception
                    ' from it reaches the Catch below, is logged and is rethrown to the caller.
                    Return MyBase.GetListFromCommand(Command)
                Catch ex As Exception
                    _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveAreaSpots"), ex)
                    RetrieveAreaSpots = Nothing
                    Throw
                End Try
            End Using
        End Function

        Public Function RetrieveAreaSpotsByAreaId(Optional ByVal AreaID As Integer = -1) As List(Of AreaSpot)
            Using Command As New SqlCommand("prk.RetrieveAreaSpotsByAreadId")
                Try
                    Command.CommandType = CommandType.StoredProcedure

                    'if parameter is sent, set the filter
                    If AreaID <> -1 Then Command.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaID

                    'Added 05-18-2021 Added PropertyID
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                    Return MyBase.GetListFromCommand(Command)
                Catch ex As Exception
                    _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveAreaSpots"), ex)
                    RetrieveAreaSpotsByAreaId = Nothing
                    Throw
                End Try
            End Using
        End Function
        Public Function RetrieveAreaSpotsByAreaIDAndSpotNumber(Optional ByVal AreaID As Integer = -1, Optional ByVal SpotNumber As String = "") As List(Of AreaSpot)
            Using Command As New SqlCommand("prk.RetrieveAreaSpots")
                Try
                    Command.CommandType = CommandType.StoredProcedure

                    'if parameter is sent, set the filter
                    If AreaID <> -1 Then Command.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaID
                    Command.Parameters.Add(New SqlParameter("@SpotNumber", SqlDbType.NVarChar)).Value = SpotNumber

                    'Added 05-18-2021 Added PropertyID
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    Return MyBase.GetListFromCommand(Command)
                Catch ex As Exception
                    _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveAreaSpotsByAreaIDAndSpotNumber"), ex)
                    RetrieveAreaSpotsByAreaIDAndSpotNumber = Nothing
                    Throw
                End Try
            End Using
        End Function

        Public Function AddUpdateOrDeleteAreaSpot(ByRef AreaSpot As AreaSpot, ByVal Action As Integer, ByVal UserName As String) As Boolean
            Dim ErrorNumber As Integer
            Using Command As New SqlCommand("prk.AddUpdateOrDeleteAreasSpot")
                Dim DS As DataSet = Nothing
                Try
                    Command.CommandType = CommandType.StoredProcedure
                    ' @AreaSpotID goes on every call, and for action 3 it is the only spot field
                    ' passed.
                    Command.Parameters.Add(New SqlParameter("@AreaSpotID", SqlDbType.Int)).Value = AreaSpot.AreaSpotID

                    'Don't add all those parameters for deletion, because only the Area.ID needs to be sent
                    If Action <> 3 Then
                        ' Each property is added only when its string form is not null or empty,
                        ' so a blank property is left out of the call rather than sent as an empty
                        ' value.
                        If Not String.IsNullOrEmpty(AreaSpot.AreaID) Then Command.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaSpot.AreaID
                        If Not String.IsNullOrEmpty(AreaSpot.SpotNumber) Then Command.Parameters.Add(New SqlParameter("@SpotNumber", SqlDbType.NVarChar)).Value = AreaSpot.SpotNumber
                        If Not String.IsNullOrEmpty(AreaSpot.Status) Then Command.Parameters.Add(New SqlParameter("@Status", SqlDbType.Int)).Value = AreaSpot.Status
                        If Not String.IsNullOrEmpty(AreaSpot.Notes) Then Command.Parameters.Add(New SqlParameter("@Notes", SqlDbType.NVarChar)).Value = AreaSpot.Notes
                        If Not String.IsNullOrEmpty(AreaSpot.Top) Then Command.Parameters.Add(New SqlParameter("@Top", SqlDbType.NVarChar)).Value = AreaSpot.Top
                        If Not String.IsNullOrEmpty(AreaSpot.Left) Then Command.Parameters.Add(New SqlParameter("@Left", SqlDbType.Int)).Value = AreaSpot.Left
                        If Not String.IsNullOrEmpty(AreaSpot.MaxHeight) Then Command.Parameters.Add(New SqlParameter("@MaxHeight", SqlDbType.Int)).Value = AreaSpot.MaxHeight
                        If Not String.IsNullOrEmpty(AreaSpot.MaxLength) Then Command.Parameters.Add(New SqlParameter("@MaxLength", SqlDbType.Int)).Value = AreaSpot.MaxLength
                        If Not String.IsNullOrEmpty(AreaSpot.Proximity) Then Command.Parameters.Add(New SqlParameter("@Proximity", SqlDbType.Int)).Value = AreaSpot.Proximity
                        If Not String.IsNullOrEmpty(AreaSpot.BlockedBy) Then Command.Parameters.Add(New SqlParameter("@BlockedBy", SqlDbType.NVarChar)).Value = AreaSpot.BlockedBy
                        'Added 05-18-2021 Added PropertyID
                        _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                        ' This block is skipped for action 3, so a delete never carries
                        ' @PropertyID.
                        If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                    End If

                    ' @Action, @UserName and the two output parameters go on every call; @RowCount
                    ' and @Identity are filled by the procedure and read back from the command
                    ' after execution.
                    Command.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                    Command.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                    Command.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                    Command.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                    ' The first table is expected to hold a status row with ErrorNumber and, when
                    ' that is nonzero, ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine and
                    ' ErrorMessage columns.
                    DS = MyBase.GetDataSetFromCommand(Command)

                    ' A null data set, no tables, or no rows each return False with an error log,
                    ' because without the status row success cannot be judged.
                    If DS IsNot Nothing Then
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")

                                'Added line 10-06-2011
                                If ErrorNumber = 0 Then
                                    'Added if statement 11-28-2011
                                    If Command.Parameters.Contains("@RowCount") Then
                                        ' Example: @RowCount 1 returns True; 0 means the procedure
                                        ' reported no error but affected no row, and returns False
                                        ' with a warning instead of an error.
                                        If CInt(Command.Parameters.Item("@RowCount").Value) > 0 Then
                                            AddUpdateOrDeleteAreaSpot = True
                                            ' Example: Action 1 with @Identity returned as 57 sets
                                            ' AreaSpot.AreaSpotID to 57, so the caller's object
                                            ' carries the new ID; other actions leave the ID as it
                                            ' was.
                                            If Action = 1 Then
                                                If Command.Parameters.Contains("@Identity") Then
                                                    AreaSpot.AreaSpotID = Command.Parameters.Item("@Identity").Value
                                                End If
                                            End If
                                        Else
                                            'Added return inside else 11-28-2011
                                            AddUpdateOrDeleteAreaSpot = False
                                            _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeleteAreaSpot = False
                                    ' A nonzero ErrorNumber is logged with every error column of
                                    ' the status row and returns False without throwing.
                                    _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteTax", CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")), CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(DS.Tables(0).Rows(0).Item("ErrorState")), CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(DS.Tables(0).Rows(0).Item("ErrorLine")), CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                                End If
                            Else
                                AddUpdateOrDeleteAreaSpot = False
                                'Added 11-28-2011
                                _log.Error(String.Format("An error ocurred on method {0}, AreaSpotsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteAreaSpot"))
                            End If
                        Else
                            AddUpdateOrDeleteAreaSpot = False
                            'Added 11-28-2011
                            _log.Error(String.Format("An error ocurred on method {0}, AreaSpotsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteAreaSpot"))
                        End If
                    Else
                        AddUpdateOrDeleteAreaSpot = False
                        'Added 11-28-2011
                        _log.Error(String.Format("An error ocurred on method {0}, AreaSpotsDAL. DS variable is nothing", "AddUpdateOrDeleteAreaSpot"))
                    End If
                Catch ex As Exception
                    _log.Error(String.Format("An error ocurred on method {0}, AreaSpotsDAL.", "AddUpdateOrDeleteAreaSpot"), ex)
                    AddUpdateOrDeleteAreaSpot = False
                    Throw
                Finally
                    ' Runs after both the normal and the exception path, so the data set is
                    ' released before any exception leaves the method.
                    If DS IsNot Nothing Then DS.Dispose()
                End Try
            End Using
        End Function

        Public Function UpdateAreaSpotStatusBySpotNumber(ByVal Status As Integer, ByVal SpotNumber As String, ByVal AreaID As Integer, ByVal UserName As String) As Boolean
            Dim ErrorNumber As Integer
            Using Command As New SqlCommand("prk.UpdateAreasSpotStatusBySpotNumber")
                Dim DS As DataSet = Nothing
                Try
                    Command.CommandType = CommandType.StoredProcedure

                    Command.Parameters.Add(New SqlParameter("@Status", SqlDbType.Int)).Value = Status
                    Command.Parameters.Add(New SqlParameter("@SpotNumber", SqlDbType.NVarChar)).Value = SpotNumber
                    Command.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.NVarChar)).Value = AreaID
                    Command.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                    Command.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                    DS = MyBase.GetDataSetFromCommand(Command)

                    ' Same status-row checks as in AddUpdateOrDeleteAreaSpot, with no identity
                    ' read back afterwards.
                    If DS IsNot Nothing Then
                        If DS.Tables.Count > 0 Then
                            If DS.Tables(0).Rows.Count > 0 Then
                                ErrorNumber = DS.Tables(0).Rows(0).Item("ErrorNumber")

                                'Added line 10-06-2011
                                If ErrorNumber = 0 Then
                                    'Added if statement 11-28-2011
                                    If Command.Parameters.Contains("@RowCount") Then
                                        If CInt(Command.Parameters.Item("@RowCount").Value) > 0 Then
                                            UpdateAreaSpotStatusBySpotNumber = True
                                        Else
                                            'Added return inside else 11-28-2011
                                            UpdateAreaSpotStatusBySpotNumber = False
                                            _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        End If
                                    End If
                                Else
                                    UpdateAreaSpotStatusBySpotNumber = False
                                    _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "UpdateAreasSpotStatusBySpotNumber", CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")), CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(DS.Tables(0).Rows(0).Item("ErrorState")), CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(DS.Tables(0).Rows(0).Item("ErrorLine")), CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                                End If
                            Else
                                UpdateAreaSpotStatusBySpotNumber = False
                                'Added 11-28-2011
                                _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "UpdateAreasSpotStatusBySpotNumber"))
                            End If
                        Else
                            UpdateAreaSpotStatusBySpotNumber = False
                            'Added 11-28-2011
                            _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables = 0, expecting > 0 ", "UpdateAreasSpotStatusBySpotNumber"))
                        End If
                    Else
                        UpdateAreaSpotStatusBySpotNumber = False
                        'Added 11-28-2011
                        _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS variable is nothing", "UpdateAreasSpotStatusBySpotNumber"))
                    End If
                Catch ex As Exception
                    _log.Error(String.Format("An error ocurred on method {0}, AreasDAL.", "UpdateAreasSpotStatusBySpotNumber"), ex)
                    UpdateAreaSpotStatusBySpotNumber = False
                    Throw
                Finally
                    If DS IsNot Nothing Then DS.Dispose()
                End Try
            End Using
        End Function
        ''' <summary>
        ''' Checks a spot number through prk.IsValidSpot; the single value from GetValueFromCommand
        ''' is converted implicitly to Boolean on return, so a scalar of 1 gives True and 0 gives
        ''' False.
        ''' </summary>
        Public Function IsValidSpot(ByVal SpotNumber As String) As Boolean
            Using Command As New SqlCommand("prk.IsValidSpot")
                Try
                    Command.CommandType = CommandType.StoredProcedure
                    Command.Parameters.Add(New SqlParameter("@Spot", SqlDbType.NVarChar)).Value = SpotNumber
                    'Added 05-18-2021 Added PropertyID
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    Return MyBase.GetValueFromCommand(Command)
                Catch ex As Exception
                    _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "GetClosestSpots"), ex)
                    IsValidSpot = False
                    Throw
                End Try
            End Using
        End Function
    End Class
    ''' <summary>
    ''' Separate class because the closest-spots procedure returns AreaSpotDistance rows, which the
    ''' base maps through its own type argument.
    ''' </summary>
    Public Class AreaSpotsDistanceDAL
        Inherits GenericDALv2(Of AreaSpotDistance)
        Public Function GetClosestSpots(ByVal AreaID As Integer, ByVal SpotNumber As String, ByVal Height As Integer, ByVal Length As Integer) As List(Of AreaSpotDistance)
            Dim mylist As New List(Of AreaSpotDistance)
            Using Command As New SqlCommand("prk.GetClosestSpots")
                Try
                    Command.CommandType = CommandType.StoredProcedure
                    Command.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaID
                    Command.Parameters.Add(New SqlParameter("@Spot", SqlDbType.NVarChar)).Value = SpotNumber
                    Command.Parameters.Add(New SqlParameter("@Height", SqlDbType.Int)).Value = Height
                    Command.Parameters.Add(New SqlParameter("@Length", SqlDbType.Int)).Value = Length

                    mylist = MyBase.GetListFromCommand(Command)
                Catch ex As Exception
                    _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "GetClosestSpots"), ex)
                    mylist = Nothing
                    Throw
                End Try
            End Using
            Return mylist
        End Function
    End Class

End Namespace
