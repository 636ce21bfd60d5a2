' Reads and writes cases, their notes and their acknowledgements through stored procedures in the
' icd schema. Each method runs its command through the inherited GetDataSetFromCommand and turns
' the first result table into typed objects with ConnectionHelper.ConvertToList. The read methods
' treat Long.MinValue or Integer.MinValue as "no filter" and leave that parameter off the command.
' RetrieveCases and RetrieveOpenCasesForUserAndDataStream then call RetrieveCaseNotes and
' RetrieveCaseAcknowledgements once per case to fill in its children. The three write methods
' share one protocol: an Action code, the output parameters @RowCount and @Identity, and a first
' result row whose ErrorNumber decides success.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Namespace ICDataFlowHandler
''' <summary>
''' Declares no fields of its own, so instances carry no state between calls: every method builds,
''' runs and disposes its own SqlCommand and DataSet.
''' </summary>
Public Class CaseDAL
    Inherits GenericDALv2(Of [Case])

    ''' <summary>
    ''' Retrieve case information from BRAMEVEX.
    ''' </summary>
    ''' <param name="CaseID">Case ID to filters the results</param>
    ''' <param name="AlertID">AlertID to filters the results</param>
    ''' <param name="UserID">User ID to filters the results</param>
    ''' <param name="PropertyID">Property ID to filters the results</param>
    ''' <returns>A list of Case objects</returns>
    Public Function RetrieveCases(Optional CaseID As Long = Long.MinValue,
                            Optional AlertID As Long = Long.MinValue,
                            Optional UserID As Integer = Integer.MinValue,
                            Optional PropertyID As Integer = Integer.MinValue) As List(Of [Case])
        ' Starts as an empty list, so a missing data set, a data set with no tables, or a table
        ' with zero rows all return an empty list rather than Nothing.
        Dim Cases As New List(Of [Case])
        Dim sqlCmd As SqlCommand     'Connects to the database
        Dim DS As DataSet            'Holds the data

        Try
            sqlCmd = New SqlCommand("[icd].[RetrieveCases]")
            sqlCmd.CommandType = CommandType.StoredProcedure
            ' MinValue is a sentinel meaning "no filter", so the parameter is not added at all and
            ' a caller cannot filter on that exact value. Example: RetrieveCases(AlertID:=42)
            ' sends only @AlertID, and calling with no arguments sends no parameters.
            If Not CaseID.Equals(Long.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@CaseID", SqlDbType.BigInt)).Value = CaseID
            If Not AlertID.Equals(Long.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@AlertID", SqlDbType.BigInt)).Value = AlertID
            If Not UserID.Equals(Integer.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID
            If Not PropertyID.Equals(Integer.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = PropertyID

            ' Only the first table of the returned data set is read; any further tables are
            ' ignored.
            DS = MyBase.GetDataSetFromCommand(sqlCmd)
            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    ' The three nested checks let a Nothing data set, an empty Tables collection
                    ' or a zero-row table fall through to the empty list created above.
                    If DS.Tables(0).Rows.Count > 0 Then
                        Cases = ConnectionHelper.ConvertToList(Of [Case])(DS.Tables(0))
                    End If
                End If
            End If

            ' Each case costs two more stored procedure calls, so three cases mean 1 + 3×2 = 7
            ' calls in total. Long.MinValue as the first argument switches off the note and
            ' acknowledgement ID filters, so every child row of that case is returned. On an empty
            ' list the loop does nothing.
            For Each Cases_In As [Case] In Cases
                Cases_In.Notes = Me.RetrieveCaseNotes(Long.MinValue, Cases_In.CaseID)
                Cases_In.Acknowledgements = Me.RetrieveCaseAcknowledgements(Long.MinValue, Cases_In.CaseID)
            Next

        Catch ex As Exception
            ' Logs the error and rethrows with a bare Throw, which keeps the original stack trace.
            ' The caller gets the exception rather than a return value, and the Finally block
            ' still runs.
            _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveCases"), ex)
            Cases = Nothing
            Throw
        Finally
            ' Runs on success and failure alike. sqlCmd or DS can still be Nothing if the
            ' exception came before they were assigned, which is why each one is checked first.
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            sqlCmd = Nothing

            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

        ' The list and its child lists were built before Finally disposed DS.
        Return Cases
    End Function

    ''' <summary>
    ''' Retrieve case note.
    ''' </summary>
    ''' <param name="NoteID">Note ID to filters the results</param>
    ''' <param name="CaseID">Case ID to filters the results</param>
    ''' <returns>A list of CaseNote objects</returns>
    Public Function RetrieveCaseNotes(Optional NoteID As Long = Long.MinValue,
                            Optional CaseID As Long = Long.MinValue) As List(Of CaseNote)
        ' Returns an empty list, not Nothing, when nothing matches, so the Notes property filled
        ' by the case retrieval methods is never left as Nothing on a normal return.
        Dim CaseNotes As New List(Of CaseNote)
        Dim sqlCmd As SqlCommand     'Connects to the database
        Dim DS As DataSet            'Holds the data

        Try
            sqlCmd = New SqlCommand("[icd].[RetrieveCases_Notes]")
            sqlCmd.CommandType = CommandType.StoredProcedure
            If Not NoteID.Equals(Long.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@NoteID", SqlDbType.BigInt)).Value = NoteID
            ' When RetrieveCases calls this method, NoteID is Long.MinValue, so only @CaseID
            ' reaches the procedure and every note of that case comes back.
            If Not CaseID.Equals(Long.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@CaseID", SqlDbType.BigInt)).Value = CaseID

            DS = MyBase.GetDataSetFromCommand(sqlCmd)
            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    ' The conversion runs only when the first table has at least one row;
                    ' otherwise the empty list from the start is kept.
                    If DS.Tables(0).Rows.Count > 0 Then
                        CaseNotes = ConnectionHelper.ConvertToList(Of CaseNote)(DS.Tables(0))
                    End If
                End If
            End If

        Catch ex As Exception
            ' Logs and rethrows. Because the case retrieval methods call this inside their own
            ' Try, a failure here is logged again by the caller before it propagates.
            _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveCaseNotes"), ex)
            CaseNotes = Nothing
            Throw
        Finally
            ' Disposes the command and data set on every exit path, including the rethrow above.
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            sqlCmd = Nothing

            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

        Return CaseNotes
    End Function

    ''' <summary>
    ''' Retrieve cases acknowledgements.
    ''' </summary>
    ''' <param name="AcknowledgementID">Acknowledgement ID to filters the results</param>
    ''' <param name="CaseID">Case ID to filters the results</param>
    ''' <returns>A list of CaseAcknowledgement objects</returns>
    Public Function RetrieveCaseAcknowledgements(Optional AcknowledgementID As Long = Long.MinValue,
                            Optional CaseID As Long = Long.MinValue) As List(Of CaseAcknowledgement)
        ' Stays empty when the procedure returns no rows, so the Acknowledgements property of a
        ' case is an empty list rather than Nothing on a normal return.
        Dim CaseAcknowledgements As New List(Of CaseAcknowledgement)
        Dim sqlCmd As SqlCommand     'Connects to the database
        Dim DS As DataSet            'Holds the data

        Try
            sqlCmd = New SqlCommand("[icd].[RetrieveCases_Acknowledgements]")
            sqlCmd.CommandType = CommandType.StoredProcedure
            If Not AcknowledgementID.Equals(Long.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@AcknowledgementID", SqlDbType.BigInt)).Value = AcknowledgementID
            ' The case retrieval methods pass Long.MinValue for AcknowledgementID, so only the
            ' case filter is sent. Passing both arguments narrows the result to one
            ' acknowledgement of one case.
            If Not CaseID.Equals(Long.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@CaseID", SqlDbType.BigInt)).Value = CaseID

            DS = MyBase.GetDataSetFromCommand(sqlCmd)
            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' Only the first result table is converted, and only when it has rows.
                        CaseAcknowledgements = ConnectionHelper.ConvertToList(Of CaseAcknowledgement)(DS.Tables(0))
                    End If
                End If
            End If

        Catch ex As Exception
            ' The exception is logged here and then rethrown unchanged, so a calling method that
            ' also catches it logs it a second time.
            _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveCaseAcknowledgements"), ex)
            CaseAcknowledgements = Nothing
            Throw
        Finally
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            sqlCmd = Nothing

            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

        Return CaseAcknowledgements
    End Function

    ''' <summary>
    ''' Add, update, or delete a case
    ''' </summary>
    ''' <param name="Case">Case Object to add, update or delete </param>
    ''' <param name="UserName">User Name that execute the operation</param>
    ''' <param name="Action">1=Add, 3=Update, 5=Delete</param>
    ''' <param name="ErrorId">Returns the ID of the error if there is one.</param>
    ''' <returns>True if the record was added, updated, or deleted, false if not</returns>
    Public Function AddUpdateOrDeleteCase(ByRef [Case] As [Case],
                           ByVal UserName As String,
                           ByVal Action As Integer,
                           Optional ByRef ErrorId As Integer = 0) As Boolean
        Dim sqlCmd As SqlCommand     'Connects to the database
        Dim DS As DataSet            'Holds the data
        ' Holds the ErrorNumber read from the first result row; zero is the only value treated as
        ' success.
        Dim ErrNumber As Integer

        Try
            sqlCmd = New SqlCommand("icd.AddUpdateOrDeleteCases")
            sqlCmd.CommandType = CommandType.StoredProcedure

            ' The key is sent for every action. For an add it carries whatever CaseID the object
            ' held before the call, and on success it is overwritten from @Identity.
            sqlCmd.Parameters.Add(New SqlParameter("@CaseID", SqlDbType.BigInt)).Value = [Case].CaseID

            ' Only actions other than 3 and 5 send the data fields. For Action 3 the test is Not
            ' True And Not False, which is False, so an update or delete sends only the key.
            ' Action 1, or any other code, sends the fields as well.
            If Not Action = 3 And Not Action = 5 Then
                ' The field is added only when String.IsNullOrEmpty finds it non-empty; otherwise
                ' the parameter is absent from the command.
                If Not String.IsNullOrEmpty([Case].AlertID) Then sqlCmd.Parameters.Add(New SqlParameter("@AlertID", SqlDbType.BigInt)).Value = [Case].AlertID
            End If

            sqlCmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' These two output parameters are read after execution: @RowCount decides success and
            ' @Identity supplies the new key on an add.
            sqlCmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            sqlCmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            sqlCmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ' The procedure is expected to return a result table whose first row reports the error
            ' columns read below, even when it succeeds.
            DS = MyBase.GetDataSetFromCommand(sqlCmd)

            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' Zero means the procedure reported no error; any other number takes the
                        ' error branch.
                        ErrNumber = DS.Tables(0).Rows(0)("ErrorNumber")
                        If ErrNumber = 0 Then
                            If sqlCmd.Parameters.Contains("@RowCount") Then
                                ' Success also needs at least one affected row. A count of zero
                                ' returns False with only a warning logged and leaves ErrorId
                                ' unchanged.
                                If sqlCmd.Parameters("@RowCount").Value > 0 Then
                                    AddUpdateOrDeleteCase = True
                                    ' Only an add (Action 1) copies @Identity into the object, so
                                    ' after a successful add the caller's Case holds its new key.
                                    If Action = 1 Then
                                        If sqlCmd.Parameters.Contains("@Identity") Then
                                            [Case].CaseID = sqlCmd.Parameters("@Identity").Value
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeleteCase = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddUpdateOrDeleteCase = False
                            ' ErrorId is written only here. On every other outcome it keeps the
                            ' value the caller passed in, so a caller should reset it before
                            ' reusing the variable.
                            ErrorId = ErrNumber
                            ' Writes all six error columns from the result row to the log so the
                            ' failing procedure, line and message can be traced.
                            _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                            "AddUpdateOrDeleteCases",
                            DS.Tables(0).Rows(0)("ErrorNumber"),
                            DS.Tables(0).Rows(0)("ErrorSeverity"),
                            DS.Tables(0).Rows(0)("ErrorState"),
                            DS.Tables(0).Rows(0)("ErrorProcedure"),
                            DS.Tables(0).Rows(0)("ErrorLine"),
                            DS.Tables(0).Rows(0)("ErrorMessage")))
                        End If

                    Else
                        ' A table with no rows is treated as a failure because the success test
                        ' depends on reading ErrorNumber from row 0.
                        AddUpdateOrDeleteCase = False
                        _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteCases"))
                    End If
                Else
                    AddUpdateOrDeleteCase = False
                    _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteCases"))
                End If
            Else
                AddUpdateOrDeleteCase = False
                _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. DS variable is nothing", "AddUpdateOrDeleteCases"))
            End If

        Catch ex As Exception
            ' An unexpected exception is logged and rethrown, so the caller sees the exception
            ' instead of a False return.
            _log.Error(String.Format("An error ocurred on method {0}, CaseDAL.", "AddUpdateOrDeleteCases"), ex)
            AddUpdateOrDeleteCase = False
            Throw
        Finally
            ' Disposes the command and data set whether the method returns or throws. @Identity
            ' and @RowCount have already been read by this point.
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            sqlCmd = Nothing

            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Add, update, or delete a case note
    ''' </summary>
    ''' <param name="CaseNote">CaseNote Object to add, update or delete </param>
    ''' <param name="UserName">User Name that execute the operation</param>
    ''' <param name="Action">1=Add, 3=Update, 5=Delete</param>
    ''' <param name="ErrorId">Returns the ID of the error if there is one.</param>
    ''' <returns>True if the record was added, updated, or deleted, false if not</returns>
    Public Function AddUpdateOrDeleteCaseNotes(ByRef CaseNote As CaseNote,
                           ByVal UserName As String,
                           ByVal Action As Integer,
                           Optional ByRef ErrorId As Integer = 0) As Boolean
        Dim sqlCmd As SqlCommand     'Connects to the database
        Dim DS As DataSet            'Holds the data
        ' The same result protocol as the case method: ErrorNumber from the first result row, then
        ' @RowCount, then @Identity on an add.
        Dim ErrNumber As Integer

        Try
            sqlCmd = New SqlCommand("icd.AddUpdateOrDeleteCaseNotes")
            sqlCmd.CommandType = CommandType.StoredProcedure

            ' The note key is always sent. For an update or delete it is the only identifying
            ' value the procedure receives.
            sqlCmd.Parameters.Add(New SqlParameter("@NoteID", SqlDbType.BigInt)).Value = CaseNote.NoteID

            ' Update (3) and delete (5) skip the content fields, so an update through this path
            ' passes no new note text. Any other action code sends CaseID, UserID and Note when
            ' they are non-empty.
            If Not Action = 3 And Not Action = 5 Then
                If Not String.IsNullOrEmpty(CaseNote.CaseID) Then sqlCmd.Parameters.Add(New SqlParameter("@CaseID", SqlDbType.BigInt)).Value = CaseNote.CaseID
                If Not String.IsNullOrEmpty(CaseNote.UserID) Then sqlCmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.BigInt)).Value = CaseNote.UserID
                ' The note text is sent as NVarChar with no size given here, and only when it is
                ' non-empty.
                If Not String.IsNullOrEmpty(CaseNote.Note) Then sqlCmd.Parameters.Add(New SqlParameter("@Note", SqlDbType.NVarChar)).Value = CaseNote.Note
            End If

            sqlCmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            sqlCmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            sqlCmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            sqlCmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            DS = MyBase.GetDataSetFromCommand(sqlCmd)

            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' The value is read from the first row of the first table and converted
                        ' implicitly to Integer.
                        ErrNumber = DS.Tables(0).Rows(0)("ErrorNumber")
                        If ErrNumber = 0 Then
                            If sqlCmd.Parameters.Contains("@RowCount") Then
                                ' Requires at least one affected row. For example, ErrorNumber 0
                                ' with @RowCount 0 returns False and logs a warning, not an error.
                                If sqlCmd.Parameters("@RowCount").Value > 0 Then
                                    AddUpdateOrDeleteCaseNotes = True
                                    If Action = 1 Then
                                        If sqlCmd.Parameters.Contains("@Identity") Then
                                            ' On a successful add the generated key is written
                                            ' back to CaseNote.NoteID, so the same object can be
                                            ' passed later with Action 3 or 5.
                                            CaseNote.NoteID = sqlCmd.Parameters("@Identity").Value
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeleteCaseNotes = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddUpdateOrDeleteCaseNotes = False
                            ' The procedure's error number is handed back to the caller through
                            ' the ByRef ErrorId; the other error columns go only to the log.
                            ErrorId = ErrNumber
                            _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                            "AddUpdateOrDeleteCaseNotes",
                            DS.Tables(0).Rows(0)("ErrorNumber"),
                            DS.Tables(0).Rows(0)("ErrorSeverity"),
                            DS.Tables(0).Rows(0)("ErrorState"),
                            DS.Tables(0).Rows(0)("ErrorProcedure"),
                            DS.Tables(0).Rows(0)("ErrorLine"),
                            DS.Tables(0).Rows(0)("ErrorMessage")))
                        End If

                    Else
                        ' Logged as an error and returns False without throwing, unlike the
                        ' exception path below.
                        AddUpdateOrDeleteCaseNotes = False
                        _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteCaseNotes"))
                    End If
                Else
                    AddUpdateOrDeleteCaseNotes = False
                    _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteCaseNotes"))
                End If
            Else
                AddUpdateOrDeleteCaseNotes = False
                _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. DS variable is nothing", "AddUpdateOrDeleteCaseNotes"))
            End If

        Catch ex As Exception
            ' Rethrows after logging, so the False assigned here is never seen by the caller.
            _log.Error(String.Format("An error ocurred on method {0}, CaseDAL.", "AddUpdateOrDeleteCaseNotes"), ex)
            AddUpdateOrDeleteCaseNotes = False
            Throw
        Finally
            ' Runs on every exit path and releases the command and data set whichever branch set
            ' the return value.
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            sqlCmd = Nothing

            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Add, update, or delete a case acknowledgement
    ''' </summary>
    ''' <param name="CaseAcknowledgement">CaseAcknowledgement Object to add, update or delete </param>
    ''' <param name="UserName">User Name that execute the operation</param>
    ''' <param name="Action">1=Add, 3=Update, 5=Delete</param>
    ''' <param name="ErrorId">Returns the ID of the error if there is one.</param>
    ''' <returns>True if the record was added, updated, or deleted, false if not</returns>
    Public Function AddUpdateOrDeleteCaseAcknowledgements(ByRef CaseAcknowledgement As CaseAcknowledgement,
                           ByVal UserName As String,
                           ByVal Action As Integer,
                           Optional ByRef ErrorId As Integer = 0) As Boolean
        Dim sqlCmd As SqlCommand     'Connects to the database
        Dim DS As DataSet            'Holds the data
        ' Holds the ErrorNumber column of the first result row; anything but zero is reported back
        ' through ErrorId.
        Dim ErrNumber As Integer

        Try
            sqlCmd = New SqlCommand("icd.AddUpdateOrDeleteCaseAcknowledgements")
            sqlCmd.CommandType = CommandType.StoredProcedure

            ' The acknowledgement key is sent for every action, and on an add it is replaced from
            ' @Identity when the add succeeds.
            sqlCmd.Parameters.Add(New SqlParameter("@AcknowledgementID", SqlDbType.BigInt)).Value = CaseAcknowledgement.AcknowledgementID

            ' The same action rule as the other write methods: only codes other than 3 and 5 send
            ' CaseID, UserID and AcknowledgementType.
            If Not Action = 3 And Not Action = 5 Then
                If Not String.IsNullOrEmpty(CaseAcknowledgement.CaseID) Then sqlCmd.Parameters.Add(New SqlParameter("@CaseID", SqlDbType.BigInt)).Value = CaseAcknowledgement.CaseID
                If Not String.IsNullOrEmpty(CaseAcknowledgement.UserID) Then sqlCmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.BigInt)).Value = CaseAcknowledgement.UserID
                ' AcknowledgementType is passed as NVarChar and only when non-empty, so an add
                ' without a type leaves that parameter off the command.
                If Not String.IsNullOrEmpty(CaseAcknowledgement.AcknowledgementType) Then sqlCmd.Parameters.Add(New SqlParameter("@AcknowledgementType", SqlDbType.NVarChar)).Value = CaseAcknowledgement.AcknowledgementType
            End If

            sqlCmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            sqlCmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            sqlCmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            sqlCmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            DS = MyBase.GetDataSetFromCommand(sqlCmd)

            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' A non-zero value skips the row-count check and goes straight to the
                        ' error branch.
                        ErrNumber = DS.Tables(0).Rows(0)("ErrorNumber")
                        If ErrNumber = 0 Then
                            If sqlCmd.Parameters.Contains("@RowCount") Then
                                ' True is returned only when ErrorNumber is 0 and @RowCount is
                                ' greater than 0; every other path returns False or throws.
                                If sqlCmd.Parameters("@RowCount").Value > 0 Then
                                    AddUpdateOrDeleteCaseAcknowledgements = True
                                    If Action = 1 Then
                                        If sqlCmd.Parameters.Contains("@Identity") Then
                                            ' Writes the new key back into the passed object, but
                                            ' only for Action 1.
                                            CaseAcknowledgement.AcknowledgementID = sqlCmd.Parameters("@Identity").Value
                                        End If
                                    End If
                                Else
                                    AddUpdateOrDeleteCaseAcknowledgements = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddUpdateOrDeleteCaseAcknowledgements = False
                            ' Only this branch sets ErrorId; a zero row count or a missing result
                            ' table leaves it as the caller passed it.
                            ErrorId = ErrNumber
                            _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                            "AddUpdateOrDeleteCaseAcknowledgements",
                            DS.Tables(0).Rows(0)("ErrorNumber"),
                            DS.Tables(0).Rows(0)("ErrorSeverity"),
                            DS.Tables(0).Rows(0)("ErrorState"),
                            DS.Tables(0).Rows(0)("ErrorProcedure"),
                            DS.Tables(0).Rows(0)("ErrorLine"),
                            DS.Tables(0).Rows(0)("ErrorMessage")))
                        End If

                    Else
                        AddUpdateOrDeleteCaseAcknowledgements = False
                        _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteCaseAcknowledgements"))
                    End If
                Else
                    AddUpdateOrDeleteCaseAcknowledgements = False
                    _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteCaseAcknowledgements"))
                End If
            Else
                ' No data set at all is reported as an error and returns False without throwing.
                AddUpdateOrDeleteCaseAcknowledgements = False
                _log.Error(String.Format("An error ocurred on method {0}, CaseDAL. DS variable is nothing", "AddUpdateOrDeleteCaseAcknowledgements"))
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, CaseDAL.", "AddUpdateOrDeleteCaseAcknowledgements"), ex)
            AddUpdateOrDeleteCaseAcknowledgements = False
            Throw
        Finally
            ' Disposal happens after the output parameters have been read, so moving it earlier
            ' would lose @RowCount and @Identity.
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            sqlCmd = Nothing

            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Retrieve case information from BRAMEVEX filtered by user and data stream.
    ''' </summary>
    ''' <param name="UserID">User ID to filter</param>
    ''' <param name="DataStreamID">Data stream ID to filter</param>
    ''' <returns>A list of Case objects</returns>
    Public Function RetrieveOpenCasesForUserAndDataStream(ByVal UserID As Integer,
                                                          ByVal DataStreamID As Integer) As List(Of [Case])

        ' Returned unchanged, and empty, when the procedure produces no rows.
        Dim Cases As New List(Of [Case])
        Dim sqlCmd As SqlCommand     'Connects to the database
        Dim DS As DataSet            'Holds the data

        Try
            sqlCmd = New SqlCommand("[icd].[RetrieveOpenCasesForUserAndDataStream]")
            sqlCmd.CommandType = CommandType.StoredProcedure
            ' Both arguments are required, yet passing Integer.MinValue still drops that filter
            ' from the command, so a caller can ask for one filter only.
            If Not UserID.Equals(Integer.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID
            If Not DataStreamID.Equals(Integer.MinValue) Then sqlCmd.Parameters.Add(New SqlParameter("@DataStreamID", SqlDbType.Int)).Value = DataStreamID

            ' Any rows that come back are converted to Case objects the same way RetrieveCases
            ' does it.
            DS = MyBase.GetDataSetFromCommand(sqlCmd)
            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        Cases = ConnectionHelper.ConvertToList(Of [Case])(DS.Tables(0))
                    End If
                End If
            End If

            ' Like RetrieveCases, this loads every note and acknowledgement for each case, so each
            ' returned case adds two more stored procedure calls.
            For Each Cases_In As [Case] In Cases
                Cases_In.Notes = Me.RetrieveCaseNotes(Long.MinValue, Cases_In.CaseID)
                Cases_In.Acknowledgements = Me.RetrieveCaseAcknowledgements(Long.MinValue, Cases_In.CaseID)
            Next

        Catch ex As Exception
            ' Logs and rethrows the exception, including any failure raised while loading notes or
            ' acknowledgements inside the loop.
            _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler.", "RetreiveCases"), ex)
            Cases = Nothing
            Throw
        Finally
            If sqlCmd IsNot Nothing Then sqlCmd.Dispose()
            sqlCmd = Nothing

            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

        ' Every case in the returned list has its Notes and Acknowledgements filled in.
        Return Cases
    End Function

End Class
End Namespace
