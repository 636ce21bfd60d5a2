' Reads and writes player card entry records through prk stored procedures, on top of
' GenericDALv2, which provides the list, scalar and dataset command helpers plus _PropertyID and
' _log. Two read paths return either a filtered list of entries or a single visit count for one
' card. One write path adds, updates or deletes a record and reports success through a status row
' and output parameters. Each method re-reads PropertyID from configuration and sends it only when
' it is above 1. Failures are logged and rethrown, and commands and datasets are disposed in
' Finally blocks.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ParkingHandler

    Public Class PlayerCardEntryDAL
        Inherits GenericDALv2(Of PlayerCardEntry)

        ''' <summary>
        ''' A PlayerCardEntryID of -1 (the default) leaves out the ID filter, so the call returns
        ''' whatever the procedure yields for the configured property alone.
        ''' </summary>
        Public Function RetrievePlayerCardEntry(Optional ByVal PlayerCardEntryID As Integer = -1) As List(Of PlayerCardEntry)

            Dim oReturnList As New List(Of PlayerCardEntry)
            Dim oCmd As SqlCommand = Nothing

            Try

                oCmd = New SqlCommand("prk.RetrievePlayerCardEntry")
                oCmd.CommandType = CommandType.StoredProcedure

                'Create Parameters if Required   
                If PlayerCardEntryID <> -1 Then oCmd.Parameters.Add(New SqlParameter("@PlayerCardEntryID", SqlDbType.Int)).Value = PlayerCardEntryID

                'add propertyID
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                ' With the default "1" no property parameter is added, and the procedure runs
                ' without a property filter.
                If (_PropertyID) > 1 Then
                    oCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                'Get The List of Objects
                oReturnList = GetListFromCommand(oCmd)

            Catch ex As Exception
                ' The exception is logged and then rethrown, so callers receive the exception, not
                ' a list.
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePlayerCardEntry"), ex)
                oReturnList = Nothing
                Throw
            Finally
                If oCmd IsNot Nothing Then oCmd.Dispose()
                oCmd = Nothing
            End Try

            Return oReturnList

        End Function

        ''' <summary>
        ''' Returns one scalar visit count for one card. PlayerCard and StartOfDay are always sent,
        ''' even when empty. StartOfDay goes as text, defaulting to "12:00 AM", and the procedure
        ''' interprets it.
        ''' </summary>
        Public Function RetrieveNumberOfDailyVisits(ByVal PlayerCard As String, Optional ByVal StartOfDay As String = "12:00 AM") As Integer

            Dim iReturn As Integer = 0
            Dim oCmd As SqlCommand = Nothing

            Try

                oCmd = New SqlCommand("prk.RetrieveNumberOfDailyVisits")
                oCmd.CommandType = CommandType.StoredProcedure

                'Create Parameters if Required   
                oCmd.Parameters.Add(New SqlParameter("@PlayerCard", SqlDbType.NVarChar)).Value = PlayerCard
                oCmd.Parameters.Add(New SqlParameter("@StartOfDay", SqlDbType.NVarChar)).Value = StartOfDay

                'add propertyID
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If (_PropertyID) > 1 Then
                    oCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                'Get The Value
                iReturn = GetValueFromCommand(oCmd)

            Catch ex As Exception
                ' Any failure is rethrown here, so the initial 0 comes back only when
                ' GetValueFromCommand itself yields 0.
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveNumberOfDailyVisits"), ex)
                Throw
            Finally
                If oCmd IsNot Nothing Then oCmd.Dispose()
                oCmd = Nothing
            End Try

            Return iReturn

        End Function

        Public Function AddUpdateOrDeletePlayerCardEntry(ByRef PlayerCardEntry As PlayerCardEntry, ByVal Action As Integer, ByVal UserName As String) As Boolean

            Dim bResult As Boolean
            Dim oCmd As SqlCommand = Nothing
            Dim oDS As DataSet = Nothing
            Dim ErrorNumber As Integer

            Try

                oCmd = New SqlCommand("prk.AddUpdateOrDeletePlayerCardEntry")

                oCmd.CommandType = CommandType.StoredProcedure

                'call store to Add/Update/Delete
                'Create Parameters
                oCmd.Parameters.Add(New SqlParameter("@PlayerCardEntryID", SqlDbType.Int)).Value = PlayerCardEntry.PlayerCardEntryID

                ' Deletes send just the ID and the shared trailing parameters. Field values and
                ' PropertyID are only sent for insert and update.
                If Action <> ActionType.Delete Then
                    ' EntryEmployeeID, PlayerCard, GuestName, EntryType, Direction and LocationID
                    ' are always bound as they are, so an empty or zero value reaches the
                    ' procedure unchanged.
                    oCmd.Parameters.Add(New SqlParameter("@EntryEmployeeID", SqlDbType.Int)).Value = PlayerCardEntry.EntryEmployeeID
                    oCmd.Parameters.Add(New SqlParameter("@PlayerCard", SqlDbType.NVarChar)).Value = PlayerCardEntry.PlayerCard
                    ' The optional IDs are sent only when positive, so 0 or a negative value
                    ' leaves the parameter out. Example: RateID 3 with DiscountID 0 sends
                    ' @RateID=3 and no @DiscountID.
                    If PlayerCardEntry.RateID > 0 Then oCmd.Parameters.Add(New SqlParameter("@RateID", SqlDbType.Int)).Value = PlayerCardEntry.RateID
                    If PlayerCardEntry.DiscountID > 0 Then oCmd.Parameters.Add(New SqlParameter("@DiscountID", SqlDbType.Int)).Value = PlayerCardEntry.DiscountID
                    If PlayerCardEntry.ParkingTransID > 0 Then oCmd.Parameters.Add(New SqlParameter("@ParkingTransID", SqlDbType.Int)).Value = PlayerCardEntry.ParkingTransID
                    oCmd.Parameters.Add(New SqlParameter("@GuestName", SqlDbType.NVarChar)).Value = PlayerCardEntry.GuestName
                    ' The entry time is passed through DBHelper.CheckSqlDateTime, and the
                    ' parameter holds whatever that helper returns.
                    oCmd.Parameters.Add(New SqlParameter("@EntryDateTime", SqlDbType.DateTime)).Value = DBHelper.CheckSqlDateTime(PlayerCardEntry.EntryDateTime)
                    oCmd.Parameters.Add(New SqlParameter("@EntryType", SqlDbType.NVarChar)).Value = PlayerCardEntry.EntryType
                    oCmd.Parameters.Add(New SqlParameter("@Direction", SqlDbType.NVarChar)).Value = PlayerCardEntry.Direction
                    oCmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = PlayerCardEntry.LocationID

                    'add propertyID
                    _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                    If (_PropertyID) > 1 Then
                        oCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    End If

                End If

                oCmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                oCmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                oCmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                oCmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                oDS = GetDataSetFromCommand(oCmd)
                If oDS IsNot Nothing Then
                    If oDS.Tables.Count > 0 Then
                        If oDS.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first table holds the status. ErrorNumber 0
                            ' means success, and the other Error* columns are filled on failure
                            ' and written to the log.
                            ErrorNumber = oDS.Tables(0).Rows(0).Item("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If oCmd.Parameters.Contains("@RowCount") Then
                                    If oCmd.Parameters("@RowCount").Value > 0 Then
                                        bResult = True
                                        ' Example: an insert with PlayerCardEntryID 0, where the
                                        ' procedure returns @RowCount 1 and @Identity 812, leaves
                                        ' the caller's object with PlayerCardEntryID 812 and
                                        ' returns True.
                                        If Action = ActionType.Insert Then
                                            If oCmd.Parameters.Contains("@Identity") Then
                                                PlayerCardEntry.PlayerCardEntryID = oCmd.Parameters("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        bResult = False
                                        ' Zero rows affected with no error, such as an update to a
                                        ' missing ID, returns False with only a warning.
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                bResult = False
                                _log.Error(String.Format("An error ocurred on method {0}, PlayerCardEntryDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeletePlayerCardEntry",
                                      oDS.Tables(0).Rows(0).Item("ErrorNumber"), oDS.Tables(0).Rows(0).Item("ErrorSeverity"), oDS.Tables(0).Rows(0).Item("ErrorState"),
                                      oDS.Tables(0).Rows(0).Item("ErrorProcedure"), oDS.Tables(0).Rows(0).Item("ErrorLine"), oDS.Tables(0).Rows(0).Item("ErrorMessage")))
                            End If
                        Else
                            bResult = False
                            _log.Error(String.Format("An error ocurred on method {0}, PlayerCardEntryDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeletePlayerCardEntry"))
                        End If
                    Else
                        bResult = False
                        _log.Error(String.Format("An error ocurred on method {0}, PlayerCardEntryDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeletePlayerCardEntry"))
                    End If
                Else
                    bResult = False
                    _log.Error(String.Format("An error ocurred on method {0}, PlayerCardEntryDAL. DS variable is nothing", "AddUpdateOrDeletePlayerCardEntry"))
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, PlayerCardEntryDAL.", "AddUpdateOrDeletePlayerCardEntry"), ex)
                bResult = False
                Throw
            Finally
                ' This runs on success and on rethrown exceptions alike, releasing both the
                ' command and the dataset.
                If oCmd IsNot Nothing Then oCmd.Dispose()
                oCmd = Nothing
                If oDS IsNot Nothing Then
                    oDS.Dispose()
                    oDS = Nothing
                End If
            End Try

            Return bResult

        End Function

    End Class

End Namespace
