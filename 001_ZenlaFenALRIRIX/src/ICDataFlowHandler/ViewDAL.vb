' Reads View and Gadget records, and writes changes to views and to view-gadget links, through
' stored procedures in the icd schema, all via the inherited GetDataSetFromCommand. The two
' Retrieve methods add a parameter only for arguments not left at Integer.MinValue. They map the
' first result table to objects and return an empty list when there are no rows. The two write
' methods follow one pattern: they send the key, the detail fields unless Action is 3 or 5, the
' Action code and the user name. They then judge success from an error row in the result and the
' @RowCount output, and write the new key back for Action 1. Every method logs and rethrows
' exceptions and disposes its command in Finally.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports CommonUtilities.SqlCommandHelpers
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ICDataFlowHandler
''' <summary>
''' Typed on View for GenericDALv2, yet it also returns and writes Gadget objects. It declares no
''' fields, so calls share only inherited members such as _log.
''' </summary>
Public Class ViewDAL
    Inherits GenericDALv2(Of BRAMEVEX_Objects.View)

#Region "ViewDAL Methods"
    ''' <summary>
    ''' Integer.MinValue marks an argument as not supplied, so that value itself can never be used
    ''' as a filter. With all three arguments omitted, the procedure is called with no parameters.
    ''' </summary>
    Public Function RetrieveViews(Optional ByVal ViewID As Integer = Integer.MinValue, _
                                  Optional ByVal UserID As Integer = Integer.MinValue, _
                                  Optional ByVal PropertyID As Integer = Integer.MinValue) As List(Of View)
        ' Starts as an empty list, so a call with no matching rows returns an empty list rather
        ' than Nothing, unlike RetrieveUsers.
        Dim lReturn As List(Of View) = New List(Of View)
        Dim cmdToExecute As SqlCommand
        Dim ds As DataSet

        Try
            cmdToExecute = New SqlCommand("[icd].[RetrieveViews]")
            cmdToExecute.CommandType = CommandType.StoredProcedure

            ' For example, passing ViewID 12 adds @ViewID = 12, while omitting it leaves the
            ' parameter off the call.
            If Not ViewID.Equals(Integer.MinValue) Then
                cmdToExecute.Parameters.Add(New SqlParameter("@ViewID", SqlDbType.Int)).Value = ViewID
            End If
            If Not UserID.Equals(Integer.MinValue) Then
                cmdToExecute.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID
            End If
            If Not PropertyID.Equals(Integer.MinValue) Then
                cmdToExecute.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = PropertyID
            End If

            ds = GetDataSetFromCommand(cmdToExecute)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Only the first table is mapped; any further result tables are ignored.
                        lReturn = ConnectionHelper.ConvertToList(Of View)(ds.Tables(0))
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveThresholds"), ex)
            lReturn = Nothing

            ' Rethrows after logging, so the caller receives the original exception.
            Throw
        Finally
            If Not cmdToExecute Is Nothing Then
                cmdToExecute.Dispose()
            End If

            cmdToExecute = Nothing

            ' Also disposes the DataSet; the returned list was already built from its rows before
            ' this runs.
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return lReturn
    End Function

    ''' <summary>
    ''' Uses the same sentinel rule as RetrieveViews: ViewGadgetID, ViewID, both or neither can be
    ''' sent as filters.
    ''' </summary>
    Public Function RetrieveViewGadgets(Optional ByVal ViewGadgetID As Integer = Integer.MinValue, _
                                  Optional ByVal ViewID As Integer = Integer.MinValue) As List(Of Gadget)
        Dim lReturn As List(Of Gadget) = New List(Of Gadget)
        Dim cmdToExecute As SqlCommand
        Dim ds As DataSet

        Try
            cmdToExecute = New SqlCommand("[icd].[RetrieveViewGadgets]")
            cmdToExecute.CommandType = CommandType.StoredProcedure

            If Not ViewGadgetID.Equals(Integer.MinValue) Then
                cmdToExecute.Parameters.Add(New SqlParameter("@ViewGadgetID", SqlDbType.Int)).Value = ViewGadgetID
            End If
            If Not ViewID.Equals(Integer.MinValue) Then
                cmdToExecute.Parameters.Add(New SqlParameter("@ViewID", SqlDbType.Int)).Value = ViewID
            End If
            ds = GetDataSetFromCommand(cmdToExecute)
            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Maps the first table to Gadget objects; with no rows, the initial empty
                        ' list is returned.
                        lReturn = ConnectionHelper.ConvertToList(Of Gadget)(ds.Tables(0))
                    End If
                End If
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveThresholds"), ex)
            lReturn = Nothing

            Throw
        Finally
            If Not cmdToExecute Is Nothing Then
                cmdToExecute.Dispose()
            End If

            cmdToExecute = Nothing

            ' The DataSet is disposed here as in RetrieveViews, after the Gadget list has been
            ' built from it.
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return lReturn
    End Function
    Public Function AddUpdateOrDeleteView(ByRef View As View, ByVal UserName As String, ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean
        Dim bReturn As Boolean
        Dim intErrorNumber As Integer
        Dim myCMD As SqlCommand
        Dim ds As DataSet

        Try
            myCMD = New SqlCommand("icd.AddUpdateOrDeleteViews")
            myCMD.CommandType = CommandType.StoredProcedure

            myCMD.Parameters.Add(New SqlParameter("@ViewID", SqlDbType.Int)).Value = View.ViewID
            ' For Action 3 or 5, only @ViewID goes with the action fields. Other actions also send
            ' each detail field below for which String.IsNullOrEmpty is False, so an absent
            ' ViewName is left off rather than sent as an empty string.
            If (Action <> 3 And Action <> 5) Then
                If Not String.IsNullOrEmpty(View.ViewName) Then
                    myCMD.Parameters.Add(New SqlParameter("@ViewName", SqlDbType.NVarChar)).Value = View.ViewName
                End If
                If Not String.IsNullOrEmpty(View.PropertyID) Then
                    myCMD.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = View.PropertyID
                End If
                If Not String.IsNullOrEmpty(View.LocationID) Then
                    myCMD.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = View.LocationID
                End If
                If Not String.IsNullOrEmpty(View.UserID) Then
                    myCMD.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = View.UserID
                End If
            End If

            myCMD.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' These outputs are read back after the call: @RowCount decides success and @Identity
            ' supplies the new key for Action 1.
            myCMD.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            myCMD.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            myCMD.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ds = GetDataSetFromCommand(myCMD)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' ErrorNumber from the first row of the first table is the procedure's
                        ' error report; 0 means it succeeded.
                        intErrorNumber = CType(ds.Tables(0).Rows(0).Item("ErrorNumber"), Integer)
                        If intErrorNumber = 0 Then
                            If myCMD.Parameters.Contains("@RowCount") Then
                                ' For example, Action 1 returning @RowCount 1 and @Identity 15
                                ' sets View.ViewID to 15 and returns True. @RowCount 0 returns
                                ' False with only a warning logged.
                                If CType(myCMD.Parameters.Item("@RowCount").Value, Integer) > 0 Then
                                    bReturn = True
                                    If Action = 1 Then
                                        If myCMD.Parameters.Contains("@Identity") Then
                                            View.ViewID = CType(myCMD.Parameters.Item("@Identity").Value, Integer)
                                        End If
                                    End If
                                Else
                                    bReturn = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            bReturn = False
                            ' Hands the procedure's error number to the caller through the
                            ' optional ByRef ErrorId before logging the full error row.
                            ErrorId = intErrorNumber
                            _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteDatastreams", CType(ds.Tables(0).Rows(0).Item("ErrorNumber"), String), CType(ds.Tables(0).Rows(0).Item("ErrorSeverity"), String), CType(ds.Tables(0).Rows(0).Item("ErrorState"), String), CType(ds.Tables(0).Rows(0).Item("ErrorProcedure"), String), CType(ds.Tables(0).Rows(0).Item("ErrorLine"), String), CType(ds.Tables(0).Rows(0).Item("ErrorMessage"), String)))
                        End If
                    Else
                        ' No rows, no tables or no DataSet each return False with a logged error,
                        ' without throwing.
                        bReturn = False
                        _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                    End If
                Else
                    bReturn = False
                    _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                End If
            Else
                bReturn = False
                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS variable is nothing", "AddUpdateOrDeleteDatastreams"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL.", "AddUpdateOrDeleteDatastreams"), ex)
            bReturn = False

            ' Exceptions are logged and rethrown, so a False return always comes from the
            ' procedure's result and never from an exception.
            Throw
        Finally
            ' Disposes the command on every path, including the rethrow.
            If Not myCMD Is Nothing Then
                myCMD.Dispose()
            End If

            myCMD = Nothing
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes one view-gadget link under the same result rules as AddUpdateOrDeleteView. View
    ''' supplies only ViewID and is never changed. Gadget supplies ViewGadgetID and GadgetID, and
    ''' receives the new ViewGadgetID after a successful Action 1.
    ''' </summary>
    Public Function AddUpdateOrDeleteViewGadgets(ByRef View As View, ByRef Gadget As Gadget, ByVal UserName As String, ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean
        Dim bReturn As Boolean
        Dim intErrorNumber As Integer
        Dim myCMD As SqlCommand
        Dim ds As DataSet

        Try
            myCMD = New SqlCommand("icd.AddUpdateOrDeleteViews_Gadgets")
            myCMD.CommandType = CommandType.StoredProcedure

            myCMD.Parameters.Add(New SqlParameter("@ViewGadgetID", SqlDbType.Int)).Value = Gadget.ViewGadgetID
            ' For Action 3 or 5, only @ViewGadgetID identifies the row. Other actions also send
            ' @GadgetID and @ViewID when String.IsNullOrEmpty is False for them.
            If (Action <> 3 And Action <> 5) Then
                If Not String.IsNullOrEmpty(Gadget.GadgetID) Then
                    myCMD.Parameters.Add(New SqlParameter("@GadgetID", SqlDbType.Int)).Value = Gadget.GadgetID
                End If
                If Not String.IsNullOrEmpty(View.ViewID) Then
                    myCMD.Parameters.Add(New SqlParameter("@ViewID", SqlDbType.Int)).Value = View.ViewID
                End If

            End If

            myCMD.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            myCMD.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            myCMD.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            ' The user name is sent on every action, including 3 and 5, which skip the detail
            ' fields.
            myCMD.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ds = GetDataSetFromCommand(myCMD)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        intErrorNumber = CType(ds.Tables(0).Rows(0).Item("ErrorNumber"), Integer)
                        ' A nonzero ErrorNumber skips the @RowCount check entirely and goes to the
                        ' error branch.
                        If intErrorNumber = 0 Then
                            If myCMD.Parameters.Contains("@RowCount") Then
                                ' For example, Action 1 with @RowCount 1 and @Identity 8 sets
                                ' Gadget.ViewGadgetID to 8. Any other Action leaves the ID as
                                ' passed, even when it succeeds.
                                If CType(myCMD.Parameters.Item("@RowCount").Value, Integer) > 0 Then
                                    bReturn = True
                                    If Action = 1 Then
                                        If myCMD.Parameters.Contains("@Identity") Then
                                            Gadget.ViewGadgetID = CType(myCMD.Parameters.Item("@Identity").Value, Integer)
                                        End If
                                    End If
                                Else
                                    bReturn = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            bReturn = False
                            ' ErrorId receives the nonzero ErrorNumber; on success it keeps
                            ' whatever the caller passed.
                            ErrorId = intErrorNumber
                            _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteDatastreams", CType(ds.Tables(0).Rows(0).Item("ErrorNumber"), String), CType(ds.Tables(0).Rows(0).Item("ErrorSeverity"), String), CType(ds.Tables(0).Rows(0).Item("ErrorState"), String), CType(ds.Tables(0).Rows(0).Item("ErrorProcedure"), String), CType(ds.Tables(0).Rows(0).Item("ErrorLine"), String), CType(ds.Tables(0).Rows(0).Item("ErrorMessage"), String)))
                        End If
                    Else
                        ' An empty first table, no tables or no DataSet each yield False with a
                        ' logged error rather than an exception.
                        bReturn = False
                        _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                    End If
                Else
                    bReturn = False
                    _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                End If
            Else
                bReturn = False
                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS variable is nothing", "AddUpdateOrDeleteDatastreams"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL.", "AddUpdateOrDeleteDatastreams"), ex)
            bReturn = False

            ' Rethrows after logging, so the caller sees the original exception instead of a False
            ' result.
            Throw
        Finally
            If Not myCMD Is Nothing Then
                myCMD.Dispose()
            End If

            myCMD = Nothing
        End Try

        Return bReturn
    End Function


#End Region

End Class
End Namespace
