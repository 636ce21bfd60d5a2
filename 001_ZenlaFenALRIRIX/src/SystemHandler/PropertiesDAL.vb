Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace SystemHandler
    ''' <summary>
    ''' Data access for venue records. Lookups return Nothing when nothing matches, while the write
    ''' method reports its outcome as True or False.
    ''' </summary>
    Public Class PropertiesDAL
        Inherits Global.CommonUtilities.GenericDALv2(Of BRAMEVEX_Objects.Properties)

        ''' <summary>
        ''' This function retrieves the properties that exists, If you only want one Property you need to pass any PropertyID > 0 
        ''' </summary>
        ''' <param name="PropertyID">PropertyID > 0 </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RetrieveProperties(Optional PropertyID As Integer = -1) As List(Of BRAMEVEX_Objects.Properties)

            ' The default of -1 means all properties. Any other value, including 0, is sent as a
            ' filter.
            Try
                'create a new SQLCommand
                Using oSQLCommand As New SqlCommand("syst.RetrieveProperties")

                    'Assigns command type
                    oSQLCommand.CommandType = CommandType.StoredProcedure

                    'Add SQLParameter one by one (care with parameters types) SQLCommand, parameterName, SQLDBType , value
                    If Not PropertyID = -1 Then
                        ' The parameter is only added for values other than -1. Leaving it out
                        ' lets the procedure return every property.
                        oSQLCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = CInt(PropertyID)
                    End If

                    'Gets the result of the command to a list of the specific type <T>
                    'Note: This function expects the Properties class has exactly the same properties as the columns (names and data types)
                    Return MyBase.GetListFromCommand(oSQLCommand)

                End Using

            Catch ex As Exception
                ' The exception is logged and rethrown, so callers see failures rather than an
                ' empty list.
                _log.Error($"An error ocurred on method {"RetrieveProperties"}, SystemHandler.", ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' This function retrieve the available properties in central.
        ''' </summary>
        ''' <returns></returns>
        Public Function RetrievePropertiesFromCentral() As List(Of BRAMEVEX_Objects.Properties)
            ' This procedure takes no parameters. Columns must match the Properties members by
            ' name and type, as with the other list calls here.
            Try
                'create a new SQLCommand
                Using oSQLCommand As New SqlCommand("syst.RetrievePropertiesFromCentral")

                    'Assigns command type
                    oSQLCommand.CommandType = CommandType.StoredProcedure

                    'Gets the result of the command to a list of the specific type <T>
                    'Note: This function expects the Properties class has exactly the same properties as the columns (names and data types)
                    Return MyBase.GetListFromCommand(oSQLCommand)

                End Using

            Catch ex As Exception
                _log.Error($"An error ocurred on method {"RetrievePropertiesFromCentral"}, SystemHandler.", ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' This function retrieves the Properties by specific TicketNumber.
        ''' </summary>
        ''' <param name="TicketNumber">TicketNumber</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RetrievePropertyByTicketNumber(TicketNumber As String) As BRAMEVEX_Objects.Properties

            ' This calls the same procedure as RetrieveProperties but filters by @TicketNumber
            ' instead of @PropertyID.
            Try
                'create a new SQLCommand
                Using oSQLCommand As New SqlCommand("syst.RetrieveProperties")

                    'Assigns command type
                    oSQLCommand.CommandType = CommandType.StoredProcedure

                    'Add SQLParameter one by one (care with parameters types) SQLCommand, parameterName, SQLDBType , value
                    oSQLCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@TicketNumber", SqlDbType.NVarChar)).Value = CStr(TicketNumber)

                    'Gets the result of the command to a list of the specific type <T>
                    'Note: This function expects the Properties class has exactly the same properties as the columns (names and data types)
                    Dim Properties As List(Of BRAMEVEX_Objects.Properties) = MyBase.GetListFromCommand(oSQLCommand)

                    If Not Properties Is Nothing Then
                        If Properties.Count > 0 Then
                            ' Only the first row is used when several properties match the ticket.
                            Return Properties(0)
                        Else
                            ' An empty result and a missing list both come back as Nothing.
                            ' Callers cannot tell them apart.
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If

                End Using

            Catch ex As Exception
                _log.Error($"An error ocurred on method {"RetrieveProperties"}, SystemHandler.", ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' This function retrieves the Properties by specific DeviceID.
        ''' </summary>
        ''' <param name="DeviceID">DeviceID</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RetrievePropertyByDeviceID(DeviceID As Integer) As BRAMEVEX_Objects.Properties

            ' Matching follows RetrievePropertyByTicketNumber. The first row wins, and no match
            ' returns Nothing.
            Try
                'create a new SQLCommand
                Using oSQLCommand As New SqlCommand("syst.RetrievePropertyByDeviceID")

                    'Assigns command type
                    oSQLCommand.CommandType = CommandType.StoredProcedure

                    'Add SQLParameter one by one (care with parameters types) SQLCommand, parameterName, SQLDBType , value
                    oSQLCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@DeviceID", SqlDbType.Int)).Value = CInt(DeviceID)

                    'Gets the result of the command to a list of the specific type <T>
                    'Note: This function expects the Properties class has exactly the same properties as the columns (names and data types)
                    Dim Properties As List(Of BRAMEVEX_Objects.Properties) = MyBase.GetListFromCommand(oSQLCommand)

                    If Not Properties Is Nothing Then
                        If Properties.Count > 0 Then
                            Return Properties(0)
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If

                End Using

            Catch ex As Exception
                _log.Error($"An error ocurred on method {"RetrievePropertyByDeviceID"}, SystemHandler.", ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' This function adds a new Property on the database or Updates an existing one or Deletes it
        ''' </summary>
        ''' <param name="Properties">Property object to be modified</param>
        ''' <param name="Action">Action: 1=Add, 2=update, 3=Delete</param>
        ''' <remarks></remarks>
        Public Function AddUpdateOrDeleteProperties(ByRef Properties As BRAMEVEX_Objects.Properties, Action As Integer, UserName As String) As Boolean

            ' This is read from the first row of the first result table. Zero means the procedure
            ' succeeded.
            Dim ErrorNumber As Integer
            Dim resultDataSet As DataSet = Nothing
            'only in ADD action we should get a new id value
            Using oSQLCommand As New SqlCommand("syst.AddUpdateOrDeleteProperties")

                ' The Try sits inside the Using, so the Finally disposes the data set before the
                ' command is disposed.
                Try
                    'Set the CommadType as a StoredProcedure
                    oSQLCommand.CommandType = CommandType.StoredProcedure
                    'Add PropertyID @PropertyID - INT
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = CInt(Properties.PropertyID)
                    ' Action 3 deletes. It sends only the ID, action, user name and output
                    ' parameters.
                    If Not Action = 3 Then
                        'Add PropertyName @PropertyName - NVARCHAR
                        If Not String.IsNullOrEmpty(Properties.PropertyName) Then
                            ' An empty or null name is left out rather than sent as an empty
                            ' string. This method cannot send a blank name.
                            oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@PropertyName", SqlDbType.NVarChar)).Value = CStr(Properties.PropertyName)
                        End If
                        'Add URL @Url - NVARCHAR
                        If Not String.IsNullOrEmpty(Properties.URL) Then
                            ' URL follows the same rule as the name. An empty value is never sent.
                            oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@Url", SqlDbType.NVarChar)).Value = CStr(Properties.URL)
                        End If

                    End If

                    'Add Action @Action - INT
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@Action", SqlDbType.Int)).Value = CInt(Action)
                    'Add RowCount @RowCount - INT (OUTPUT)
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output

                    'Add Identity @Identity - INT (OUTPUT)
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                    'Add UserName @UserName - NVARCHAR
                    oSQLCommand.Parameters.Add(New SqlClient.SqlParameter("@UserName", SqlDbType.NVarChar)).Value = CStr(UserName)

                    'Get the result from the Stored Procedure into a tables collection
                    resultDataSet = MyBase.GetDataSetFromCommand(oSQLCommand)

                    'Check that Stored Procedure returns a valid result and table
                    If Not resultDataSet Is Nothing Then
                        ' A data set with no tables, or a first table with no rows, returns False
                        ' and is logged. It does not throw.
                        If resultDataSet.Tables.Count > 0 Then
                            If resultDataSet.Tables(0).Rows.Count > 0 Then
                                ' A missing ErrorNumber column or a DBNull value throws here. That
                                ' lands in the Catch and is rethrown.
                                ErrorNumber = CInt(resultDataSet.Tables(0).Rows(0).Item("ErrorNumber"))

                                If ErrorNumber = 0 Then
                                    'Check that stored procedure returns the @RowCount parameter
                                    If oSQLCommand.Parameters.Contains("@RowCount") Then
                                        'Validate that Rows Affected > 0
                                        If CInt(oSQLCommand.Parameters("@RowCount").Value) > 0 Then
                                            'Set the result to True
                                            AddUpdateOrDeleteProperties = True

                                            ' Only Add copies the new identity back. Properties is
                                            ' ByRef, so the caller's object receives the new
                                            ' PropertyID.
                                            If Action = 1 Then
                                                'Check that stored procedure return the new ID Value after a ADD action
                                                If oSQLCommand.Parameters.Contains("@Identity") Then
                                                    ' If @Identity comes back as DBNull, CInt throws and
                                                    ' the exception is rethrown to the caller.
                                                    Properties.PropertyID = CInt(oSQLCommand.Parameters("@Identity").Value)
                                                End If
                                            End If

                                        Else
                                            ' Success with zero rows affected counts as a failure
                                            ' to the caller. It is logged only as a warning.
                                            AddUpdateOrDeleteProperties = False
                                            _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")

                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeleteProperties = False
                                    ' The error row must also carry the ErrorSeverity, ErrorState,
                                    ' ErrorProcedure, ErrorLine and ErrorMessage columns. A DBNull
                                    ' in any of them makes CStr throw inside this log call.
                                    _log.Error($"An error ocurred on method {"AddUpdateOrDeleteTax"}, PropertiesDAL. ErrorNumer:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorNumber"))}, Severity:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorSeverity"))}, State:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorState"))}, Procedure:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorProcedure"))}, Line:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorLine"))}, Message:{CStr(resultDataSet.Tables(0).Rows(0).Item("ErrorMessage"))} ")
                                End If
                            Else
                                AddUpdateOrDeleteProperties = False
                                _log.Error($"An error ocurred on method {"AddUpdateOrDeleteProperties"}, PropertiesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")
                            End If
                        Else
                            AddUpdateOrDeleteProperties = False
                            _log.Error($"An error ocurred on method {"AddUpdateOrDeleteProperties"}, PropertiesDAL. DS.Tables = 0, expecting > 0 ")
                        End If
                    Else
                        AddUpdateOrDeleteProperties = False
                        _log.Error($"An error ocurred on method {"AddUpdateOrDeleteProperties"}, PropertiesDAL. DS variable is nothing")
                    End If
                Catch ex As Exception
                    _log.Error($"An error ocurred on method {"AddUpdateOrDeleteProperties"}, PropertiesDAL.", ex)
                    AddUpdateOrDeleteProperties = False
                    ' Unlike AddUpdateOrDeleteRatings, this method rethrows. Callers get either a
                    ' Boolean or an exception.
                    Throw
                Finally
                    ' This runs on every path, including the rethrow, so the data set is always
                    ' disposed.
                    If Not resultDataSet Is Nothing Then
                        resultDataSet.Dispose()
                        resultDataSet = Nothing
                    End If
                End Try
            End Using

        End Function
    End Class
End Namespace
