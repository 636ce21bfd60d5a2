' Data access for parking discounts: discount groups, reasons, companies, discount definitions,
' sold validation batches and their printed records, and the discounts applied to a parking
' ticket. Every method builds a SqlCommand for a stored procedure, adds typed parameters, and
' passes it to shared helpers that return a list, a single item, a DataSet or a scalar. Most calls
' re-read the PropertyID setting just before use and add @PropertyID only when it is above 1. The
' AddUpdateOrDelete methods share one contract: the procedure returns a status row whose
' ErrorNumber must be 0, the @RowCount output must be above 0, and on Add the @Identity output is
' written back into the passed object. List reads log and return Nothing on an exception, while
' writes, the validation checks and the single group/reason reads log and rethrow.
Imports CommonUtilities
Imports CommonUtilities.DBHelper
Imports CommonUtilities.Enums
Imports ZenlaFen.BRAMEVEX_Objects
Namespace RatesHandler
    ''' <summary>
    ''' Typed to Discount through its generic base, but each read chooses its own result type by
    ''' passing a type argument to GetListFromCommand or GetItemFromCommand, so one class serves
    ''' companies, groups, reasons, sold batches and ticket discounts.
    ''' </summary>
    Public Class DiscountsDAL
        Inherits GenericDALv2(Of Discount)

#Region "Discount Groups"
        Public Function RetrieveDiscountCompanies(Optional ByVal ConnectionString As String = "") As List(Of DiscountCompany)
            Try
                Dim sqlComm As New SqlClient.SqlCommand("prk.RetrieveDiscountsCompanies")
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Parameters.Clear()

                ' A connection is attached only when a non-empty string is given; otherwise the
                ' command goes to the helper with no connection set.
                If Not String.IsNullOrEmpty(ConnectionString) Then sqlComm.Connection = New SqlClient.SqlConnection(ConnectionString)
                ' The setting is read as a string with default "1" and then compared numerically
                ' with 1. For example "3" sends @PropertyID = 3, while "1" or a missing setting
                ' sends no @PropertyID at all. A non-numeric setting raises a conversion error,
                ' which ends up in the Catch.
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                Return GetListFromCommand(Of DiscountCompany)(sqlComm)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountCompanies)}, DiscountsDAL.", ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Single-company lookup. Unlike the list version it takes no connection string, so the
        ''' command always goes to the helper without a connection.
        ''' </summary>
        Public Function RetrieveDiscountCompany(DiscountCompanyID As Integer) As DiscountCompany
            Try
                Dim sqlComm As New SqlClient.SqlCommand("prk.RetrieveDiscountsCompanies")
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Parameters.Clear()

                ' This key is the only difference from the list query on the same procedure, and
                ' it narrows the result to the item GetItemFromCommand returns.
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountCompanyID", SqlDbType.Int)).Value = DiscountCompanyID

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                Return GetItemFromCommand(Of DiscountCompany)(sqlComm)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountCompany)}, DiscountsDAL.", ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing on error, like the other list reads, so an empty list means the query
        ''' succeeded with no rows.
        ''' </summary>
        Public Function RetrieveDiscountGroups() As List(Of DiscountGroup)
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscountsGroups")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' The Return value is fully built before the Finally block runs, so disposing the
                ' command afterwards does not affect the list handed back.
                Return GetListFromCommand(Of DiscountGroup)(sqlcomm)

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountGroups)}, RatesHandler.", ex)
                Return Nothing
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Unlike RetrieveDiscountGroups, this logs and then rethrows, so callers of the
        ''' single-item read must handle exceptions instead of checking for Nothing.
        ''' </summary>
        Public Function RetrieveDiscountGroup(DiscountGroupID As Integer) As DiscountGroup
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscountsGroups")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()

                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@DiscountGroupID", SqlDbType.Int)).Value = DiscountGroupID

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                Return GetItemFromCommand(Of DiscountGroup)(sqlcomm)

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountGroup)}, RatesHandler.", ex)
                ' A bare Throw keeps the original stack trace after the error is logged.
                Throw
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same shape as RetrieveDiscountGroups, on the reasons procedure: list result, Nothing on
        ''' exception, command disposed in Finally.
        ''' </summary>
        Public Function RetrieveDiscountReasons() As List(Of DiscountReason)
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscountsReasons")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                Return GetListFromCommand(Of DiscountReason)(sqlcomm)

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountReasons)}, RatesHandler.", ex)
                Return Nothing
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Single-reason counterpart that rethrows on error, matching RetrieveDiscountGroup instead
        ''' of the list read.
        ''' </summary>
        Public Function RetrieveDiscountReason(DiscountReasonID As Integer) As DiscountReason
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscountsReasons")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()

                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@DiscountReasonID", SqlDbType.Int)).Value = DiscountReasonID

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                Return GetItemFromCommand(Of DiscountReason)(sqlcomm)

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountReason)}, RatesHandler.", ex)
                Throw
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try
        End Function


        ''' <summary>
        ''' Action is compared against the Actions enum. Add and Delete get special handling, and
        ''' any other value takes the non-delete path. The passed DiscountGroup is changed in place
        ''' on a successful Add. The result is True only when the procedure reports ErrorNumber 0
        ''' and a positive row count.
        ''' </summary>
        Public Function AddUpdateOrDeleteDiscountGroup(DiscountGroup As DiscountGroup, Action As Integer, UserName As String) As Boolean
            Dim sqlComm As SqlClient.SqlCommand
            Dim ErrorNum As Integer
            Dim ds As DataSet

            Try

                sqlComm = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteDiscountGroups")
                sqlComm.CommandType = CommandType.StoredProcedure

                ' The key is sent for every action. On Add it carries whatever ID the object holds
                ' before the insert.
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountGroupID", SqlDbType.Int)).Value = DiscountGroup.DiscountGroupID

                ' A delete sends only the key, @Action, @UserName and the two outputs, and no
                ' @PropertyID.
                If Action <> Actions.Delete Then
                    ' An empty or Nothing description is left out rather than sent as an empty
                    ' string.
                    If Not String.IsNullOrEmpty(DiscountGroup.DiscountGroupDesc) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountGroupDesc", SqlDbType.NVarChar)).Value = DiscountGroup.DiscountGroupDesc
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' Both output parameters are read back from the command after
                ' GetDataSetFromCommand has run.
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                ' The first table of the result is expected to be a one-row status record with
                ' ErrorNumber, ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine and
                ' ErrorMessage columns.
                ds = GetDataSetFromCommand(sqlComm)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' CInt on a DBNull or non-numeric ErrorNumber throws, which goes to
                            ' the Catch and is rethrown instead of returning False.
                            ErrorNum = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ErrorNum = 0 Then
                                ' Both parameters were added above, so Contains is always true
                                ' here and the deciding test is the value. For example, an update
                                ' that matches no row returns @RowCount = 0, which produces a
                                ' warning and False even though ErrorNumber is 0.
                                If sqlComm.Parameters.Contains("@RowCount") AndAlso CInt(sqlComm.Parameters("@RowCount").Value) > 0 Then
                                    ' The new key is copied into the caller's object only on Add,
                                    ' so after the call DiscountGroup.DiscountGroupID holds the
                                    ' inserted row's ID.
                                    If Action = Actions.Add AndAlso sqlComm.Parameters.Contains("@Identity") Then DiscountGroup.DiscountGroupID = CInt(sqlComm.Parameters("@Identity").Value)
                                    Return True
                                Else
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    Return False
                                End If
                            Else
                                ' A non-zero ErrorNumber logs every status column in one line and
                                ' returns False. If any of those columns is DBNull, CStr throws
                                ' and the exception path runs instead.
                                _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Groups"}, DiscountsDAL. ErrorNumer:{CStr(ds.Tables(0).Rows(0)("ErrorNumber"))}, Severity:{CStr(ds.Tables(0).Rows(0)("ErrorSeverity"))}, State:{CStr(ds.Tables(0).Rows(0)("ErrorState"))}, Procedure:{CStr(ds.Tables(0).Rows(0)("ErrorProcedure"))}, Line:{CStr(ds.Tables(0).Rows(0)("ErrorLine"))}, Message:{CStr(ds.Tables(0).Rows(0)("ErrorMessage"))} ")

                                Return False
                            End If
                        Else
                            ' The procedure returned a table with no status row, which is treated
                            ' as failure rather than success.
                            _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Groups"}, DiscountsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")

                            Return False
                        End If
                    Else
                        _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Groups"}, DiscountsDAL. DS.Tables = 0, expecting > 0 ")

                        Return False
                    End If
                Else
                    _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Groups"}, DiscountsDAL. DS variable is nothing")

                    Return False
                End If
            Catch ex As Exception
                ' Reported failures return False, but any exception (connection, conversion,
                ' procedure error raised to the client) is logged here and rethrown to the caller.
                _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Groups"}, DiscountsDAL.", ex)

                Throw
            Finally
                ' The command and DataSet are released on every path, including the early Returns
                ' inside the Try.
                If sqlComm IsNot Nothing Then sqlComm.Dispose() : sqlComm = Nothing
                If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
            End Try
        End Function

        Public Function AddUpdateOrDeleteDiscountReason(DiscountReason As DiscountReason, Action As Integer, UserName As String) As Boolean
            Dim sqlComm As SqlClient.SqlCommand
            Dim ErrorNum As Integer
            Dim ds As DataSet

            Try

                sqlComm = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteDiscountReasons")
                sqlComm.CommandType = CommandType.StoredProcedure

                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountReasonID", SqlDbType.Int)).Value = DiscountReason.DiscountReasonID

                If Action <> Actions.Delete Then
                    If Not String.IsNullOrEmpty(DiscountReason.DiscountReasonDesc) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountReasonDesc", SqlDbType.NVarChar)).Value = DiscountReason.DiscountReasonDesc
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                Else
                    ' On Delete an empty @DiscountReasonDesc is still sent, unlike the group and
                    ' company deletes, which send no description at all.
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountReasonDesc", SqlDbType.NVarChar)).Value = String.Empty
                End If

                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                ds = GetDataSetFromCommand(sqlComm)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ErrorNum = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ErrorNum = 0 Then
                                If sqlComm.Parameters.Contains("@RowCount") AndAlso CInt(sqlComm.Parameters("@RowCount").Value) > 0 Then
                                    ' Writes the new key into the caller's DiscountReason only
                                    ' when the action is Add and the row count was positive.
                                    If Action = Actions.Add AndAlso sqlComm.Parameters.Contains("@Identity") Then DiscountReason.DiscountReasonID = CInt(sqlComm.Parameters("@Identity").Value)
                                    Return True
                                Else
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    Return False
                                End If
                            Else
                                _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Reasons"}, DiscountsDAL. ErrorNumer:{CStr(ds.Tables(0).Rows(0)("ErrorNumber"))}, Severity:{CStr(ds.Tables(0).Rows(0)("ErrorSeverity"))}, State:{CStr(ds.Tables(0).Rows(0)("ErrorState"))}, Procedure:{CStr(ds.Tables(0).Rows(0)("ErrorProcedure"))}, Line:{CStr(ds.Tables(0).Rows(0)("ErrorLine"))}, Message:{CStr(ds.Tables(0).Rows(0)("ErrorMessage"))} ")

                                Return False
                            End If
                        Else
                            _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Reasons"}, DiscountsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")

                            Return False
                        End If
                    Else
                        _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Reasons"}, DiscountsDAL. DS.Tables = 0, expecting > 0 ")

                        Return False
                    End If
                Else
                    _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Reasons"}, DiscountsDAL. DS variable is nothing")

                    Return False
                End If
            Catch ex As Exception
                _log.Error($"An error ocurred on method {"AddUpdateOrDeleteDiscount_Reasons"}, DiscountsDAL.", ex)

                Throw
            Finally
                If sqlComm IsNot Nothing Then sqlComm.Dispose() : sqlComm = Nothing
                If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
            End Try
        End Function
#End Region

#Region "Discount Company"
        ''' <summary>
        ''' Company version of the shared write contract. It sends the full contact record on Add or
        ''' update, and only the key on Delete.
        ''' </summary>
        Public Function AddUpdateOrDeleteDiscountCompany(DiscountCompany As DiscountCompany, Action As Integer, UserName As String) As Boolean
            Dim sqlComm As SqlClient.SqlCommand
            Dim ErrorNum As Integer
            Dim ds As DataSet

            Try

                sqlComm = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteDiscountCompanies")
                sqlComm.CommandType = CommandType.StoredProcedure

                ' The key is sent for every action. On Add the procedure reports the real ID
                ' through @Identity, and that value is copied back at the end.
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountCompanyID", SqlDbType.Int)).Value = DiscountCompany.DiscountCompanyID

                If Action <> Actions.Delete Then
                    If Not String.IsNullOrEmpty(DiscountCompany.CompanyName) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@CompanyName", SqlDbType.NVarChar)).Value = DiscountCompany.CompanyName

                    If Action = Actions.Add Then
                        ' On Add the creation time is stamped from the local clock. On any other
                        ' non-delete action the object's stored CreationDateTime is sent back, so
                        ' an update keeps the original value.
                        sqlComm.Parameters.Add(New SqlClient.SqlParameter("@CreationDateTime", SqlDbType.DateTime)).Value = Now
                    Else
                        sqlComm.Parameters.Add(New SqlClient.SqlParameter("@CreationDateTime", SqlDbType.DateTime)).Value = DiscountCompany.CreationDateTime
                    End If

                    ' Each optional text field is sent only when it has content, so blank fields
                    ' in the object add no parameter.
                    If Not String.IsNullOrEmpty(DiscountCompany.AddressLine1) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@AddressLine1", SqlDbType.NVarChar)).Value = DiscountCompany.AddressLine1
                    If Not String.IsNullOrEmpty(DiscountCompany.AddressLine2) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@AddressLine2", SqlDbType.NVarChar)).Value = DiscountCompany.AddressLine2
                    If Not String.IsNullOrEmpty(DiscountCompany.City) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@City", SqlDbType.NVarChar)).Value = DiscountCompany.City
                    If Not String.IsNullOrEmpty(DiscountCompany.StateAbbrev) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@StateAbbrev", SqlDbType.NVarChar)).Value = DiscountCompany.StateAbbrev
                    If Not String.IsNullOrEmpty(DiscountCompany.PostalCode) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PostalCode", SqlDbType.NVarChar)).Value = DiscountCompany.PostalCode
                    If Not String.IsNullOrEmpty(DiscountCompany.PrimaryPhone) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PrimaryPhone", SqlDbType.NVarChar)).Value = DiscountCompany.PrimaryPhone
                    If Not String.IsNullOrEmpty(DiscountCompany.SecondaryPhone) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@SecondaryPhone", SqlDbType.NVarChar)).Value = DiscountCompany.SecondaryPhone
                    If Not String.IsNullOrEmpty(DiscountCompany.Email) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Email", SqlDbType.NVarChar)).Value = DiscountCompany.Email

                    ' The Boolean is sent explicitly as 1 or 0 on every non-delete action, so
                    ' False is stored rather than omitted.
                    If DiscountCompany.IsPayAtActivation Then
                        sqlComm.Parameters.Add(New SqlClient.SqlParameter("@IsPayAtActivation", SqlDbType.Bit)).Value = 1
                    Else
                        sqlComm.Parameters.Add(New SqlClient.SqlParameter("@IsPayAtActivation", SqlDbType.Bit)).Value = 0
                    End If

                    If Not String.IsNullOrEmpty(DiscountCompany.POCName) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@POCName", SqlDbType.NVarChar)).Value = DiscountCompany.POCName
                    ' The PropertyID setting is read only on the non-delete path, so company
                    ' deletes carry no property parameter.
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

                ds = GetDataSetFromCommand(sqlComm)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ErrorNum = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ErrorNum = 0 Then
                                If sqlComm.Parameters.Contains("@RowCount") AndAlso CInt(sqlComm.Parameters("@RowCount").Value) > 0 Then
                                    ' On Add, DiscountCompany.DiscountCompanyID is overwritten
                                    ' with the inserted key.
                                    If Action = Actions.Add AndAlso sqlComm.Parameters.Contains("@Identity") Then DiscountCompany.DiscountCompanyID = CInt(sqlComm.Parameters("@Identity").Value)
                                    Return True
                                Else
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    Return False
                                End If
                            Else
                                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscountCompany)}, DiscountsDAL. ErrorNumer:{CStr(ds.Tables(0).Rows(0)("ErrorNumber"))}, Severity:{CStr(ds.Tables(0).Rows(0)("ErrorSeverity"))}, State:{CStr(ds.Tables(0).Rows(0)("ErrorState"))}, Procedure:{CStr(ds.Tables(0).Rows(0)("ErrorProcedure"))}, Line:{CStr(ds.Tables(0).Rows(0)("ErrorLine"))}, Message:{CStr(ds.Tables(0).Rows(0)("ErrorMessage"))} ")

                                Return False
                            End If
                        Else
                            _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscountCompany)}, DiscountsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")

                            Return False
                        End If
                    Else
                        _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscountCompany)}, DiscountsDAL. DS.Tables = 0, expecting > 0 ")

                        Return False
                    End If
                Else
                    _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscountCompany)}, DiscountsDAL. DS variable is nothing")

                    Return False
                End If
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscountCompany)}, DiscountsDAL.", ex)

                Throw
            Finally
                If sqlComm IsNot Nothing Then sqlComm.Dispose() : sqlComm = Nothing
                If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
            End Try
        End Function

#End Region

        ''' <summary>
        ''' Active and ManuallySelectable are strings so that an empty value can mean "no filter". A
        ''' non-empty value goes through CBool: for example "True" or "1" sends 1, while "False" or
        ''' "0" sends 0. Text such as "yes" cannot convert, so the Catch logs it and returns
        ''' Nothing.
        ''' </summary>
        Public Function RetrieveDiscounts(Optional ByVal Active As String = "", Optional ByVal ManuallySelectable As String = "", Optional conn As SqlClient.SqlConnection = Nothing, Optional ConnectionString As String = "") As List(Of Discount)
            Dim l_Discount = New List(Of Discount)
            Dim ds As DataSet
            Dim sqlcomm As SqlClient.SqlCommand

            Try
                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscounts")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()

                If Not String.IsNullOrEmpty(Active) Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@JustActive", SqlDbType.Bit)).Value = CBool(Active)
                If Not String.IsNullOrEmpty(ManuallySelectable) Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@ManuallySelectable", SqlDbType.Bit)).Value = CBool(ManuallySelectable)

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' A supplied connection takes precedence. Without one, a new connection is built
                ' from ConnectionString.
                If conn Is Nothing Then conn = New SqlClient.SqlConnection(ConnectionString)
                sqlcomm.Connection = conn

                ' If the DataSet is Nothing or has no tables, the empty list created at the start
                ' is returned, so an empty result and an error (Nothing) stay distinct.
                ds = GetDataSetFromCommand(sqlcomm)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        ' Only the first table is converted; any further result sets are ignored.
                        l_Discount = ConnectionHelper.ConvertToList(Of Discount)(ds.Tables(0))
                    End If
                End If

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscounts)}, RatesHandler.", ex)
                Return Nothing

            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
                If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
            End Try

            Return l_Discount
        End Function


        ''' <summary>
        ''' Looks up discounts by scan code through the same procedure as RetrieveDiscounts and
        ''' returns a list. It has no connection-string fallback; a connection is used only when one
        ''' is passed.
        ''' </summary>
        Public Function RetrieveDiscountByScanCode(ScanCode As String, Optional conn As SqlClient.SqlConnection = Nothing) As List(Of Discount)
            Dim l_Discount = New List(Of Discount)
            Dim ds As DataSet
            Dim sqlcomm As SqlClient.SqlCommand

            Try
                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscounts")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()

                ' The scan code is the only filter besides the optional property, so no active or
                ' manually-selectable filtering is requested.
                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@ScanCode", SqlDbType.NVarChar)).Value = ScanCode

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' When no connection is passed, the command reaches the helper with none attached.
                If conn IsNot Nothing Then sqlcomm.Connection = conn

                ds = GetDataSetFromCommand(sqlcomm)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        l_Discount = ConnectionHelper.ConvertToList(Of Discount)(ds.Tables(0))
                    End If
                End If

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountByScanCode)}, RatesHandler.", ex)
                Return Nothing

            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
                If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
            End Try

            Return l_Discount
        End Function
        'DiscountSold

        Public Function RetrieveDiscountSold(Optional DiscountIssueID As Integer = -1, Optional ValidationID As Integer = -1, Optional conn_str As String = "") As DiscountSold
            ' Only one key is sent. DiscountIssueID wins over ValidationID: for example (5, 9)
            ' sends only @DiscountIssueID = 5, and (-1, 9) sends only @ValidationID = 9. With both
            ' at -1 the query is skipped and Nothing is returned.
            Dim oDiscount As New DiscountSold
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscountsSold")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()

                If DiscountIssueID <> -1 Then
                    sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@DiscountIssueID", SqlDbType.Int)).Value = DiscountIssueID
                ElseIf ValidationID <> -1 Then
                    sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@ValidationID", SqlDbType.Int)).Value = ValidationID
                End If

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' The non-short-circuit And evaluates both comparisons, which is harmless here
                ' because both are plain integers.
                If DiscountIssueID = -1 And ValidationID = -1 Then
                    oDiscount = Nothing
                Else

                    ' The connection string is passed to the helper, unlike most reads in this
                    ' class, which leave the connection unset or build their own.
                    oDiscount = GetItemFromCommand(Of DiscountSold)(sqlcomm, conn_str)
                End If

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountSold)}, RatesHandler.", ex)
                Return Nothing

            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try

            Return oDiscount
        End Function

        ''' <summary>
        ''' Lists every sold batch, with only the optional property filter. An empty list means no
        ''' rows, and Nothing means an exception was logged.
        ''' </summary>
        Public Function RetrieveDiscountsSold() As List(Of DiscountSold)
            Dim l_Discount = New List(Of DiscountSold)
            Dim ds As DataSet
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscountsSold")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ds = GetDataSetFromCommand(sqlcomm)


                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        l_Discount = ConnectionHelper.ConvertToList(Of DiscountSold)(ds.Tables(0))
                    End If
                End If

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountSold)}, RatesHandler.", ex)
                Return Nothing

            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
                If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
            End Try

            Return l_Discount
        End Function

        ''' <summary>
        ''' Returns one more than the scalar the procedure reports. For example "41" gives 42. An
        ''' empty result or an exception both fall back to "0", which gives 1.
        ''' </summary>
        Public Function GetNextValidationNumber(Optional conn_string As String = "") As Integer
            Dim ValidationNumber As String
            Dim sqlcomm As SqlClient.SqlCommand

            Try
                sqlcomm = New SqlClient.SqlCommand("prk.GetNextValidationNumber")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' The scalar comes back as a string. An empty string is normalised to "0" before
                ' parsing.
                ValidationNumber = GetValueFromCommand(sqlcomm, conn_string)
                If ValidationNumber = String.Empty Then
                    ValidationNumber = "0"
                End If

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(GetNextValidationNumber)}, RatesHandler.", ex)
                ValidationNumber = CStr(0)
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try

            ' Val reads the leading numeric part of the string (for example "12abc" gives 12), and
            ' the Double result is converted to Integer on return.
            Return Val(ValidationNumber) + 1
        End Function

        Public Function RetrieveTicketDiscounts(ParkingTransID As Long, Optional conn_string As String = "", Optional conn As SqlClient.SqlConnection = Nothing) As List(Of TicketDiscountInformation)
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("val.RetrieveTicketDiscounts")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()
                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = ParkingTransID

                If conn Is Nothing Then conn = New SqlClient.SqlConnection(conn_string)
                sqlcomm.Connection = conn

                Return GetListFromCommand(Of TicketDiscountInformation)(sqlcomm)

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveTicketDiscounts)}, RatesHandler.", ex)
                Return Nothing

            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Same query as RetrieveTicketDiscounts, but it never builds a connection. Without conn,
        ''' the command has none attached. Its error log message names RetrieveTicketDiscounts.
        ''' </summary>
        Public Function RetrieveTicketDiscountsUsingConn(ParkingTransID As Long, Optional conn As SqlClient.SqlConnection = Nothing) As List(Of TicketDiscountInformation)
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("val.RetrieveTicketDiscounts")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()
                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = ParkingTransID

                If conn IsNot Nothing Then sqlcomm.Connection = conn

                Return GetListFromCommand(Of TicketDiscountInformation)(sqlcomm)

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveTicketDiscounts)}, RatesHandler.", ex)
                Return Nothing

            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Records a ticket's discounts one by one. For each entry it looks the discount up by ID,
        ''' creates it if it is missing, and then writes the applied amount against the ticket. All
        ''' three commands share one connection. It returns True only if every per-discount write
        ''' returned "1". If a discount must be created, aui is dereferenced without a null check,
        ''' so the caller must supply it in that case.
        ''' </summary>
        Public Function UpdateTicketDiscounts(lParkingTransID As Long, Discounts As List(Of TicketDiscountInformation), aui As AuthenticatedUserInformation, Optional conn As SqlClient.SqlConnection = Nothing, Optional ConnectionString As String = "") As Boolean
            Dim RetVal As Boolean = False
            Dim sqlCommTD As SqlClient.SqlCommand

            Try

                Dim sqlcommD As SqlClient.SqlCommand
                Dim sqlCommRetrieve As SqlClient.SqlCommand
                Dim Discount As Discount
                Dim DiscountID As Integer = 0

                ' The three commands are built once and reused on every iteration, so their
                ' parameter collections are cleared before each use.
                sqlCommRetrieve = New SqlClient.SqlCommand("prk.RetrieveDiscounts")
                sqlCommRetrieve.CommandType = CommandType.StoredProcedure

                sqlcommD = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteDiscounts")
                sqlcommD.CommandType = CommandType.StoredProcedure

                sqlCommTD = New SqlClient.SqlCommand("val.UpdateTicketDiscountAmount")
                sqlCommTD.CommandType = CommandType.StoredProcedure

                ' A caller's connection takes precedence; otherwise one is built from
                ' ConnectionString and shared by the lookup, the create and the amount update.
                If conn Is Nothing Then conn = New SqlClient.SqlConnection(ConnectionString)
                sqlCommRetrieve.Connection = conn
                sqlcommD.Connection = conn
                sqlCommTD.Connection = conn
                ' With no discounts, a single amount update is still sent with DiscountID -1,
                ' amount 0 and an empty number, so the ticket is written even when nothing is
                ' applied.
                If Discounts.Count = 0 Then
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = lParkingTransID
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountID", SqlDbType.Int)).Value = -1
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountAmount", SqlDbType.Money)).Value = 0
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountNumber", SqlDbType.NVarChar, 23)).Value = ""
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountIssueID", SqlDbType.Int)).Value = 0
                    If aui IsNot Nothing Then
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = aui.Username
                    End If
                    ' The scalar is compared as a string, and the failure flag is set only when
                    ' the result sorts before "0".
                    If GetValueFromCommand(sqlCommTD) < "0" Then RetVal = True

                End If
                ' Each entry is processed even after an earlier one has failed, because RetVal
                ' only records the failure and the loop continues.
                For idx As Integer = 0 To Discounts.Count - 1
                    ' Resetting to 0 stops an ID created for the previous entry from being reused
                    ' for this one.
                    DiscountID = 0
                    sqlCommRetrieve.Parameters.Clear()
                    sqlCommRetrieve.Parameters.Add(New SqlClient.SqlParameter("@DiscountID", SqlDbType.Int)).Value = Discounts(idx).DiscountID
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then sqlCommRetrieve.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                    ' Looks up the entry's DiscountID with the same procedure RetrieveDiscount
                    ' uses. Nothing means no such discount exists yet, and that triggers the
                    ' create branch.
                    Discount = GetItemFromCommand(Of Discount)(sqlCommRetrieve)
                    If Discount Is Nothing Then
                        sqlcommD.Parameters.Clear()
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@DiscountGroupID", SqlDbType.Int)).Value = Discounts(idx).DiscountGroupID
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@DiscountDesc", SqlDbType.NVarChar, 50)).Value = Discounts(idx).DiscountDesc
                        ' A configured flat fee of 0 is sent as NULL rather than 0, and the
                        ' percentage below follows the same rule.
                        If Discounts(idx).ConfigFlatFee = 0 Then
                            sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@DiscountFlatFee", SqlDbType.Money)).Value = DBNull.Value
                        Else
                            sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@DiscountFlatFee", SqlDbType.Money)).Value = Discounts(idx).ConfigFlatFee
                        End If

                        If Discounts(idx).ConfigPercentage = 0 Then
                            sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@DiscountPercentage", SqlDbType.Decimal)).Value = DBNull.Value
                        Else
                            sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@DiscountPercentage", SqlDbType.Decimal)).Value = Discounts(idx).ConfigPercentage
                        End If
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@DiscountRateID", SqlDbType.Int)).Value = Discounts(idx).ConfigRateID

                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@DiscountComplimentaryHours", SqlDbType.SmallInt)).Value = Discounts(idx).ConfigComplimentaryHours
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@Notes", SqlDbType.NVarChar, 200)).Value = Discounts(idx).Notes

                        'NEW DISCOUNTS. WE NEED TO INCLUDE SCANNUMBER
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@ScanNumber", SqlDbType.NVarChar, 30)).Value = Discounts(idx).ScanNumber

                        ' New discounts created here are always active and manually selectable,
                        ' with zero estimated value and zero valid hours, whatever the incoming
                        ' entry holds.
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@IsActive", SqlDbType.Bit)).Value = True
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@IsManuallySelectable", SqlDbType.Bit)).Value = True
                        ' aui is used here without the null check applied elsewhere in this
                        ' method.
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@CreatedByUserID", SqlDbType.Int)).Value = aui.UserID
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@EstimatedValue", SqlDbType.Money)).Value = 0
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@ValidHours", SqlDbType.Int)).Value = 0
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Actions.Add
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                        sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = aui.Username

                        _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                        If _PropertyID > 1 Then sqlcommD.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                        ' The create procedure's scalar is taken as the new discount ID. If it
                        ' cannot be converted to an integer, the exception is logged and rethrown.
                        DiscountID = CInt(GetValueFromCommand(sqlcommD))
                    End If

                    sqlCommTD.Parameters.Clear()
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", SqlDbType.BigInt)).Value = lParkingTransID
                    ' If no discount was created, the entry's own DiscountID is used. Otherwise
                    ' the new ID replaces it, for example an entry with DiscountID 0 whose create
                    ' returned 57 is recorded as 57.
                    If DiscountID = 0 Then
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountID", SqlDbType.Int)).Value = Discounts(idx).DiscountID
                    Else
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountID", SqlDbType.Int)).Value = DiscountID
                    End If
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountAmount", SqlDbType.Money)).Value = Discounts(idx).ActualAmount
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountNumber", SqlDbType.NVarChar, 23)).Value = DBHelper.CheckSqlString(Discounts(idx).DiscountNumber)
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountIssueID", SqlDbType.Int)).Value = Discounts(idx).DiscountIssueID
                    ' The online-validation flag is sent only when true, so false entries carry no
                    ' parameter at all.
                    If Discounts(idx).IsFromOnlineValidations = True Then
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@IsFromOnlineValidations", SqlDbType.Bit)).Value = Discounts(idx).IsFromOnlineValidations
                    End If
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@Cash_TransactionID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Discounts(idx).Cash_TransactionID)
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@CreditCard_TransactionID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Discounts(idx).CreditCard_TransactionID)
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@MobilePayment_TransactionID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Discounts(idx).MobilePayment_TransactionID)
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@PlayerCard_TransactionID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Discounts(idx).PlayerCard_TransactionID)
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@Posting_TransactionID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(Discounts(idx).Posting_TransactionID)
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@Eftpos_TransactionID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(Discounts(idx).Eftpos_TransactionID)
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@Comp_TransactionID", SqlDbType.BigInt)).Value = DBHelper.CheckSqlBigInt(Discounts(idx).Comp_TransactionID)
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@RecordedUserID", SqlDbType.Int)).Value = DBHelper.CheckSqlInt(Discounts(idx).RecordedUserID)
                    sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@RecordedDatetime", SqlDbType.NVarChar, 23)).Value = DBHelper.CheckSqlDateTime(Discounts(idx).RecordedDatetime)
                    If Not String.IsNullOrEmpty(Discounts(idx).CostCenter) Then
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@CostCenter", SqlDbType.NVarChar)).Value = Discounts(idx).CostCenter
                    End If
                    If Not String.IsNullOrEmpty(Discounts(idx).CostCenterDescription) Then
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@CostCenterDescription", SqlDbType.NVarChar)).Value = Discounts(idx).CostCenterDescription
                    End If
                    If Not String.IsNullOrEmpty(Discounts(idx).CustomerMRN) Then
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@CustomerMRN", SqlDbType.NVarChar)).Value = Discounts(idx).CustomerMRN
                    End If
                    ' Only reason IDs above zero are sent, and each one that is sent is logged at
                    ' info level.
                    If Not String.IsNullOrEmpty(Discounts(idx).DiscountReasonID) Then
                        If Discounts(idx).DiscountReasonID > 0 Then
                            _log.Info($"Discounts(idx).DiscountReasonID = {Discounts(idx).DiscountReasonID}")
                            sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountReasonID", SqlDbType.Int)).Value = Discounts(idx).DiscountReasonID
                        End If
                    End If
                    If Not String.IsNullOrEmpty(Discounts(idx).DiscountReasonFreeText) Then
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountReasonFreeText", SqlDbType.NVarChar)).Value = Discounts(idx).DiscountReasonFreeText
                    End If
                    ' The printed-record link is sent only for positive IDs, so 0 or negative
                    ' values add no parameter.
                    If Discounts(idx).DiscountSoldPrintedID > 0 Then
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@DiscountSoldPrintedID", SqlDbType.BigInt)).Value = Discounts(idx).DiscountSoldPrintedID
                    End If

                    ' @UserName falls back to "None" when there is no user or the username is
                    ' empty, so the procedure always receives a value.
                    If aui IsNot Nothing Then
                        If Not String.IsNullOrEmpty(aui.Username) Then
                            sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = aui.Username
                        Else
                            sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = "None"
                        End If
                    Else
                        sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = "None"
                    End If

                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then sqlCommTD.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                    ' Any result other than "1" marks this entry as failed. Once set, the flag is
                    ' never cleared.
                    If GetValueFromCommand(sqlCommTD) <> "1" Then RetVal = True

                Next idx

            Catch ex As Exception
                ' The log line names the declaring type and the method through reflection instead
                ' of a hard-coded string.
                _log.Error($"An error Ocurred. {Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName} - {Reflection.MethodBase.GetCurrentMethod.Name}", ex)
                Throw
            Finally
                If sqlCommTD IsNot Nothing Then sqlCommTD.Dispose() : sqlCommTD = Nothing
            End Try

            ' The flag records failure, so it is inverted here. For example, results "1", "0", "1"
            ' set RetVal at the second entry and the method returns False.
            Return Not RetVal
        End Function

        ''' <summary>
        ''' Fetches one discount by ID. A passed connection wins over ConnectionString, and with
        ''' neither the command is left without a connection. Returns Nothing on an exception;
        ''' otherwise returns whatever the helper produced, which replaces the instance created on
        ''' the next line.
        ''' </summary>
        Public Function RetrieveDiscount(DiscountID As Integer, Optional conn As SqlClient.SqlConnection = Nothing, Optional ConnectionString As String = "") As Discount
            Dim Discount As New Discount
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscounts")
                If conn IsNot Nothing Then
                    sqlcomm.Connection = conn
                ElseIf Not String.IsNullOrEmpty(ConnectionString) Then
                    sqlcomm.Connection = New SqlClient.SqlConnection(ConnectionString)
                End If

                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()
                sqlcomm.Parameters.Add("@DiscountID", SqlDbType.Int).Value = DiscountID

                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                Discount = GetItemFromCommand(Of Discount)(sqlcomm)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscount)}, RatesHandler.", ex)
                Return Nothing
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try

            Return Discount
        End Function

        Public Function RetrieveDiscountValidation(ValidationID As Integer, Optional conn_str As String = "") As Discount
            Dim Discount As New Discount
            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscountValidation")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()
                sqlcomm.Parameters.Add("@ValidationID", SqlDbType.Int).Value = ValidationID

                ' The connection string is passed through to the helper.
                Discount = GetItemFromCommand(Of Discount)(sqlcomm, conn_str)
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountValidation)}, RatesHandler.", ex)
                Return Nothing
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try

            Return Discount
        End Function

        ''' <summary>
        ''' The parameter's SQL type is inferred from the string value because no SqlDbType is
        ''' given. The scalar is converted to Boolean on assignment: "True" or "1" become True, and
        ''' a value that cannot convert raises an error, which is logged and rethrown.
        ''' </summary>
        Public Function IsValidationUsed(ValidationScan As String, Optional conn_str As String = "") As Boolean
            Dim RetVal As Boolean = False
            Dim sqlcomm As SqlClient.SqlCommand = Nothing

            Try

                sqlcomm = New SqlClient.SqlCommand("val.IsValidationUsed_v2")
                sqlcomm.CommandType = CommandType.StoredProcedure

                sqlcomm.Parameters.Clear()
                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@ValidationScan", ValidationScan))
                RetVal = GetValueFromCommand(sqlcomm, conn_str)

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(IsValidationUsed)}, DiscountsDAL.", ex)
                Throw
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try

            Return RetVal
        End Function

        ''' <summary>
        ''' Sends the two range bounds and converts the procedure's scalar to Boolean. There is no
        ''' connection override and no property filter, and conversion or database errors are logged
        ''' and rethrown.
        ''' </summary>
        Public Function IsValidationRangeValid(RangeStart As Long, RangeEnd As Long) As Boolean
            Dim RetVal As Boolean = False
            Dim sqlcomm As SqlClient.SqlCommand = Nothing

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.IsValidationRangeValid")
                sqlcomm.CommandType = CommandType.StoredProcedure

                sqlcomm.Parameters.Clear()
                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@RangeStart", SqlDbType.BigInt)).Value = RangeStart
                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@RangeEnd", SqlDbType.BigInt)).Value = RangeEnd
                RetVal = GetValueFromCommand(sqlcomm)

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(IsValidationRangeValid)}, DiscountsDAL.", ex)
                Throw
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try

            Return RetVal
        End Function

        Public Function AddUpdateOrDeleteDiscounts(Discount As Discount, Action As Integer, Username As String) As Boolean
            Dim sqlComm As SqlClient.SqlCommand
            Dim ErrorNum As Integer
            Dim ds As DataSet

            Try

                sqlComm = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteDiscounts")
                sqlComm.CommandType = CommandType.StoredProcedure

                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountID", SqlDbType.Int)).Value = Discount.DiscountID
                ' The group ID is sent for every action, including Delete, alongside the key.
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountGroupID", SqlDbType.Int)).Value = Discount.DiscountGroupID

                If Action <> Actions.Delete Then
                    If Not String.IsNullOrEmpty(Discount.DiscountDesc) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountDesc", SqlDbType.NVarChar)).Value = Discount.DiscountDesc
                    ' MinValue is treated as "not set" for the numeric fields. For example, a
                    ' DiscountFlatFee of Decimal.MinValue adds no @DiscountFlatFee, while 0 is
                    ' sent as 0.
                    If Discount.DiscountFlatFee <> Decimal.MinValue Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountFlatFee", SqlDbType.Money)).Value = Discount.DiscountFlatFee
                    If Discount.DiscountPercentage <> Decimal.MinValue Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountPercentage", SqlDbType.Decimal)).Value = Discount.DiscountPercentage
                    If Discount.DiscountRateID <> Integer.MinValue Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountRateID", SqlDbType.Int)).Value = Discount.DiscountRateID
                    If Discount.DiscountComplimentaryHours <> Decimal.MinValue Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountComplimentaryHours", SqlDbType.Decimal)).Value = Discount.DiscountComplimentaryHours
                    If Not String.IsNullOrEmpty(Discount.Notes) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Notes", SqlDbType.NVarChar)).Value = Discount.Notes
                    'NEW DISCOUNTS. WE CAN NOT RETURN DISCOUNTS BY SCAN CODE WITHOUT THE SCAN CODE INSERTED
                    If Not String.IsNullOrEmpty(Discount.ScanNumber) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ScanNumber", SqlDbType.NVarChar)).Value = Discount.ScanNumber
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@IsActive", SqlDbType.Bit)).Value = Discount.IsActive
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@IsManuallySelectable", SqlDbType.Bit)).Value = Discount.IsManuallySelectable
                    ' Non-positive ValidHours are sent as 0. For example -5 or 0 send 0, and 8
                    ' sends 8.
                    If Discount.ValidHours > 0 Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ValidHours", SqlDbType.Int)).Value = Discount.ValidHours Else sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ValidHours", SqlDbType.Int)).Value = 0

                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@RequirePlayerCard", SqlDbType.Bit)).Value = Discount.RequirePlayerCard

                    ' The creation time is stamped from the local clock only on Add, and updates
                    ' send none.
                    If Action = Actions.Add Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@CreateDateTime", SqlDbType.DateTime)).Value = Now
                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    If Not String.IsNullOrEmpty(Discount.SelfParkingCode) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@SelfParkingCode", SqlDbType.NVarChar)).Value = Discount.SelfParkingCode
                    ' @ScanCode is sent on every non-delete action, even when empty, unlike
                    ' ScanNumber and SelfParkingCode, which are sent only when they have content.
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ScanCode", SqlDbType.NVarChar)).Value = Discount.ScanCode

                End If
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = Username

                ds = GetDataSetFromCommand(sqlComm)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ErrorNum = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ErrorNum = 0 Then
                                If sqlComm.Parameters.Contains("@RowCount") AndAlso CInt(sqlComm.Parameters("@RowCount").Value) > 0 Then
                                    If Action = Actions.Add AndAlso sqlComm.Parameters.Contains("@Identity") Then Discount.DiscountID = CInt(sqlComm.Parameters("@Identity").Value)
                                    Return True
                                Else
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    Return False
                                End If
                            Else
                                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscounts)}, DiscountsDAL. ErrorNumer:{CStr(ds.Tables(0).Rows(0)("ErrorNumber"))}, Severity:{CStr(ds.Tables(0).Rows(0)("ErrorSeverity"))}, State:{CStr(ds.Tables(0).Rows(0)("ErrorState"))}, Procedure:{CStr(ds.Tables(0).Rows(0)("ErrorProcedure"))}, Line:{CStr(ds.Tables(0).Rows(0)("ErrorLine"))}, Message:{CStr(ds.Tables(0).Rows(0)("ErrorMessage"))} ")

                                Return False
                            End If
                        Else
                            _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscounts)}, DiscountsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")

                            Return False
                        End If
                    Else
                        _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscounts)}, DiscountsDAL. DS.Tables = 0, expecting > 0 ")

                        Return False
                    End If
                Else
                    _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscounts)}, DiscountsDAL. DS variable is nothing")

                    Return False
                End If
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscounts)}, DiscountsDAL.", ex)

                Throw
            Finally
                If sqlComm IsNot Nothing Then sqlComm.Dispose() : sqlComm = Nothing
                If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
            End Try
        End Function

        Public Function AddUpdateOrDeleteDiscountSold(DiscountSold As DiscountSold, Action As Integer, Username As String) As Boolean
            Dim sqlComm As SqlClient.SqlCommand
            Dim ErrorNum As Integer
            Dim ds As DataSet

            Try

                sqlComm = New SqlClient.SqlCommand("prk.AddUpdateOrDeleteDiscountSold")
                sqlComm.CommandType = CommandType.StoredProcedure

                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountIssueID", SqlDbType.Int)).Value = DiscountSold.DiscountIssueID

                If Action <> Actions.Delete Then
                    If DiscountSold.DiscountCompanyID <> Integer.MinValue Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountCompanyID", SqlDbType.Int)).Value = DiscountSold.DiscountCompanyID
                    If DiscountSold.DiscountID <> Integer.MinValue Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountID", SqlDbType.Int)).Value = DiscountSold.DiscountID

                    ' The sequential-range flag is always sent on non-delete actions, and the
                    ' range fields below decide which numbering data goes with it.
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@UseSequentialRange", SqlDbType.Bit)).Value = DiscountSold.UseSequentialRange

                    If Not String.IsNullOrEmpty(DiscountSold.SequentialNumberPrefix) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@SequentialNumberPrefix", SqlDbType.NVarChar)).Value = DiscountSold.SequentialNumberPrefix
                    'BUG: 1270: If the company buys 20 validations with non-sequential numbers, it takes the values 1-20
                    'incorrectly.
                    'Correction: 20 is not autofilled.
                    If DiscountSold.SequentialNumberStart <> Integer.MinValue Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@SequentialNumberStart", SqlDbType.Int)).Value = DiscountSold.SequentialNumberStart
                    ' Start, end and non-sequential count each use Integer.MinValue as "not set"
                    ' and are omitted in that case, so a batch can carry a range, a count, or
                    ' neither.
                    If DiscountSold.SequentialNumberEnd <> Integer.MinValue Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@SequentialNumberEnd", SqlDbType.Int)).Value = DiscountSold.SequentialNumberEnd
                    If DiscountSold.NonSequentialCount <> Integer.MinValue Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@NonSequentialCount", SqlDbType.Int)).Value = DiscountSold.NonSequentialCount
                    If Not String.IsNullOrEmpty(DiscountSold.Notes) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Notes", SqlDbType.NVarChar)).Value = DiscountSold.Notes
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@AllowMultipleUse", SqlDbType.Bit)).Value = DiscountSold.AllowMultipleUse
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@IsActive", SqlDbType.Bit)).Value = DiscountSold.IsActive
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@SoldByUserID", SqlDbType.Int)).Value = DiscountSold.SoldByUserID
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@SoldDateTime", SqlDbType.DateTime)).Value = DiscountSold.SoldDateTime
                    ' An unset expiration (the default DateTime value) adds no parameter.
                    If DiscountSold.ExpirationDateTime <> Nothing Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ExpirationDateTime", SqlDbType.DateTime)).Value = DiscountSold.ExpirationDateTime
                    ' These time windows are held as strings but sent as DateTime parameters, so
                    ' the conversion happens when the command executes. A value that does not
                    ' parse fails there and is rethrown.
                    If Not String.IsNullOrEmpty(DiscountSold.ValidStartTime) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ValidStartTime", SqlDbType.DateTime)).Value = DiscountSold.ValidStartTime
                    If Not String.IsNullOrEmpty(DiscountSold.ValidEndTime) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ValidEndTime", SqlDbType.DateTime)).Value = DiscountSold.ValidEndTime
                    If Not String.IsNullOrEmpty(DiscountSold.ValidDays) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ValidDays", SqlDbType.NVarChar)).Value = DiscountSold.ValidDays
                    If Not String.IsNullOrEmpty(DiscountSold.ValidGuestTypes) Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ValidGuestTypes", SqlDbType.NVarChar)).Value = DiscountSold.ValidGuestTypes

                    _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                    If _PropertyID > 1 Then sqlComm.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                    ' MaxNumOfUsages is always sent on non-delete actions, whatever value the
                    ' object holds.
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@MaxNumOfUsages", SqlDbType.Int)).Value = DiscountSold.MaxNumOfUsages

                End If
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = Username

                ds = GetDataSetFromCommand(sqlComm)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ErrorNum = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ErrorNum = 0 Then
                                If sqlComm.Parameters.Contains("@RowCount") AndAlso CInt(sqlComm.Parameters("@RowCount").Value) > 0 Then
                                    If Action = Actions.Add AndAlso sqlComm.Parameters.Contains("@Identity") Then DiscountSold.DiscountIssueID = CInt(sqlComm.Parameters("@Identity").Value)
                                    Return True
                                Else
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    Return False
                                End If
                            Else
                                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscounts)}, DiscountsDAL. ErrorNumer:{CStr(ds.Tables(0).Rows(0)("ErrorNumber"))}, Severity:{CStr(ds.Tables(0).Rows(0)("ErrorSeverity"))}, State:{CStr(ds.Tables(0).Rows(0)("ErrorState"))}, Procedure:{CStr(ds.Tables(0).Rows(0)("ErrorProcedure"))}, Line:{CStr(ds.Tables(0).Rows(0)("ErrorLine"))}, Message:{CStr(ds.Tables(0).Rows(0)("ErrorMessage"))} ")

                                Return False
                            End If
                        Else
                            _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscountSold)}, DiscountsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")

                            Return False
                        End If
                    Else
                        _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscountSold)}, DiscountsDAL. DS.Tables = 0, expecting > 0 ")

                        Return False
                    End If
                Else
                    _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscountSold)}, DiscountsDAL. DS variable is nothing")

                    Return False
                End If
            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(AddUpdateOrDeleteDiscountSold)}, DiscountsDAL.", ex)

                Throw
            Finally
                If sqlComm IsNot Nothing Then sqlComm.Dispose() : sqlComm = Nothing
                If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Records printed validations for a sold batch. IncreaseDecrease chooses whether the
        ''' procedure is told "+" or "-". Success depends only on the status row's ErrorNumber being
        ''' 0; no row count or identity is read. Exceptions are logged and rethrown.
        ''' </summary>
        Public Function AddUpdateDiscountSoldPrinter(DiscountIssueID As Integer, HexCode As String, SequentialNumbers As String, Action As Enums.Actions, IncreaseDecrease As Boolean) As Boolean
            Dim ErrorNum As Integer
            Dim ds As DataSet


            Dim sqlComm As SqlClient.SqlCommand
            Try

                sqlComm = New SqlClient.SqlCommand("prk.AddUpdateDiscountSoldPrinted")
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@DiscountIssueID", SqlDbType.Int)).Value = DiscountIssueID
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@HexCode", SqlDbType.NVarChar)).Value = HexCode
                ' The procedure's parameter name is spelled @SequencialNumber, and any change here
                ' must keep that exact spelling.
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@SequencialNumber", SqlDbType.NVarChar)).Value = SequentialNumbers
                If IncreaseDecrease Then
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@IncreaseOrDecrease", SqlDbType.Char)).Value = "+"c
                Else
                    sqlComm.Parameters.Add(New SqlClient.SqlParameter("@IncreaseOrDecrease", SqlDbType.Char)).Value = "-"c
                End If
                ' @ReturnError is always True, and the status row checked below is read from the
                ' returned DataSet.
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@ReturnError", SqlDbType.Bit)).Value = True
                sqlComm.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = Action

                ds = GetDataSetFromCommand(sqlComm)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ErrorNum = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            ' Unlike the AddUpdateOrDelete methods, there is no @RowCount check
                            ' here, so a zero-row outcome with ErrorNumber 0 still returns True.
                            If ErrorNum = 0 Then
                                Return True
                            Else
                                _log.Error($"An error ocurred on method {"AddUpdateDiscountSoldPrinted"}, DiscountsDAL. ErrorNumer:{CStr(ds.Tables(0).Rows(0)("ErrorNumber"))}, Severity:{CStr(ds.Tables(0).Rows(0)("ErrorSeverity"))}, State:{CStr(ds.Tables(0).Rows(0)("ErrorState"))}, Procedure:{CStr(ds.Tables(0).Rows(0)("ErrorProcedure"))}, Line:{CStr(ds.Tables(0).Rows(0)("ErrorLine"))}, Message:{CStr(ds.Tables(0).Rows(0)("ErrorMessage"))} ")

                                Return False
                            End If
                        Else
                            _log.Error($"An error ocurred on method {"AddUpdateDiscountSoldPrinted"}, DiscountsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")

                            Return False
                        End If
                    Else
                        _log.Error($"An error ocurred on method {"AddUpdateDiscountSoldPrinted"}, DiscountsDAL. DS.Tables = 0, expecting > 0 ")

                        Return False
                    End If
                Else
                    _log.Error($"An error ocurred on method {"AddUpdateDiscountSoldPrinted"}, DiscountsDAL. DS variable is nothing")

                    Return False
                End If

            Catch ex As Exception
                _log.Error($"An error ocurred on method {"AddUpdateDiscountSoldPrinted"}, DiscountsDAL.", ex)
                Throw
            Finally
                If sqlComm IsNot Nothing Then sqlComm.Dispose() : sqlComm = Nothing
                If ds IsNot Nothing Then ds.Dispose() : ds = Nothing
            End Try

        End Function

        Public Function RetrieveDiscountSoldPrinted(DiscountIssueID As Integer, ValidationID As Integer, Optional conn_str As String = "") As DiscountSoldPrinted
            Dim oDiscount As New DiscountSoldPrinted

            Dim sqlcomm As SqlClient.SqlCommand

            Try

                sqlcomm = New SqlClient.SqlCommand("prk.RetrieveDiscountsSoldPrinted")
                sqlcomm.CommandType = CommandType.StoredProcedure
                sqlcomm.Parameters.Clear()
                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@DiscountIssueID", SqlDbType.Int)).Value = DiscountIssueID
                sqlcomm.Parameters.Add(New SqlClient.SqlParameter("@ValidationID", SqlDbType.Int)).Value = ValidationID

                oDiscount = GetItemFromCommand(Of DiscountSoldPrinted)(sqlcomm, conn_str)

            Catch ex As Exception
                _log.Error($"An error ocurred on method {NameOf(RetrieveDiscountSoldPrinted)}, DiscountDAL.", ex)
                Return Nothing
            Finally
                If sqlcomm IsNot Nothing Then sqlcomm.Dispose() : sqlcomm = Nothing
            End Try

            Return oDiscount
        End Function

    End Class
End Namespace
