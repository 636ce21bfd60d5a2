' Reads gadgets and writes gadgets and their data-stream links through stored procedures in the
' icd schema. Each command runs through the inherited GetDataSetFromCommand, and logging goes
' through the inherited _log. RetreiveGadgets sends only the filters the caller supplied and
' rethrows failures after logging. The two write methods share one shape: they send the record
' key, add descriptive fields only for actions other than Delete and Remove, then read an
' ErrorNumber status row and the @RowCount and @Identity outputs. On a successful Add the new
' identity is written back into the Gadget passed ByRef, a reported database error number comes
' back through ErrorId, and every other failure becomes a plain False return.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports CommonUtilities.Enums
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ICDataFlowHandler
    ''' <summary>
    ''' Holds no state of its own; each method builds and disposes its own command.
    ''' </summary>
    Public Class GadgetDAL
        Inherits CommonUtilities.GenericDALv2(Of Gadget)


#Region "      Query Functions"

        ''' <summary>
        ''' Retrieves a collection of gadgets.
        ''' </summary>
        ''' <param name="GadgetID"></param>
        ''' <param name="UserID"></param>
        ''' <param name="PropertyID"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RetreiveGadgets(Optional ByVal GadgetID As Integer = Integer.MinValue,
                                                Optional ByVal UserID As Integer = Integer.MinValue,
                                                Optional PropertyID As Integer = Integer.MinValue) As List(Of Gadget)
            Dim Cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing
            ' Starts as an empty list, so a query with no matching rows returns an empty list, not
            ' Nothing.
            Dim ResultList As New List(Of Gadget)
            Try
                Cmd = New SqlCommand("[icd].[RetrieveGadgets]")
                Cmd.CommandType = CommandType.StoredProcedure


                ' Integer.MinValue is the marker for an omitted argument, and omitted filters are
                ' not added. Example: RetreiveGadgets(UserID:=7) sends only @UserID = 7, with no
                ' gadget or property filter.
                If Not GadgetID.Equals(Integer.MinValue) Then
                    Dim param2 As SqlParameter = Cmd.Parameters.Add(New SqlParameter("@GadgetID", SqlDbType.Int))
                    param2.Value = GadgetID
                End If

                If Not UserID.Equals(Integer.MinValue) Then
                    Dim param4 As SqlParameter = Cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int))
                    param4.Value = UserID
                End If

                If Not PropertyID.Equals(Integer.MinValue) Then
                    Dim param1 As SqlParameter = Cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int))
                    param1.Value = PropertyID
                End If

                DS = MyBase.GetDataSetFromCommand(Cmd)

                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' Only the first result table is mapped; ConvertToList turns its
                            ' columns into Gadget properties.
                            ResultList = CommonUtilities.ConnectionHelper.ConvertToList(Of Gadget)(DS.Tables(0))
                        End If
                    End If
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", NameOf(RetreiveGadgets)), ex)
                ResultList = Nothing
                ' Errors are rethrown after logging, so callers see the exception; setting
                ' ResultList to Nothing does not reach them.
                Throw
            Finally
                If Not Cmd Is Nothing Then
                    Cmd.Dispose()
                End If
                Cmd = Nothing
                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try
            Return ResultList
        End Function


        ''' <summary>
        ''' Add/Update/Delete a Gadget
        ''' </summary>
        ''' <param name="Gadget"></param>
        ''' <param name="UserName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddUpdateOrDeleteGadget(ByRef Gadget As Gadget, ByVal UserName As String, ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean

            ' Action picks the operation and is compared against the Actions enum. Gadget is ByRef
            ' because a successful Add replaces its GadgetID with the new identity. ErrorId is
            ' ByRef so a database error number can be handed back beside the False result.
            Dim Cmd As SqlCommand = Nothing
            Try
                Cmd = New SqlCommand("icd.AddUpdateOrDeleteGadgets")
                Cmd.CommandType = CommandType.StoredProcedure

                Dim param As SqlParameter

                param = Cmd.Parameters.Add(New SqlParameter("@GadgetID", SqlDbType.Int))
                ' The key is sent for every action, since Update, Delete and Remove need it to
                ' find the row; on Add its current value is still passed and the real key comes
                ' back through @Identity.
                param.Value = Gadget.GadgetID

                ' Not binds looser than =, so this reads as (Action <> Delete) And (Action <>
                ' Remove). For those two actions only the key, the action, the outputs and the
                ' user name are sent. Example: Action = Actions.Delete skips every field below.
                If Not Action = Actions.Delete And Not Action = Actions.Remove Then
                    ' Each field is sent only when its value is not empty, so the procedure
                    ' receives just the values present on the object.
                    If Not String.IsNullOrEmpty(Gadget.GadgetName) Then
                        param = Cmd.Parameters.Add(New SqlParameter("@GadgetName", SqlDbType.NVarChar))
                        param.Value = Gadget.GadgetName
                    End If

                    If Not String.IsNullOrEmpty(Gadget.PropertyID) Then
                        param = Cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int))
                        param.Value = Gadget.PropertyID
                    End If

                    If Not String.IsNullOrEmpty(Gadget.LocationID) Then
                        param = Cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int))
                        param.Value = Gadget.LocationID
                    End If

                    If Not String.IsNullOrEmpty(Gadget.UserID) Then
                        param = Cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int))
                        param.Value = Gadget.UserID
                    End If

                    ' IsCustom is always sent as 1 for every action other than Delete and Remove,
                    ' whatever the Gadget holds.
                    param = Cmd.Parameters.Add(New SqlParameter("@IsCustom", SqlDbType.Bit))
                    param.Value = 1
                End If


                param = Cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int))
                param.Value = Action

                ' @RowCount and @Identity are outputs with no input value; they are read back from
                ' Cmd once GetDataSetFromCommand returns.
                param = Cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int))
                param.Direction = ParameterDirection.Output

                param = Cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int))
                param.Direction = ParameterDirection.Output

                param = Cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar))
                param.Value = UserName

                ' The first row of the first table is taken as the procedure's status row, and an
                ' ErrorNumber of 0 means the procedure reported no error.
                Dim DS As DataSet = MyBase.GetDataSetFromCommand(Cmd)

                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            Dim ErrorNumber As Integer = CInt(DS.Tables(0).Rows(0).Item("ErrorNumber"))
                            If ErrorNumber = 0 Then 'Success
                                If Cmd.Parameters.Contains("@RowCount") Then
                                    Dim RowCount As Integer = CInt(Cmd.Parameters("@RowCount").Value)
                                    ' Example: Action = Add, ErrorNumber 0, @RowCount 1 and
                                    ' @Identity 42 set Gadget.GadgetID to 42 and return True; an
                                    ' Update with the same result keeps the existing GadgetID.
                                    ' @RowCount 0 logs a warning and returns False.
                                    If RowCount > 0 Then
                                        If Action = Actions.Add Then
                                            If Cmd.Parameters.Contains("@Identity") Then
                                                Gadget.GadgetID = CInt(Cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                        Return True
                                    Else
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        Return False
                                    End If
                                End If
                            Else
                                ' ErrorId is set only on this path; on any earlier failure it
                                ' keeps whatever value the caller passed in.
                                ErrorId = ErrorNumber
                                ' The status row's diagnostic columns are copied into one log
                                ' entry; a DBNull in any of them makes CStr throw, and the general
                                ' Catch takes over.
                                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteDatastreams",
                                                CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorState")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorLine")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                                Return False
                            End If

                        Else
                            _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                            Return False
                        End If
                    Else
                        _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                        Return False
                    End If
                Else
                    _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS variable is nothing", "AddUpdateOrDeleteDatastreams"))
                    Return False
                End If

            Catch ex As Exception
                ' Exceptions are logged and swallowed, so callers only ever see False from this
                ' path.
                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL.", "AddUpdateOrDeleteDatastreams"), ex)
                Return False
            Finally
                If Not Cmd Is Nothing Then
                    Cmd.Dispose()
                End If
                Cmd = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Add/Update/Delete a Gadget
        ''' </summary>
        ''' <param name="Gadget"></param>
        ''' <param name="UserName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AddUpdateOrDeleteGadgetDatastreams(ByRef Gadget As Gadget, ByVal UserName As String, ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean

            ' Follows the same flow as AddUpdateOrDeleteGadget but for the record linking a gadget
            ' to a data stream, keyed by GadgetDataStreamsID; the Gadget object supplies both the
            ' link key and the link's fields.
            Dim Cmd As SqlCommand = Nothing
            Try
                Cmd = New SqlCommand("icd.AddUpdateOrDeleteGadgets_Datastreams")
                Cmd.CommandType = CommandType.StoredProcedure

                Dim param As SqlParameter

                param = Cmd.Parameters.Add(New SqlParameter("@GadgetDataStreamsID", SqlDbType.Int))
                ' The link key is sent for every action; on Add the new key comes back through
                ' @Identity.
                param.Value = Gadget.GadgetDataStreamsID

                ' As in AddUpdateOrDeleteGadget, Delete and Remove send no link fields, only the
                ' key, the action, the outputs and the user name.
                If Not Action = Actions.Delete And Not Action = Actions.Remove Then
                    ' GadgetID, DataStreamID, Position and Format are each sent only when their
                    ' value is not empty.
                    If Not String.IsNullOrEmpty(Gadget.GadgetID) Then
                        param = Cmd.Parameters.Add(New SqlParameter("@GadgetID", SqlDbType.NVarChar))
                        param.Value = Gadget.GadgetID
                    End If

                    If Not String.IsNullOrEmpty(Gadget.DataStreamID) Then
                        param = Cmd.Parameters.Add(New SqlParameter("@DataStreamID", SqlDbType.Int))
                        param.Value = Gadget.DataStreamID
                    End If

                    If Not String.IsNullOrEmpty(Gadget.Position) Then
                        param = Cmd.Parameters.Add(New SqlParameter("@Position", SqlDbType.Int))
                        param.Value = Gadget.Position
                    End If

                    If Not String.IsNullOrEmpty(Gadget.Format) Then
                        param = Cmd.Parameters.Add(New SqlParameter("@Format", SqlDbType.NVarChar))
                        param.Value = Gadget.Format
                    End If

                End If


                param = Cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int))
                param.Value = Action

                param = Cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int))
                param.Direction = ParameterDirection.Output

                param = Cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int))
                param.Direction = ParameterDirection.Output

                param = Cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar))
                param.Value = UserName

                Dim DS As DataSet = MyBase.GetDataSetFromCommand(Cmd)

                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            Dim ErrorNumber As Integer = CInt(DS.Tables(0).Rows(0).Item("ErrorNumber"))
                            If ErrorNumber = 0 Then 'Success
                                If Cmd.Parameters.Contains("@RowCount") Then
                                    Dim RowCount As Integer = CInt(Cmd.Parameters("@RowCount").Value)
                                    ' On a successful Add the new identity goes into
                                    ' Gadget.GadgetDataStreamsID, not GadgetID, so the same object
                                    ' can carry both keys. Example: @Identity 15 sets
                                    ' GadgetDataStreamsID to 15 and leaves GadgetID as it was.
                                    If RowCount > 0 Then
                                        If Action = Actions.Add Then
                                            If Cmd.Parameters.Contains("@Identity") Then
                                                Gadget.GadgetDataStreamsID = CInt(Cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                        Return True
                                    Else
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        Return False
                                    End If
                                End If
                            Else
                                ' A nonzero ErrorNumber is handed back through ErrorId alongside
                                ' the False result.
                                ErrorId = ErrorNumber
                                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteDatastreams",
                                                CStr(DS.Tables(0).Rows(0).Item("ErrorNumber")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorSeverity")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorState")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorProcedure")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorLine")),
                                                                CStr(DS.Tables(0).Rows(0).Item("ErrorMessage"))))
                                Return False
                            End If

                        Else
                            _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                            Return False
                        End If
                    Else
                        _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteDatastream"))
                        Return False
                    End If
                Else
                    _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL. DS variable is nothing", "AddUpdateOrDeleteDatastreams"))
                    Return False
                End If

            Catch ex As Exception
                ' Any exception is logged and turned into a False return.
                _log.Error(String.Format("An error ocurred on method {0}, DatastreamsDAL.", "AddUpdateOrDeleteDatastreams"), ex)
                Return False
            Finally
                ' The command is disposed here, after the return value has been fixed.
                If Not Cmd Is Nothing Then
                    Cmd.Dispose()
                End If
                Cmd = Nothing
            End Try

        End Function

#End Region

    End Class
End Namespace
