' Loads and maintains rate switch rules, records that link a RateIDFrom to a RateIDTo along with
' condition values, through prk stored procedures. The class derives from GenericDALv2 typed on
' Rate, yet both methods work with RateSwitchRule. The reader builds its list from the first table
' of a DataSet via ConnectionHelper.ConvertToList, and the writer maps the rule's fields onto
' parameters. Both methods log exceptions and return Nothing or False instead of throwing, and
' both dispose the command and DataSet in Finally. The writer reads the same ErrorNumber row and
' @RowCount and @Identity outputs as the other writers, and reports the duplicate-code number 1030
' through ErrorID.
Imports System.Data.SqlClient
Imports System.Reflection
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace RatesHandler
Public Class RateSwitchRuleDAL
    Inherits GenericDALv2(Of BRAMEVEX_Objects.Rate)


    ''' <summary>
    ''' RateSwitchRuleID selects one of two modes. A value of 0 runs a filtered query using IsActive
    ''' and RateID; any other value asks for that single rule and ignores both filters. The modes
    ''' differ on an empty reply: the filtered mode returns Nothing when no DataSet or table comes
    ''' back, while the by-ID mode returns an empty list. Any exception yields Nothing.
    ''' </summary>
    Public Function RetrieveRateSwitchRule(Optional ByVal RateSwitchRuleID As Integer = 0,
                                        Optional ByVal IsActive As Integer = -1,
                                        Optional ByVal RateID As Integer = -1,
                                        Optional ByVal ConnectionString As String = "") As List(Of RateSwitchRule)
        Dim listOfRS As List(Of RateSwitchRule) = Nothing
        Dim sp As SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Try
            sp = New SqlCommand("prk.RetrieveRatesSwitchRules")
            sp.CommandType = CommandType.StoredProcedure
            sp.Parameters.Clear()
            ' A non-empty ConnectionString gives the command a new SqlConnection of its own;
            ' otherwise no connection is set on the command here.
            If Not String.IsNullOrEmpty(ConnectionString) Then sp.Connection = New SqlConnection(ConnectionString)
            If RateSwitchRuleID.Equals(0) Then
                ' IsActive has three states. -1 omits the filter, 0 sends False, and any other
                ' value sends True, so 1 and 2 both ask for active rules.
                If Not IsActive = -1 Then
                    sp.Parameters.Add(New SqlParameter("@IsActive", SqlDbType.Bit)).Value = IIf(IsActive.Equals(0), False, True)
                End If
                ' RateID filters on the source rate only, and 0 or any negative value sends no
                ' filter. For example, RateID 12 adds @RateIDFrom = 12.
                If RateID > 0 Then
                    sp.Parameters.Add(New SqlParameter("@RateIDFrom", SqlDbType.Int)).Value = RateID
                End If
                ds = GetDataSetFromCommand(sp)
                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        ' The first table is converted even when it has no rows. A missing table
                        ' leaves listOfRS as Nothing.
                        listOfRS = ConnectionHelper.ConvertToList(Of RateSwitchRule)(ds.Tables(0))
                    End If
                End If
            Else
                ' Starting with an empty list means a rule that is not found yields an empty list
                ' rather than Nothing.
                listOfRS = New List(Of RateSwitchRule)
                Dim rate As New Rate
                ' Only @RateSwitchRuleID is sent in this branch, so IsActive and RateID have no
                ' effect when an ID is given.
                sp.Parameters.Add(New SqlParameter("@RateSwitchRuleID", SqlDbType.Int)).Value = RateSwitchRuleID
                ds = GetDataSetFromCommand(sp)
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        listOfRS = ConnectionHelper.ConvertToList(Of RateSwitchRule)(ds.Tables(0))
                    End If
                End If
            End If

        Catch ex As Exception
            ' Logs the declaring type's full name and the method name, both found by reflection.
            ' The exception is not rethrown.
            _log.Error(String.Format("An error ocurred on method {0}, {1}.",
                                     MethodBase.GetCurrentMethod().ReflectedType.FullName,
                                     MethodBase.GetCurrentMethod().Name),
                                     ex)
            listOfRS = Nothing
        Finally
            If sp IsNot Nothing Then
                sp.Dispose()
            End If
            sp = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return listOfRS
    End Function

    ''' <summary>
    ''' Insert, update or delete a record from the RateSwitchingRules table (prk.RateSwitchingRules)
    ''' </summary>
    ''' <param name="rsr">rate</param>
    ''' <param name="Action">Insert, Update or Delete (1,2,3)</param>
    ''' <returns>Boolean True or false if error</returns>
    Public Function AddUpdateOrDeleteRateSwitchRule(ByRef rsr As RateSwitchRule,
                                               ByVal Action As Integer,
                                               ByVal UserName As String,
                                               ByRef ErrorID As Integer) As Boolean
        ' Success means ErrorNumber 0 and a positive @RowCount, and on Add the new key is copied
        ' into rsr.RateSwitchID. ErrorID is set only for 1030. An exception is logged and
        ' swallowed, so the caller gets False with ErrorID unchanged, whereas the party and
        ' type-claim writers rethrow.
        Dim bSuccess As Boolean
        Dim ErrNum As Integer
        Dim sp As SqlCommand
        Dim ds As DataSet
        Try
            sp = New SqlCommand("prk.[AddUpdateOrDeleteRatesSwitchingRules]")
            sp.CommandType = CommandType.StoredProcedure

            sp.Parameters.Add(New SqlParameter("@RateSwitchID", SqlDbType.Int)).Value = rsr.RateSwitchID

            ' For Delete, only @RateSwitchID, @Action, @UserName and the two outputs are sent.
            ' Every rule field and PropertyID is left off.
            If Action <> enumAction.Delete Then
                sp.Parameters.Add(New SqlParameter("@RateSwitchName", SqlDbType.NVarChar)).Value = rsr.RateSwitchName
                ' A null or empty description leaves the parameter out instead of sending an empty
                ' string.
                If Not String.IsNullOrEmpty(rsr.RateSwitchDescription) Then
                    sp.Parameters.Add(New SqlParameter("@RateSwitchDescription", SqlDbType.NVarChar)).Value = rsr.RateSwitchDescription
                End If
                sp.Parameters.Add(New SqlParameter("@IsActive", SqlDbType.Bit)).Value = rsr.IsActive
                sp.Parameters.Add(New SqlParameter("@RateIDFrom", SqlDbType.Int)).Value = rsr.RateIDFrom
                sp.Parameters.Add(New SqlParameter("@RateIDTo", SqlDbType.Int)).Value = rsr.RateIDTo
                sp.Parameters.Add(New SqlParameter("@RateSwitchType", SqlDbType.NVarChar)).Value = rsr.RateSwitchType
                sp.Parameters.Add(New SqlParameter("@Operator", SqlDbType.NVarChar)).Value = rsr.Operator
                sp.Parameters.Add(New SqlParameter("@RateSwitchValue1", SqlDbType.NVarChar)).Value = rsr.RateSwitchValue1
                sp.Parameters.Add(New SqlParameter("@RateSwitchValue2", SqlDbType.NVarChar)).Value = rsr.RateSwitchValue2
                sp.Parameters.Add(New SqlParameter("@DaysOrHours", SqlDbType.NVarChar)).Value = rsr.DaysOrHours
                sp.Parameters.Add(New SqlParameter("@NextDay", SqlDbType.Bit)).Value = rsr.NextDay
                sp.Parameters.Add(New SqlParameter("@ValidDays", SqlDbType.NVarChar)).Value = rsr.ValidDays
                sp.Parameters.Add(New SqlParameter("@LastDay", SqlDbType.Bit)).Value = rsr.LastDay
                sp.Parameters.Add(New SqlParameter("@UseCheckoutDate", SqlDbType.Bit)).Value = rsr.UseCheckoutDate
                ' Dates that DBHelper.IsEmptyDotNetDateTime reports as empty are not sent at all.
                ' Other dates go as text in yyyy-MM-dd HH:mm:ss under the invariant culture, so
                ' the layout and 24-hour clock do not depend on the thread's culture; 3 PM, for
                ' example, is written as 15:00:00.
                If Not DBHelper.IsEmptyDotNetDateTime(rsr.BeginDateTime) Then
                    sp.Parameters.Add(New SqlParameter("@BeginDateTime", SqlDbType.NVarChar)).Value = rsr.BeginDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                End If
                If Not DBHelper.IsEmptyDotNetDateTime(rsr.EndDateTime) Then
                    sp.Parameters.Add(New SqlParameter("@EndDateTime", SqlDbType.NVarChar)).Value = rsr.EndDateTime.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                End If

                ' PropertyID is added only on insert or update, and only when the configured value
                ' is above 1. The default "1" sends nothing.
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then
                    sp.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
            End If

            sp.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action

            ' RowCount = 0 (no rows affected), RowCount = 1 (insert/update/delete ok),
            ' RowCount > 1 (most probably, an undesired update/detele in multiple rows)
            sp.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' The outputs are read after GetDataSetFromCommand has consumed the result sets, which
            ' is when SqlClient fills them.
            sp.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

            sp.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ds = GetDataSetFromCommand(sp)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then

                        ' The first row of the first table carries the error status, and 0 means
                        ' success so far.
                        ErrNum = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If ErrNum = 0 Then
                            If sp.Parameters.Contains("@RowCount") Then
                                ' Example: Action Add, ErrorNumber 0, @RowCount 1 and @Identity 15
                                ' set rsr.RateSwitchID to 15 and return True. @RowCount 0 returns
                                ' False, logs a warning, and leaves the ID as it was.
                                If CInt(sp.Parameters("@RowCount").Value) > 0 Then
                                    bSuccess = True
                                    'obtain the out param called @identity 
                                    If Action = enumAction.Add Then
                                        If sp.Parameters.Contains("@Identity") Then
                                            rsr.RateSwitchID = CInt(sp.Parameters("@Identity").Value)
                                        End If
                                    End If

                                Else
                                    bSuccess = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        ElseIf ErrNum = 1030 Then '1030 = duplicated Code error
                            ' The duplicate case is not logged. The caller sees it only through
                            ' ErrorID = 1030 and the False result.
                            bSuccess = False
                            ErrorID = ErrNum
                        Else
                            ' Any other error number is logged with the row's severity, state,
                            ' procedure, line and message columns.
                            bSuccess = False
                            _log.Error(String.Format("An error ocurred on method {0}, RatesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                     "AddUpdateOrDeleteRates",
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorState")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorLine")),
                                                     CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                        End If
                    Else
                        ' This and the next two branches cover an empty table, no tables, or no
                        ' DataSet. Each logs and returns False without setting ErrorID.
                        bSuccess = False
                        _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables(0).Rows.Count = 0, expecting > 0 ",
                                                         "AddUpdateOrDeleteRates",
                                                         "RatesDAL"))
                    End If
                Else
                    bSuccess = False
                    _log.Error(String.Format("An error ocurred on method {0}, {1}. DS.Tables = 0, expecting > 0 ",
                                                        "AddUpdateOrDeleteRates",
                                                        "RatesDAL"))
                End If
            Else
                bSuccess = False
                _log.Error(String.Format("An error ocurred on method {0}, , {1}. DS variable is nothing",
                                                 "AddUpdateOrDeleteRates",
                                                 "RatesDAL"))
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, , {1}.",
                                     "AddUpdateOrDeleteRates",
                                     "RatesDAL"), ex)
            ' With no Throw here, exceptions end as a False return, and the caller cannot tell
            ' them apart from a zero row count.
            bSuccess = False
        Finally
            If sp IsNot Nothing Then
                sp.Dispose()
            End If
            sp = Nothing
            ' The DataSet is released whether the call succeeded, failed by ErrorNumber or threw.
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try
        Return bSuccess
    End Function

End Class
End Namespace
