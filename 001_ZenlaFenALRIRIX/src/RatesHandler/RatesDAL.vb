' Moves rate configuration between application objects and SQL Server stored procedures, with each
' public method wrapping one procedure call. Readers build a stored-procedure SqlCommand and add
' filter parameters only for values the caller actually supplied. They run it through
' GetDataSetFromCommand, GetListFromCommand or GetItemFromCommand and map the returned tables onto
' Rate, RateSchedule, RateScheduleTimeframe, SwitchRate, AriaDisplayRate or HotelGroup objects.
' Writers share one protocol: an Action code, @RowCount and @Identity output parameters, and a
' first result row whose ErrorNumber column decides the outcome. Most methods reload _PropertyID
' from configuration right before use, so no method depends on another having run first.
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports CommonUtilities

Namespace RatesHandler
''' <summary>
''' Typed to Rate through GenericDALv2, yet its methods pass their own type arguments to the command
''' helpers and return several entity types. _PropertyID is instance state that is overwritten from
''' configuration immediately before each test, so between calls it just holds whatever the last
''' method loaded.
''' </summary>
Public Class RatesDAL
    Inherits CommonUtilities.GenericDALv2(Of Rate)
#Region "  Declarations  "

#End Region

#Region " Retrieve "
    ''' <summary>
    ''' Works in two modes chosen by RateID. Left at Integer.MinValue, it returns every rate
    ''' matching EventType as flat rows. Given an ID, it returns a list of zero or one Rate, with
    ''' its taxes, schedules, timeframes and display rate filled from the extra result tables. If no
    ''' dataset or table comes back in list mode, rateList is never assigned and Nothing is
    ''' returned.
    ''' </summary>
    Public Function RetrieveRates(Optional RateID As Integer = Integer.MinValue, Optional ConnectionString As String = "", Optional EventType As String = "NORMAL", Optional conn As SqlConnection = Nothing) As List(Of Rate)
        Dim rateList As List(Of Rate)
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("prk.RetrieveRates")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()

            ' Integer.MinValue is the "no ID given" sentinel, so a caller cannot ask for a rate
            ' whose real ID is that value.
            If RateID.Equals(Integer.MinValue) Then
                ' @EventType is sent only in list mode and defaults to "NORMAL", so callers
                ' wanting other rates must pass the value explicitly.
                cmd.Parameters.Add(New SqlParameter("@EventType", SqlDbType.NVarChar)).Value = EventType
                ' Reloaded on every call from the configuration key PropertyID, with "1" as the
                ' second argument to GetConfigValue.
                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                ' A value of 1 or less sends no @PropertyID at all, leaving the procedure to run
                ' without that filter argument.
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                ' In list mode a supplied connection wins over ConnectionString; only when conn is
                ' Nothing is a new connection built from the string.
                If conn Is Nothing Then
                    conn = New SqlConnection(ConnectionString)
                End If
                cmd.Connection = conn
                ' Only the first table is used here, so child collections such as Taxes are not
                ' filled for rates returned in list mode.
                ds = Me.GetDataSetFromCommand(cmd)
                If Not (ds Is Nothing) Then
                    If ds.Tables.Count > 0 Then
                        rateList = ConnectionHelper.ConvertToList(Of Rate)(ds.Tables.Item(0))
                    End If
                End If
            Else
                ' Single-rate mode starts from an empty list, so a missing rate yields an empty
                ' list rather than Nothing unless the call throws.
                rateList = New List(Of Rate)
                Dim rate As New Rate
                ' This branch sends only @RateID; neither @EventType nor @PropertyID is added, so
                ' the lookup is by ID alone.
                cmd.Parameters.Add(New SqlParameter("@RateID", SqlDbType.Int)).Value = RateID
                ' Here a non-empty ConnectionString takes precedence over conn, which is the
                ' opposite order from the list branch above.
                If (Not String.IsNullOrEmpty(ConnectionString)) Then
                    ds = Me.GetDataSetFromCommand(cmd, ConnectionString)
                Else
                    If conn IsNot Nothing Then
                        cmd.Connection = conn
                    End If
                    ds = Me.GetDataSetFromCommand(cmd)
                End If

                ' Tables are positional: 0 is the rate row, 1 taxes, 2 schedules, 3 timeframes and
                ' 4 the display rate. Fewer tables simply leave the later properties as the Rate
                ' object's defaults.
                If Not (ds Is Nothing) AndAlso ds.Tables.Count > 0 Then
                    If ds.Tables.Item(0).Rows.Count > 0 Then
                        Dim tempList As List(Of Rate) = ConnectionHelper.ConvertToList(Of Rate)(ds.Tables.Item(0))
                        ' Only the first row is kept. If the procedure returned two rows for one
                        ' ID, the second would be dropped silently.
                        rate = tempList.Item(0)
                        ' Each Count check guards the next index. For example, with three tables,
                        ' Taxes and RateSchedules are filled and RateScheduleTimeframes is left
                        ' untouched.
                        If ds.Tables.Count > 1 Then
                            rate.Taxes = ConnectionHelper.ConvertToList(Of Tax)(ds.Tables.Item(1))
                        End If
                        If ds.Tables.Count > 2 Then
                            rate.RateSchedules = ConnectionHelper.ConvertToList(Of RateSchedule)(ds.Tables.Item(2))
                        End If
                        If ds.Tables.Count > 3 Then
                            rate.RateScheduleTimeframes = ConnectionHelper.ConvertToList(Of RateScheduleTimeframe)(ds.Tables.Item(3))
                        End If
                        ' When a fifth table exists, AriaDisplayRate is never left Nothing. An
                        ' empty table produces a blank AriaDisplayRate, so later code such as
                        ' CreateAriaDisplayRate still sends one row for the rate.
                        If ds.Tables.Count > 4 Then
                            Dim tempList2 As List(Of AriaDisplayRate) = ConnectionHelper.ConvertToList(Of AriaDisplayRate)(ds.Tables.Item(4))
                            If tempList2 IsNot Nothing AndAlso tempList2.Count > 0 Then
                                rate.AriaDisplayRate = tempList2.Item(0)
                            Else
                                rate.AriaDisplayRate = New AriaDisplayRate
                            End If
                        End If
                        ' For RateID 12 returning five tables with one rate row, three tax rows
                        ' and an empty fifth table, the list holds one Rate with three Taxes and a
                        ' blank AriaDisplayRate.
                        rateList.Add(rate)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors are logged with the method name and then rethrown unchanged, so callers still
            ' receive the original exception and stack.
            _log.Error(String.Format("An error ocurred on method {0}, RatesHandler.", "RetrieveRates"), ex)
            rateList = Nothing
            Throw
        Finally
            ' The Finally disposes only cmd and ds; a connection passed in by the caller is left
            ' to the caller.
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
            If Not (ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return rateList
    End Function

    ''' <summary>
    ''' Returns all schedules when RateScheduleID is Integer.MinValue, or only those matching the
    ''' given ID, as mapped by GetListFromCommand.
    ''' </summary>
    Public Function RetrieveRateSchedules(Optional RateScheduleID As Integer = Integer.MinValue, Optional ConnectionString As String = "", Optional conn As SqlConnection = Nothing) As List(Of RateSchedule)
        Dim rateScheduleList As List(Of RateSchedule)
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("prk.RetrieveRateSchedules")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()

            ' The ID filter is optional, but the property filter below is applied in both cases
            ' whenever _PropertyID exceeds 1.
            If Not (RateScheduleID.Equals(Integer.MinValue)) Then
                cmd.Parameters.Add(New SqlParameter("@RateScheduleID", SqlDbType.Int)).Value = RateScheduleID
            End If
            _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ' A non-empty ConnectionString is handed to the helper. Otherwise the caller's
            ' connection, if any, is attached to cmd, and the helper's own behaviour applies when
            ' neither is given.
            If (Not String.IsNullOrEmpty(ConnectionString)) Then
                rateScheduleList = Me.GetListFromCommand(Of RateSchedule)(cmd, ConnectionString)
            Else
                If conn IsNot Nothing Then
                    cmd.Connection = conn
                End If
                rateScheduleList = Me.GetListFromCommand(Of RateSchedule)(cmd)
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, RatesHandler.", "RetrieveRateSchedule"), ex)
            rateScheduleList = Nothing
            Throw
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
        End Try
        Return rateScheduleList
    End Function

    ''' <summary>
    ''' Mirrors RetrieveRateSchedules but returns timeframes; the optional RateScheduleID narrows
    ''' the result to the timeframes of one schedule.
    ''' </summary>
    Public Function RetrieveRateScheduleTimeframes(Optional RateScheduleID As Integer = Integer.MinValue, Optional ConnectionString As String = "", Optional conn As SqlConnection = Nothing) As List(Of RateScheduleTimeframe)
        Dim rateScheduleTimeframeList As List(Of RateScheduleTimeframe)
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("prk.RetrieveRateScheduleTimeframes")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()

            ' With the sentinel left in place, no @RateScheduleID is sent and all timeframes for
            ' the property come back.
            If Not (RateScheduleID.Equals(Integer.MinValue)) Then
                cmd.Parameters.Add(New SqlParameter("@RateScheduleID", SqlDbType.Int)).Value = RateScheduleID
            End If
            _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            If (Not String.IsNullOrEmpty(ConnectionString)) Then
                rateScheduleTimeframeList = Me.GetListFromCommand(Of RateScheduleTimeframe)(cmd, ConnectionString)
            Else
                If conn IsNot Nothing Then
                    cmd.Connection = conn
                End If
                rateScheduleTimeframeList = Me.GetListFromCommand(Of RateScheduleTimeframe)(cmd)
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, RatesHandler.", "RetrieveRateScheduleTimeframes"), ex)
            rateScheduleTimeframeList = Nothing
            Throw
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
        End Try
        Return rateScheduleTimeframeList
    End Function

    Public Function RetrieveSwitchRates(Optional RateID As Integer = Integer.MinValue) As List(Of SwitchRate)
        Dim rateList As List(Of SwitchRate)
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("prk.RetrieveSwitchRates")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()

            If Not (RateID.Equals(Integer.MinValue)) Then
                cmd.Parameters.Add(New SqlParameter("@RateID", SqlDbType.Int)).Value = RateID
            End If
            ' This first result is replaced below whenever the dataset call returns at least one
            ' table; otherwise it is the value returned.
            rateList = Me.GetListFromCommand(Of SwitchRate)(cmd)

            ds = Me.GetDataSetFromCommand(cmd)
            If Not (ds Is Nothing) Then
                If ds.Tables.Count > 0 Then
                    rateList = ConnectionHelper.ConvertToList(Of SwitchRate)(ds.Tables.Item(0))
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, RatesHandler.", "RetrieveSwitchRates"), ex)
            rateList = Nothing
            Throw
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
            If Not (ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return rateList
    End Function

    ''' <summary>
    ''' Returns display-rate rows, optionally filtered by ID, and filtered by property when
    ''' _PropertyID exceeds 1.
    ''' </summary>
    Public Function RetrieveAriaDisplayRates(Optional AriaDisplayRateID As Integer = Integer.MinValue, Optional ConnectionString As String = "") As List(Of AriaDisplayRate)
        Dim rateList As List(Of AriaDisplayRate)
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("prk.RetrieveAriaDisplayRate")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            If Not (AriaDisplayRateID.Equals(Integer.MinValue)) Then
                cmd.Parameters.Add(New SqlParameter("@AriaDisplayRateID", SqlDbType.Int)).Value = AriaDisplayRateID
            End If
            _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ' ConnectionString is always passed to the two-argument helper, even when the caller
            ' left it as the empty default.
            rateList = Me.GetListFromCommand(Of AriaDisplayRate)(cmd, ConnectionString)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, RatesHandler.", "RetrieveAriaDisplayRates"), ex)
            rateList = Nothing
            Throw
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
        End Try
        Return rateList
    End Function
#End Region

#Region "  AddUpdateOrDelete  "
    Public Function AddUpdateOrDeleteRates(ByRef rate As Rate, Action As Integer, UserName As String, ByRef ErrorID As Integer) As Boolean
        Dim success As Boolean
        Dim errNumber As Integer
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("prk.AddUpdateOrDeleteRates")
            cmd.CommandType = CommandType.StoredProcedure

            ' The key and description go out for every Action, including 3, which sends nothing
            ' else about the rate.
            cmd.Parameters.Add(New SqlParameter("@RateID", SqlDbType.Int)).Value = rate.RateID
            cmd.Parameters.Add(New SqlParameter("@RateDesc", SqlDbType.NVarChar)).Value = rate.RateDesc
            ' For Action 3 the whole block is skipped, so only @RateID, @RateDesc, @Action, the
            ' outputs, @UserName and possibly @PropertyID reach the procedure.
            If Not (Action = 3) Then
                ' Null or empty Notes are omitted rather than sent as an empty string, so the
                ' procedure sees no @Notes argument at all.
                If Not String.IsNullOrEmpty(rate.Notes) Then
                    cmd.Parameters.Add(New SqlParameter("@Notes", SqlDbType.NVarChar)).Value = rate.Notes
                End If
                cmd.Parameters.Add(New SqlParameter("@IsEnabled", SqlDbType.Bit)).Value = rate.IsEnabled
                cmd.Parameters.Add(New SqlParameter("@IsManuallySelectable", SqlDbType.Bit)).Value = rate.IsManuallySelectable
                ' Each weekday schedule ID is optional; Integer.MinValue marks "not set". For
                ' example, a rate with only MondayRateScheduleID = 4 sends just
                ' @MondayRateScheduleID.
                If Not (rate.SundayRateScheduleID.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@SundayRateScheduleID", SqlDbType.Int)).Value = rate.SundayRateScheduleID
                End If
                If Not (rate.MondayRateScheduleID.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@MondayRateScheduleID", SqlDbType.Int)).Value = rate.MondayRateScheduleID
                End If
                If Not (rate.TuesdayRateScheduleID.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@TuesdayRateScheduleID", SqlDbType.Int)).Value = rate.TuesdayRateScheduleID
                End If
                If Not (rate.WednesdayRateScheduleID.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@WednesdayRateScheduleID", SqlDbType.Int)).Value = rate.WednesdayRateScheduleID
                End If
                If Not (rate.ThursdayRateScheduleID.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@ThursdayRateScheduleID", SqlDbType.Int)).Value = rate.ThursdayRateScheduleID
                End If
                If Not (rate.FridayRateScheduleID.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@FridayRateScheduleID", SqlDbType.Int)).Value = rate.FridayRateScheduleID
                End If
                If Not (rate.SaturdayRateScheduleID.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@SaturdayRateScheduleID", SqlDbType.Int)).Value = rate.SaturdayRateScheduleID
                End If
                cmd.Parameters.Add(New SqlParameter("@IsRestrictFrontPrinting", SqlDbType.Bit)).Value = rate.IsRestrictFrontPrinting
                ' Byte-typed settings treat 0 as "not set". RequestPriority 0 sends nothing, while
                ' RequestPriority 5 sends 5 as a TinyInt.
                If Not rate.RequestPriority.Equals(CByte(0)) Then
                    cmd.Parameters.Add(New SqlParameter("@RequestPriority", SqlDbType.TinyInt)).Value = rate.RequestPriority
                End If
                If Not rate.PromoteAfterMinutes.Equals(CByte(0)) Then
                    cmd.Parameters.Add(New SqlParameter("@PromoteAfterMinutes", SqlDbType.TinyInt)).Value = rate.PromoteAfterMinutes
                End If
                ' DefaultDiscountID uses the Integer.MinValue sentinel like the schedule IDs, not
                ' the zero test used for the byte fields.
                If Not rate.DefaultDiscountID.Equals(Integer.MinValue) Then
                    cmd.Parameters.Add(New SqlParameter("@DefaultDiscountID", SqlDbType.Int)).Value = rate.DefaultDiscountID
                End If
                cmd.Parameters.Add(New SqlParameter("@IsAllowAutoChangeRate", SqlDbType.Bit)).Value = rate.IsAllowAutoChangeRate
                cmd.Parameters.Add(New SqlParameter("@IsAllowFreeDays", SqlDbType.Bit)).Value = rate.IsAllowFreeDays
                If Not rate.AddFreeDays.Equals(CByte(0)) Then
                    cmd.Parameters.Add(New SqlParameter("@AddFreeDays", SqlDbType.TinyInt)).Value = rate.AddFreeDays
                End If
                If Not rate.EveryDays.Equals(CByte(0)) Then
                    cmd.Parameters.Add(New SqlParameter("@EveryDays", SqlDbType.TinyInt)).Value = rate.EveryDays
                End If
                cmd.Parameters.Add(New SqlParameter("@IsAllowTicketRange", SqlDbType.Bit)).Value = rate.IsAllowTicketRange
                ' TicketStart and TicketEnd are sent independently, so a range with only a start
                ' value reaches the procedure without @TicketEnd.
                If Not String.IsNullOrEmpty(rate.TicketStart) Then
                    cmd.Parameters.Add(New SqlParameter("@TicketStart", SqlDbType.NVarChar)).Value = rate.TicketStart
                End If
                If Not String.IsNullOrEmpty(rate.TicketEnd) Then
                    cmd.Parameters.Add(New SqlParameter("@TicketEnd", SqlDbType.NVarChar)).Value = rate.TicketEnd
                End If
                If Not rate.ChargeEveryXHours.Equals(CByte(0)) Then
                    cmd.Parameters.Add(New SqlParameter("@ChargeEveryXHours", SqlDbType.TinyInt)).Value = rate.ChargeEveryXHours
                End If
                cmd.Parameters.Add(New SqlParameter("@RespectTaxesOrder", SqlDbType.Bit)).Value = rate.RespectTaxesOrder
                ' From here on, every value is sent unconditionally, so zeros and defaults are
                ' written as real values rather than omitted.
                cmd.Parameters.Add(New SqlParameter("@NumberOfReceipts", SqlDbType.TinyInt)).Value = rate.NumberOfReceipts
                cmd.Parameters.Add(New SqlParameter("@PrintReceiptWhenFree", SqlDbType.Bit)).Value = rate.PrintReceiptWhenFree
                cmd.Parameters.Add(New SqlParameter("@OpenCashDrawer", SqlDbType.Bit)).Value = rate.OpenCashDrawer
                cmd.Parameters.Add(New SqlParameter("@PostingBucketNumber", SqlDbType.Int)).Value = rate.PostingBucketNumber
                ' MinimumCharge and MaximumCharge go as SqlDbType.Money, the only money-typed
                ' parameters in this class.
                cmd.Parameters.Add(New SqlParameter("@MinimumCharge", SqlDbType.Money)).Value = rate.MinimumCharge
                cmd.Parameters.Add(New SqlParameter("@MaximumDays", SqlDbType.Int)).Value = rate.MaximumDays
                cmd.Parameters.Add(New SqlParameter("@MaximumCharge", SqlDbType.Money)).Value = rate.MaximumCharge
                cmd.Parameters.Add(New SqlParameter("@AllowMileage", SqlDbType.Bit)).Value = rate.AllowMileage
                cmd.Parameters.Add(New SqlParameter("@UseOriginalRateBeforeSwitch", SqlDbType.Bit)).Value = rate.UseOriginalRateBeforeSwitch
                cmd.Parameters.Add(New SqlParameter("@OpenCashDrawerWhenFree", SqlDbType.Bit)).Value = rate.OpenCashDrawerWhenFree
                cmd.Parameters.Add(New SqlParameter("@OpenCashDrawerForNonCashPayment", SqlDbType.Bit)).Value = rate.OpenCashDrawerForNonCashPayment
                cmd.Parameters.Add(New SqlParameter("@PlayerCardRanking", SqlDbType.NVarChar)).Value = rate.PlayerCardRanking
                cmd.Parameters.Add(New SqlParameter("@PreventPlayerCardFromChangingRate", SqlDbType.Int)).Value = rate.PreventPlayerCardFromChangingRate
                cmd.Parameters.Add(New SqlParameter("@CompAllRevenue", SqlDbType.Int)).Value = rate.CompAllRevenue
                cmd.Parameters.Add(New SqlParameter("@UseValidDates", SqlDbType.Bit)).Value = rate.UseValidDates
                ' Both validity dates are sent whether or not UseValidDates is set; the flag
                ' travels alongside them.
                cmd.Parameters.Add(New SqlParameter("@ValidStartDateTime", SqlDbType.DateTime)).Value = rate.ValidStartDateTime
                cmd.Parameters.Add(New SqlParameter("@ValidEndDateTime", SqlDbType.DateTime)).Value = rate.ValidEndDateTime
                cmd.Parameters.Add(New SqlParameter("@RequireMemberCard", SqlDbType.Int)).Value = rate.RequireMemberCard
                cmd.Parameters.Add(New SqlParameter("@IsEventRate", SqlDbType.Bit)).Value = rate.IsEventRate
                ' Table-valued parameters: the taxes and display rate travel as DataTables, so the
                ' whole tax list is replaced in one call rather than row by row.
                cmd.Parameters.Add(New SqlParameter("@TaxesList", SqlDbType.Structured)).Value = CreateTaxesList(rate)
                cmd.Parameters.Add(New SqlParameter("@AriaDisplayRate", SqlDbType.Structured)).Value = CreateAriaDisplayRate(rate)
            End If
            ' Action is passed through as given; the only codes this method branches on are 1
            ' (read back @Identity) and 3 (skip the data parameters).
            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' Output parameters are read from cmd after GetDataSetFromCommand returns, so their
            ' values depend on that call having run the procedure to completion.
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
            ' Unlike the schedule and timeframe writers, the property ID is sent here for every
            ' Action, including 3.
            _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ds = Me.GetDataSetFromCommand(cmd)
            If (ds IsNot Nothing) Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first row of the first table carries the procedure's error report. A
                        ' DBNull ErrorNumber cannot convert to Integer and ends in the Catch
                        ' below, which logs and rethrows.
                        errNumber = ds.Tables(0).Rows(0).Item("ErrorNumber")
                        If errNumber = 0 Then
                            If cmd.Parameters.Contains("@RowCount") Then
                                ' ErrorNumber 0 with @RowCount 0 counts as failure: the call ran
                                ' but changed nothing, which is logged only as a warning.
                                If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                    success = True
                                    If Action = 1 AndAlso cmd.Parameters.Contains("@Identity") Then
                                        ' Only Action 1 copies @Identity back. For example,
                                        ' inserting a rate that returns @Identity 57 leaves
                                        ' rate.RateID = 57 for the caller.
                                        rate.RateID = cmd.Parameters("@Identity").Value
                                    End If
                                Else
                                    success = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            ' Error 1030 is handed back through ErrorID without logging, so the
                            ' caller can react to that case; every other number is logged in full.
                            If errNumber = 1030 Then
                                success = False
                                ErrorID = errNumber
                            Else
                                success = False
                                ' Every column named here must exist in the row. A missing one
                                ' makes Item throw, and the outer Catch then logs and rethrows.
                                _log.Error(String.Format("An error ocurred on method {0}, RatesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                         "AddUpdateOrDeleteRates",
                                                         ds.Tables(0).Rows(0).Item("ErrorNumber"),
                                                         ds.Tables(0).Rows(0).Item("ErrorSeverity"),
                                                         ds.Tables(0).Rows(0).Item("ErrorState"),
                                                         ds.Tables(0).Rows(0).Item("ErrorProcedure"),
                                                         ds.Tables(0).Rows(0).Item("ErrorLine"),
                                                         ds.Tables(0).Rows(0).Item("ErrorMessage")))
                            End If
                        End If
                    Else
                        ' A table with no rows, no tables, or no dataset each return False with a
                        ' distinct log line rather than throwing.
                        success = False
                        _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteRates", "RatesDAL"))
                    End If
                Else
                    success = False
                    _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteRates", "RatesDAL"))
                End If
            Else
                success = False
                _log.Error(String.Format("An error ocurred on method {0}, , {1}. DS variable is nothing", "AddUpdateOrDeleteRates", "RatesDAL"))
            End If
        Catch ex As Exception
            ' Exceptions from building or running the command are logged and rethrown, so False is
            ' returned only for the reported-failure paths above.
            _log.Error(String.Format("An error ocurred on method {0}, , {1}.", "AddUpdateOrDeleteRates", "RatesDAL"), ex)
            success = False
            Throw
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
            If Not (ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return success
    End Function

    Public Function AddUpdateOrDeleteRateSchedules(ByRef rateSchedule As RateSchedule, Action As Integer, UserName As String) As Boolean
        Dim success As Boolean
        Dim errNumber As Integer
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("prk.AddUpdateOrDeleteRateSchedules")
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.Add(New SqlParameter("@RateScheduleID", SqlDbType.Int)).Value = rateSchedule.RateScheduleID
            cmd.Parameters.Add(New SqlParameter("@RateScheduleTypeID", SqlDbType.TinyInt)).Value = rateSchedule.RateScheduleTypeID
            ' For Action 3 only the schedule ID and type ID are sent, and @PropertyID is skipped
            ' because it sits inside this block.
            If Not (Action = 3) Then
                ' Decimal amounts are omitted when 0 or Decimal.MinValue. A FlatAmount of 12.50 is
                ' sent, while 0 sends no @FlatAmount, so a zero amount cannot be written through
                ' this method.
                If (rateSchedule.FlatAmount <> 0) And (rateSchedule.FlatAmount <> Decimal.MinValue) Then
                    cmd.Parameters.Add(New SqlParameter("@FlatAmount", SqlDbType.Decimal)).Value = rateSchedule.FlatAmount
                End If
                ' Time-window strings are omitted only when Nothing; an empty string is still sent
                ' as an empty NVarChar.
                If rateSchedule.EarlyBirdEntryStart IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@EarlyBirdEntryStart", SqlDbType.NVarChar)).Value = rateSchedule.EarlyBirdEntryStart
                End If
                If rateSchedule.EarlyBirdEntryEnd IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@EarlyBirdEntryEnd", SqlDbType.NVarChar)).Value = rateSchedule.EarlyBirdEntryEnd
                End If
                If rateSchedule.EarlyBirdExitStart IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@EarlyBirdExitStart", SqlDbType.NVarChar)).Value = rateSchedule.EarlyBirdExitStart
                End If
                If rateSchedule.EarlyBirdExitEnd IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@EarlyBirdExitEnd", SqlDbType.NVarChar)).Value = rateSchedule.EarlyBirdExitEnd
                End If
                If rateSchedule.OvernightEntryAfter IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@OvernightEntryAfter", SqlDbType.NVarChar)).Value = rateSchedule.OvernightEntryAfter
                End If
                If rateSchedule.OvernightExitBefore IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@OvernightExitBefore", SqlDbType.NVarChar)).Value = rateSchedule.OvernightExitBefore
                End If
                If (rateSchedule.MaxAmount <> 0) And (rateSchedule.MaxAmount <> Decimal.MinValue) Then
                    cmd.Parameters.Add(New SqlParameter("@MaxAmount", SqlDbType.Decimal)).Value = rateSchedule.MaxAmount
                End If
                If (rateSchedule.MaxBilledAmount <> 0) And (rateSchedule.MaxBilledAmount <> Decimal.MinValue) Then
                    cmd.Parameters.Add(New SqlParameter("@MaxBilledAmount", SqlDbType.Decimal)).Value = rateSchedule.MaxBilledAmount
                End If
                ' MaxTotalHrs follows the same rule as the amounts: 0 and Integer.MinValue both
                ' mean "not set".
                If (rateSchedule.MaxTotalHrs <> 0) And (Not rateSchedule.MaxTotalHrs.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@MaxTotalHrs", SqlDbType.Int)).Value = rateSchedule.MaxTotalHrs
                End If
                If rateSchedule.DelayedStartTime IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@DelayedStartTime", SqlDbType.NVarChar)).Value = rateSchedule.DelayedStartTime
                End If
                ' Only a positive DropOutRateID is sent; 0, negatives and the sentinel all leave
                ' the parameter out.
                If (rateSchedule.DropOutRateID <> 0) And (Not rateSchedule.DropOutRateID.Equals(Integer.MinValue)) And (rateSchedule.DropOutRateID > 0) Then
                    cmd.Parameters.Add(New SqlParameter("@DropOutRateID", SqlDbType.Int)).Value = rateSchedule.DropOutRateID
                End If
                If rateSchedule.RateScheduleDesc IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@RateScheduleDesc", SqlDbType.NVarChar)).Value = rateSchedule.RateScheduleDesc
                End If
                cmd.Parameters.Add(New SqlParameter("@ChargeMaximumOverMidnight", SqlDbType.Bit)).Value = rateSchedule.ChargeMaximumOverMidnight
                ' Inside the non-delete block, so deletes never carry @PropertyID.
                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
            End If
            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
            ' Outcome handling matches the rate writer: ErrorNumber 0 plus @RowCount above 0
            ' returns True, and every other reported case returns False with a log entry.
            ds = Me.GetDataSetFromCommand(cmd)
            If (ds IsNot Nothing) Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        errNumber = ds.Tables(0).Rows(0).Item("ErrorNumber")
                        If errNumber = 0 Then
                            If cmd.Parameters.Contains("@RowCount") Then
                                If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                    success = True
                                    If Action = 1 AndAlso cmd.Parameters.Contains("@Identity") Then
                                        ' The identity is assigned straight from the output
                                        ' parameter's Object value through an implicit conversion
                                        ' to the ID property's type.
                                        rateSchedule.RateScheduleID = cmd.Parameters("@Identity").Value
                                    End If
                                Else
                                    success = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            success = False
                            _log.Error(String.Format("An error ocurred on method {0}, RatesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddUpdateOrDeleteRateSchedules",
                                                     ds.Tables(0).Rows(0).Item("ErrorNumber"),
                                                     ds.Tables(0).Rows(0).Item("ErrorSeverity"),
                                                     ds.Tables(0).Rows(0).Item("ErrorState"),
                                                     ds.Tables(0).Rows(0).Item("ErrorProcedure"),
                                                     ds.Tables(0).Rows(0).Item("ErrorLine"),
                                                     ds.Tables(0).Rows(0).Item("ErrorMessage")))
                        End If
                    Else
                        success = False
                        _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteRateSchedules", "RatesDAL"))
                    End If
                Else
                    success = False
                    _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteRateSchedules", "RatesDAL"))
                End If
            Else
                success = False
                _log.Error(String.Format("An error ocurred on method {0}, , {1}. DS variable is nothing", "AddUpdateOrDeleteRateSchedules", "RatesDAL"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, , {1}.", "AddUpdateOrDeleteRateSchedules", "RatesDAL"), ex)
            success = False
            Throw
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
            If Not (ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return success
    End Function

    Public Function AddUpdateOrDeleteRateSchedulesTimeFrames(ByRef rateScheduleTimeFrame As RateScheduleTimeframe, Action As Integer, UserName As String) As Boolean
        Dim success As Boolean
        Dim errNumber As Integer
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("prk.AddUpdateOrDeleteRateSchedulesTimeFrames")
            cmd.CommandType = CommandType.StoredProcedure

            ' The timeframe ID, its parent schedule ID and its type ID go out for every Action,
            ' including deletes.
            cmd.Parameters.Add(New SqlParameter("@RateScheduleTimeframeID", SqlDbType.Int)).Value = rateScheduleTimeFrame.RateScheduleTimeFrameID
            cmd.Parameters.Add(New SqlParameter("@RateScheduleID", SqlDbType.Int)).Value = rateScheduleTimeFrame.RateScheduleID
            cmd.Parameters.Add(New SqlParameter("@RateScheduleTimeframeTypeID", SqlDbType.TinyInt)).Value = rateScheduleTimeFrame.RateScheduleTimeframeTypeID
            ' As with schedules, Action 3 skips every data field and the property ID.
            If Not (Action = 3) Then
                If rateScheduleTimeFrame.TimeframeStart IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@TimeframeStart", SqlDbType.NVarChar)).Value = rateScheduleTimeFrame.TimeframeStart
                End If
                If rateScheduleTimeFrame.TimeframeEnd IsNot Nothing Then
                    cmd.Parameters.Add(New SqlParameter("@TimeframeEnd", SqlDbType.NVarChar)).Value = rateScheduleTimeFrame.TimeframeEnd
                End If
                ' Amount and BilledAmount use the zero-or-Decimal.MinValue rule, so a free
                ' timeframe with Amount 0 sends no @Amount.
                If (rateScheduleTimeFrame.Amount <> 0) And (rateScheduleTimeFrame.Amount <> Decimal.MinValue) Then
                    cmd.Parameters.Add(New SqlParameter("@Amount", SqlDbType.Decimal)).Value = rateScheduleTimeFrame.Amount
                End If
                If (rateScheduleTimeFrame.BilledAmount <> 0) And (rateScheduleTimeFrame.BilledAmount <> Decimal.MinValue) Then
                    cmd.Parameters.Add(New SqlParameter("@BilledAmount", SqlDbType.Decimal)).Value = rateScheduleTimeFrame.BilledAmount
                End If
                ' Recurrence minutes and sequence number are omitted when 0 or Integer.MinValue. A
                ' timeframe with SequenceNumber 0 therefore reaches the procedure without one.
                If (rateScheduleTimeFrame.TimeframeRecurrenceMinutes <> 0) And (Not rateScheduleTimeFrame.TimeframeRecurrenceMinutes.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@TimeframeRecurrenceMinutes", SqlDbType.Int)).Value = rateScheduleTimeFrame.TimeframeRecurrenceMinutes
                End If
                If (rateScheduleTimeFrame.SequenceNumber <> 0) And (Not rateScheduleTimeFrame.SequenceNumber.Equals(Integer.MinValue)) Then
                    cmd.Parameters.Add(New SqlParameter("@SequenceNumber", SqlDbType.Int)).Value = rateScheduleTimeFrame.SequenceNumber
                End If
                ' Both partial-interval flags are always sent for non-delete actions, so False is
                ' written explicitly.
                cmd.Parameters.Add(New SqlParameter("@ChargePartialInterval", SqlDbType.Bit)).Value = rateScheduleTimeFrame.ChargePartialInterval
                cmd.Parameters.Add(New SqlParameter("@RoundPartialInterval", SqlDbType.Bit)).Value = rateScheduleTimeFrame.RoundPartialInterval
                ' Placed inside the non-delete block, like the schedule writer.
                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
            End If
            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
            ds = Me.GetDataSetFromCommand(cmd)
            If (ds IsNot Nothing) Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        errNumber = ds.Tables(0).Rows(0).Item("ErrorNumber")
                        If errNumber = 0 Then
                            If cmd.Parameters.Contains("@RowCount") Then
                                If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                    success = True
                                    ' Because the timeframe is ByRef, the caller's variable
                                    ' receives the new ID.
                                    If Action = 1 AndAlso cmd.Parameters.Contains("@Identity") Then
                                        rateScheduleTimeFrame.RateScheduleTimeFrameID = cmd.Parameters("@Identity").Value
                                    End If
                                Else
                                    success = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            success = False
                            _log.Error(String.Format("An error ocurred on method {0}, RatesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddUpdateOrDeleteRateSchedulesTimeFrames",
                                                     ds.Tables(0).Rows(0).Item("ErrorNumber"),
                                                     ds.Tables(0).Rows(0).Item("ErrorSeverity"),
                                                     ds.Tables(0).Rows(0).Item("ErrorState"),
                                                     ds.Tables(0).Rows(0).Item("ErrorProcedure"),
                                                     ds.Tables(0).Rows(0).Item("ErrorLine"),
                                                     ds.Tables(0).Rows(0).Item("ErrorMessage")))
                        End If
                    Else
                        success = False
                        _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteRateSchedulesTimeFrames", "RatesDAL"))
                    End If
                Else
                    success = False
                    _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteRateSchedulesTimeFrames", "RatesDAL"))
                End If
            Else
                success = False
                _log.Error(String.Format("An error ocurred on method {0}, , {1}. DS variable is nothing", "AddUpdateOrDeleteRateSchedulesTimeFrames", "RatesDAL"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, , {1}.", "AddUpdateOrDeleteRateSchedulesTimeFrames", "RatesDAL"), ex)
            success = False
            Throw
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
            If Not (ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return success
    End Function

    Private Function CreateTaxesList(rate As Rate) As DataTable
        Dim dt As New DataTable("temp")
        ' Table-valued parameter columns are matched by position, so the RateID, TaxID, ApplyOrder
        ' order must match the table type the procedure declares.
        Dim col As New DataColumn("RateID", Type.GetType("System.Int32"))
        Dim col1 As New DataColumn("TaxID", Type.GetType("System.Int32"))
        Dim col2 As New DataColumn("ApplyOrder", Type.GetType("System.Int32"))
        dt.Columns.Add(col)
        dt.Columns.Add(col1)
        dt.Columns.Add(col2)
        If rate.Taxes IsNot Nothing Then
            For Each tax As Tax In rate.Taxes
                ' Each row repeats the parent rate's ID. For rate 7 with taxes 2 and 5, the rows
                ' are (7, 2, order) and (7, 5, order).
                Dim row() As [Object] = {rate.RateID, tax.TaxID, tax.ApplyOrder}
                dt.Rows.Add(row)
            Next
        End If
        Return dt
    End Function

    Private Function CreateAriaDisplayRate(rate As Rate) As DataTable
        Dim dt As New DataTable("temp2")
        ' Column order again follows the positional matching of table-valued parameters: RateID
        ' first, then Line1Label through Line6Value.
        Dim col As New DataColumn("RateID", Type.GetType("System.Int32"))
        Dim col1 As New DataColumn("Line1Label", Type.GetType("System.String"))
        Dim col2 As New DataColumn("Line1Value", Type.GetType("System.String"))
        Dim col3 As New DataColumn("Line2Label", Type.GetType("System.String"))
        Dim col4 As New DataColumn("Line2Value", Type.GetType("System.String"))
        Dim col5 As New DataColumn("Line3Label", Type.GetType("System.String"))
        Dim col6 As New DataColumn("Line3Value", Type.GetType("System.String"))
        Dim col7 As New DataColumn("Line4Label", Type.GetType("System.String"))
        Dim col8 As New DataColumn("Line4Value", Type.GetType("System.String"))
        Dim col9 As New DataColumn("Line5Label", Type.GetType("System.String"))
        Dim col10 As New DataColumn("Line5Value", Type.GetType("System.String"))
        Dim col11 As New DataColumn("Line6Label", Type.GetType("System.String"))
        Dim col12 As New DataColumn("Line6Value", Type.GetType("System.String"))
        dt.Columns.Add(col)
        dt.Columns.Add(col1)
        dt.Columns.Add(col2)
        dt.Columns.Add(col3)
        dt.Columns.Add(col4)
        dt.Columns.Add(col5)
        dt.Columns.Add(col6)
        dt.Columns.Add(col7)
        dt.Columns.Add(col8)
        dt.Columns.Add(col9)
        dt.Columns.Add(col10)
        dt.Columns.Add(col11)
        dt.Columns.Add(col12)
        ' A Nothing AriaDisplayRate gives an empty table, while the blank object that
        ' RetrieveRates creates still produces one row of Nothing-valued strings.
        If rate.AriaDisplayRate IsNot Nothing Then
            ' Thirteen values in the same order as the thirteen columns added above; adding a line
            ' means updating both lists together.
            Dim row() As [Object] = {rate.RateID, rate.AriaDisplayRate.Line1Label, rate.AriaDisplayRate.Line1Value,
                                     rate.AriaDisplayRate.Line2Label, rate.AriaDisplayRate.Line2Value,
                                     rate.AriaDisplayRate.Line3Label, rate.AriaDisplayRate.Line3Value,
                                     rate.AriaDisplayRate.Line4Label, rate.AriaDisplayRate.Line4Value,
                                     rate.AriaDisplayRate.Line5Label, rate.AriaDisplayRate.Line5Value,
                                     rate.AriaDisplayRate.Line6Label, rate.AriaDisplayRate.Line6Value}
            dt.Rows.Add(row)
        End If
        Return dt
    End Function
#End Region

#Region "Hotel Groups"

#Region " Retrieve Hotel Groups"

    ''' <summary>
    ''' Returns all hotel groups for the property. Unlike the rate readers, it logs and swallows
    ''' exceptions, returning Nothing, so callers must check for Nothing rather than catch.
    ''' </summary>
    Public Function RetrieveHotelGroups() As List(Of HotelGroup)
        Dim HotelGroupList As List(Of HotelGroup)
        Try
            Dim cmd As New SqlCommand("htl.RetrieveHotelGroups")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()

            _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            HotelGroupList = Me.GetListFromCommand(Of HotelGroup)(cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, RatesDAL.", "RetrieveHotelGroups"), ex)
            HotelGroupList = Nothing
        End Try
        Return HotelGroupList
    End Function

    ''' <summary>
    ''' Looks up one hotel group by GroupID or, failing that, by GroupCode. Both default to "not
    ''' given": -1 for the ID and an empty string for the code.
    ''' </summary>
    Public Function RetrieveHotelGroup(Optional ByVal GroupID As Integer = -1, Optional ByVal GroupCode As String = "") As HotelGroup
        Dim HotelGroup As HotelGroup
        Try
            Dim cmd As New SqlCommand("htl.RetrieveHotelGroups")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()

            ' With neither key supplied, it returns Nothing before any database call.
            If GroupID = -1 And String.IsNullOrEmpty(GroupCode) Then Return Nothing

            ' GroupID wins when both are given: GroupID 4 with GroupCode "X" sends only @GroupID,
            ' and the code is ignored.
            If GroupID <> -1 Then
                cmd.Parameters.Add(New SqlParameter("@GroupID", SqlDbType.Int)).Value = GroupID
            Else
                cmd.Parameters.Add(New SqlParameter("@GroupCode", SqlDbType.NVarChar)).Value = GroupCode
            End If
            _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            ' GetItemFromCommand supplies the single mapped item; any exception in this method is
            ' logged and turned into a Nothing result.
            HotelGroup = Me.GetItemFromCommand(Of HotelGroup)(cmd)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, RatesDAL.", "RetrieveHotelGroup"), ex)
            HotelGroup = Nothing
        End Try
        Return HotelGroup
    End Function
#End Region

#Region " AddUpdateOrDelete Hotel Groups"

    Public Function AddUpdateOrDeleteHotelGroups(ByVal HotelGroup As HotelGroup, ByVal Action As Integer, ByVal UserName As String) As Boolean
        Dim success As Boolean
        Dim errNumber As Integer
        Dim cmd As SqlCommand
        Dim ds As DataSet
        Try
            cmd = New SqlCommand("htl.AddUpdateOrDeleteHotelGroups")
            cmd.CommandType = CommandType.StoredProcedure

            ' GroupID is sent for every Action and is the only data field a delete carries.
            cmd.Parameters.Add(New SqlParameter("@GroupID", SqlDbType.Int)).Value = HotelGroup.GroupID

            ' Non-delete actions add the code, the linked rate and the property. Action 3 skips
            ' all three, including @PropertyID.
            If Not (Action = 3) Then
                If Not String.IsNullOrEmpty(HotelGroup.GroupCode) Then
                    cmd.Parameters.Add(New SqlParameter("@GroupCode", SqlDbType.NVarChar)).Value = HotelGroup.GroupCode
                End If
                ' Here -1, not Integer.MinValue, marks "no rate", so a HotelGroup whose RateID is
                ' left at Integer.MinValue would still send that value.
                If HotelGroup.RateID <> -1 Then
                    cmd.Parameters.Add(New SqlParameter("@RateID", SqlDbType.Int)).Value = HotelGroup.RateID
                End If
                _PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
            End If
            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
            ds = Me.GetDataSetFromCommand(cmd)
            If (ds IsNot Nothing) Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        errNumber = ds.Tables(0).Rows(0).Item("ErrorNumber")
                        If errNumber = 0 Then
                            If cmd.Parameters.Contains("@RowCount") Then
                                If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                    success = True
                                    If Action = 1 AndAlso cmd.Parameters.Contains("@Identity") Then
                                        ' CInt converts the Object output value; a DBNull
                                        ' @Identity would throw and reach the Catch, which logs
                                        ' and rethrows.
                                        HotelGroup.GroupID = CInt(cmd.Parameters("@Identity").Value)
                                    End If
                                Else
                                    success = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            success = False
                            _log.Error(String.Format("An error ocurred on method {0}, RatesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddUpdateOrDeleteHotelGroups",
                                                     ds.Tables(0).Rows(0).Item("ErrorNumber"),
                                                     ds.Tables(0).Rows(0).Item("ErrorSeverity"),
                                                     ds.Tables(0).Rows(0).Item("ErrorState"),
                                                     ds.Tables(0).Rows(0).Item("ErrorProcedure"),
                                                     ds.Tables(0).Rows(0).Item("ErrorLine"),
                                                     ds.Tables(0).Rows(0).Item("ErrorMessage")))
                        End If
                    Else
                        success = False
                        _log.Error(String.Format("An error ocurred on method {0}, RatesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                                 "AddUpdateOrDeleteHotelGroups"))
                    End If
                Else
                    success = False
                    _log.Error(String.Format("An error ocurred on method {0}, RatesDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteHotelGroups"))
                End If
            Else
                success = False
                _log.Error(String.Format("An error ocurred on method {0}, RatesDAL. DS variable is nothing", "AddUpdateOrDeleteHotelGroups"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, RatesDAL.", "AddUpdateOrDeleteHotelGroups"), ex)
            success = False
            Throw
        Finally
            If Not (cmd Is Nothing) Then cmd.Dispose()
            cmd = Nothing
            If Not (ds Is Nothing) Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        ' False covers every reported failure (nonzero ErrorNumber, zero row count, empty or
        ' missing results), while exceptions propagate to the caller.
        Return success
    End Function

#End Region

#End Region
End Class
End Namespace
