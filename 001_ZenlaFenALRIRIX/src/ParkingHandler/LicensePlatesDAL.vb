' Reads and writes state records through stored procedures in the prk schema, as a data-access
' class typed to State. Each method builds a stored-procedure SqlCommand and passes it to a
' command helper inherited from GenericDALv2(Of State), which turns the result into a State, a
' list or a DataSet. A Finally block then disposes the command. Any exception is logged through
' the inherited _log and rethrown unchanged. Plate validation checks the plate's characters before
' it queries the state abbreviation, and the single write method reads its outcome from a result
' row and two output parameters.
Option Strict On

Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities

Namespace ParkingHandler
    ''' <summary>
    ''' Every method here relies on the inherited _log and the inherited command helpers.
    ''' </summary>
    Public Class LicensePlatesDAL
        Inherits GenericDALv2(Of State)

        ''' <summary>
        ''' Retrieves the states based on the passed parameters
        ''' </summary>
        ''' <param name="StateID">Int (Optional) Default = -1, State ID</param>
        ''' <returns>Generic List of State object</returns>
        ''' <remarks>Returns a Generic List(Of State) object representing the retrieved record/s</remarks>
        Public Function RetrieveStates(Optional ByVal StateID As Integer = -1, Optional ByVal ConnectionString As String = "") As List(Of State)
            Dim cmd As SqlCommand

            Try

                cmd = New SqlCommand("prk.RetrieveStates")
                cmd.CommandType = CommandType.StoredProcedure

                ' -1 is the "not given" value: the procedure then gets no @StateID and runs with
                ' whatever default it declares for it.
                If StateID <> -1 Then
                    cmd.Parameters.Add("@StateID", SqlDbType.Int).Value = StateID
                End If

                ' Without a connection string the command carries no connection, so
                ' GetListFromCommand decides which connection to use.
                If Not String.IsNullOrEmpty(ConnectionString) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                Return GetListFromCommand(Of State)(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", NameOf(RetrieveStates)), ex)
                Throw
            Finally
                ' Finally also runs after the Return above, so the command is disposed only once
                ' the list has been built.
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Util function, returns the passed String unchanged
        ''' </summary>
        Public Shared Function NormalizeLicensePlate(ByVal LicensePlate As String) As String
            ' Gives back the same string, Nothing included, with no trimming or case change.
            Return LicensePlate
        End Function

        ''' <summary>
        ''' Makes two checks: every plate character must be a letter, a digit or '.', and the state
        ''' abbreviation must return at least one row. The plate itself is never sent to the
        ''' database. "ABC.123" passes the first check, while "AB-123" returns False at '-' without
        ''' a query. An empty plate passes, and Nothing throws on .Length, which is logged and
        ''' rethrown.
        ''' </summary>
        Public Function IsValidLicensePlate(ByVal LicensePlate As String, ByVal LicensePlateStateAbbrev As String) As Boolean
            Dim cmd As SqlCommand
            Dim States As List(Of State)

            Try
                'Parameter Validation.
                For i = 0 To LicensePlate.Length - 1
                    'Check each character and report those characters that aren't alphanumeric.
                    If Not (Char.IsLetterOrDigit(LicensePlate.Chars(i)) _
                      Or LicensePlate.Chars(i) = "."c) Then
                        ' This early return leaves cmd unassigned, which is why Finally tests it
                        ' for Nothing.
                        Return False
                    End If
                Next

                cmd = New SqlCommand("prk.RetrieveStateByAbbrev")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                ' The abbreviation is declared as NVarChar with length 5.
                cmd.Parameters.Add("@StateAbbrev", SqlDbType.NVarChar, 5).Value = LicensePlateStateAbbrev
                States = GetListFromCommand(Of State)(cmd)

                ' Any matching row makes the plate valid; the plate and the state are not checked
                ' against each other.
                If States.Count > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                IsValidLicensePlate = False
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", NameOf(IsValidLicensePlate)), ex)
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                States = Nothing
            End Try

        End Function

        ''' <summary>
        ''' Uses the same procedure as IsValidLicensePlate but returns the single mapped item rather
        ''' than a count.
        ''' </summary>
        Public Function RetrieveStateByAbbrev(ByVal Abbrev As String, Optional connectionString As String = "") As State
            'Method to Call the SP, check error codes, etc.
            Dim cmd As SqlCommand
            Dim ret As State

            Try
                cmd = New SqlCommand("prk.RetrieveStateByAbbrev")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                cmd.Parameters.Add("@StateAbbrev", SqlDbType.NVarChar, 5).Value = Abbrev

                ' The connection-string overload is used only when a non-empty string is given.
                If String.IsNullOrEmpty(connectionString) Then
                    ret = GetItemFromCommand(Of State)(cmd)
                Else
                    ret = GetItemFromCommand(Of State)(cmd, connectionString)
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", NameOf(RetrieveStateByAbbrev)), ex)

                ret = Nothing
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
            ' Reached only on success, because the Catch rethrows.
            Return ret
        End Function

        Public Function AddUpdateOrDeleteState(ByVal State As State, ByVal Action As Integer, ByVal AUI As AuthenticatedUserInformation, Optional ByRef errorNumber As Integer = 0, Optional ByRef errorMessage As String = "") As Boolean
            'Method to Call the SP, check error codes, etc.
            Dim cmd As SqlCommand
            Dim ds As DataSet

            Try
                cmd = New SqlCommand("prk.AddUpdateOrDeleteState")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlParameter("@StateID", SqlDbType.Int)).Value = State.StateID
                cmd.Parameters.Add(New SqlParameter("@Orderby", SqlDbType.NVarChar)).Value = State.OrderBy

                ' An empty description or abbreviation is left out rather than sent, so the
                ' procedure applies its own default for it.
                If Action <> 3 Then
                    If Not String.IsNullOrEmpty(State.StateDesc) Then
                        cmd.Parameters.Add(New SqlParameter("@StateDesc", SqlDbType.NVarChar)).Value = State.StateDesc
                    End If
                    If Not String.IsNullOrEmpty(State.StateAbbrev) Then
                        cmd.Parameters.Add(New SqlParameter("@StateAbbrev", SqlDbType.NVarChar)).Value = State.StateAbbrev
                    End If
                End If

                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' These output values are read only after GetDataSetFromCommand returns.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output

                If Not String.IsNullOrEmpty(AUI.Username) Then
                    cmd.Parameters.Add(New SqlParameter("@Username", SqlDbType.NVarChar)).Value = AUI.Username
                End If

                ds = GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first table must have an ErrorNumber column. If
                            ' it is missing or DBNull, the cast throws and the exception is logged
                            ' and rethrown.
                            errorNumber = CType(ds.Tables(0).Rows(0)("ErrorNumber"), Integer)
                            If errorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' If the procedure never sets @RowCount, its value is DBNull
                                    ' and this conversion throws into the Catch.
                                    If CType(cmd.Parameters("@RowCount").Value, Integer) > 0 Then
                                        AddUpdateOrDeleteState = True
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                ' For example, an insert sent with StateID 0 that
                                                ' gets @Identity 42 back leaves State.StateID as 42.
                                                State.StateID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        AddUpdateOrDeleteState = False
                                        ' errorNumber stays 0 here while the result is False, so
                                        ' callers must check the return value as well as
                                        ' errorNumber.
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                Else
                                    Return False
                                End If
                            Else
                                AddUpdateOrDeleteState = False
                                ' CStr throws on a DBNull column, such as a null ErrorProcedure,
                                ' so a partly filled error row ends in the Catch.
                                Dim errm As String = String.Format("An error ocurred on method {0}, StateDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", NameOf(AddUpdateOrDeleteState), CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage")))
                                _log.Error(errm)
                                If errm.Contains("An error ocurred on method AddUpdateOrDeleteState, StateDAL. ErrorNumer:2601, Severity:14, State:1, Procedure:AddUpdateOrDeleteState, Line:61, Message:Cannot insert duplicate key row in object 'prk.States' with unique index 'IX_state'.") Then
                                    'Fails because a state with the same abbreviation already exists
                                    errorMessage = "This State Abbreviation already exists"
                                ElseIf errm.Contains("An error ocurred on method AddUpdateOrDeleteState, StateDAL. ErrorNumer:2627, Severity:14, State:1, Procedure:AddUpdateOrDeleteState, Line:61, Message:Violation of UNIQUE KEY constraint 'UK_StateDesc'. Cannot insert duplicate key in object 'prk.States'.") Then
                                    'Fails because a state with the same Description already exists
                                    errorMessage = "This State already exists"
                                Else
                                    ' Only this branch replaces errorNumber; the two duplicate
                                    ' cases keep the server's 2601 or 2627.
                                    errorMessage = "An error ocurred trying to perform the operation."
                                    errorNumber = -1
                                End If
                            End If
                        Else
                            ' In this branch and the two below, errorNumber and errorMessage keep
                            ' whatever values the caller passed in.
                            AddUpdateOrDeleteState = False
                            _log.Error(String.Format("An error ocurred on method {0}, StateDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", NameOf(AddUpdateOrDeleteState)))
                        End If
                    Else
                        AddUpdateOrDeleteState = False
                        _log.Error(String.Format("An error ocurred on method {0}, StateDAL. DS.Tables = 0, expecting > 0 ", NameOf(AddUpdateOrDeleteState)))
                    End If
                Else
                    AddUpdateOrDeleteState = False
                    _log.Error(String.Format("An error ocurred on method {0}, StateDAL. DS variable is nothing", NameOf(AddUpdateOrDeleteState)))
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, StateDAL.", NameOf(AddUpdateOrDeleteState)), ex)
                AddUpdateOrDeleteState = False
                Throw
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                ' The DataSet is disposed after the function result has already been decided.
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

        End Function

    End Class
End Namespace
