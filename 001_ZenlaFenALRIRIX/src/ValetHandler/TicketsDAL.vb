' Answers valet-ticket status questions and loads ticket records by running SQL Server stored
' procedures through helper methods inherited from the generic data-access base class. Each method
' follows the same steps. It builds a stored-procedure SqlCommand and adds the lookup key. It
' usually adds a property ID read from configuration into the instance field _PropertyID. It then
' runs the command through GetValueFromCommand, GetListFromCommand or GetDataSetFromCommand, and
' disposes the command in a Finally block. The Is* checks and RetrieveTicketTransID log failures
' and rethrow them, while the Retrieve* loaders log failures and return Nothing. The loaders share
' one procedure for ticket-number, license-plate and VIP lookups and map up to three result sets
' onto one TicketInformation.
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler
    Partial Public Class TicketsDAL
        Inherits CommonUtilities.GenericDALv2(Of TicketInformation)

#Region "Methods"


        ''' <summary>
        ''' Checks if is and issued ticket.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsIssuedTicket(TicketNumber As String) As Boolean
            ' The answer is the single value returned by val.IsIssuedTicket, converted to Boolean
            ' on assignment. It is only returned after GetValueFromCommand succeeds, because every
            ' exception is rethrown from the Catch.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsIssuedTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                ' Only property IDs above 1 are sent. At 1, the default, the @PropertyID parameter
                ' is left off entirely. For example, a configured value of 3 adds @PropertyID = 3
                ' typed as Int, while a value of 1 sends only @TicketNumber.
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                ' No connection string is passed, so the helper's one-argument overload chooses
                ' the connection.
                result = GetValueFromCommand(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsIssuedTicket"), ex)

                ' Throw without an argument rethrows the same exception with its original stack
                ' trace. Callers must handle database failures themselves, because nothing is
                ' turned into a False result here.
                Throw
            Finally
                ' Finally runs on success and on the rethrow path alike, so the command is
                ' released even when the exception propagates.
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if is and requested ticket.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsRequestedTicket(TicketNumber As String, Optional ByVal connstr As String = "") As Boolean
            ' This uses the same pattern as IsIssuedTicket against val.IsRequestedTicket. An
            ' optional connection string can redirect the query to another database.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsRequestedTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                ' A null or empty connstr falls back to the one-argument helper overload, so
                ' passing "" and omitting the argument behave the same.
                If (Not String.IsNullOrEmpty(connstr)) Then
                    result = GetValueFromCommand(cmd, connstr)
                Else
                    result = GetValueFromCommand(cmd)
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsRequestedTicket"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if is and requested ticket using connection from parameter.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsRequestedTicketUsinConn(ByVal TicketNumber As String, ByVal Conn As SqlClient.SqlConnection) As Boolean
            ' This runs the same procedure as IsRequestedTicket, but on a connection supplied by
            ' the caller. That lets the caller keep the check on its own connection. This method
            ' never opens, closes or disposes Conn; that stays with the caller.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsRequestedTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                ' Binding the command to Conn is the only difference from IsRequestedTicket, so
                ' the helper receives a command that already carries the caller's connection.
                cmd.Connection = Conn

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                ' The value is taken as a String first. A null or empty value leaves result False.
                ' Any other text goes through Visual Basic's String-to-Boolean conversion: "True"
                ' or a nonzero numeric string gives True, and "False" or "0" gives False. Any
                ' other text throws, and the exception is logged and rethrown.
                Dim Value As String = GetValueFromCommand(cmd)
                If Not String.IsNullOrEmpty(Value) Then
                    result = Value
                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsRequestedTicket"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if is requested ticket that unpaid
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsRequestedUnpaidTicket(TicketNumber As String) As Boolean
            ' This asks val.IsRequestedUnpaidTicket about the ticket, sending the optional
            ' property ID. It returns the procedure's single value as a Boolean, and errors are
            ' logged under this method's name and rethrown.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsRequestedUnpaidTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                result = GetValueFromCommand(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsRequestedUnpaidTicket"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if is request in the future.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsRequestInTheFuture(TicketNumber As String) As Boolean
            ' This asks val.IsRequestInTheFuture about the ticket, with the same property-ID rule
            ' and the same log-and-rethrow handling as the other checks.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsRequestInTheFuture")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                result = GetValueFromCommand(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsRequestInTheFuture"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if is a valid ticket number.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsTicketNumberValid(TicketNumber As String, GuestTypeID As Integer) As Boolean
            ' Validation happens here in code rather than in SQL. The method loads the guest
            ' type's TicketPrefix, TicketStart and TicketEnd through prk.RetrieveGuestType,
            ' separates the prefix from the number, and checks the numeric remainder against an
            ' inclusive range. No property ID is sent for this lookup.
            Dim result As Boolean = False
            Dim gtl As List(Of BRAMEVEX_Objects.GuestType) = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("prk.RetrieveGuestType")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@GuestTypeID", GuestTypeID))

                ' Only the first guest-type row is used below. If the procedure returns no rows,
                ' gtl(0) throws, and the Catch logs the exception and rethrows it.
                gtl = GetListFromCommand(Of BRAMEVEX_Objects.GuestType)(cmd)

                Dim prefix As String = String.Empty
                Dim ticket As String = String.Empty

                ' InStr is 1-based and returns 0 when the prefix is absent. The prefix takes
                ' everything up to and including the first match, and the ticket takes everything
                ' after it. With TicketPrefix "VP", "VP1234" gives indx 1, prefix "VP" and ticket
                ' "1234". "A-VP12" gives indx 3, prefix "A-VP" and ticket "12". An empty
                ' TicketPrefix makes InStr return 1, so prefix becomes "" and ticket is the whole
                ' number.
                Dim indx As Integer = InStr(TicketNumber, gtl(0).TicketPrefix)
                If indx > 0 Then
                    prefix = Left(TicketNumber, indx - 1 + gtl(0).TicketPrefix.Length)
                    ticket = Right(TicketNumber, TicketNumber.Length - (indx - 1) - gtl(0).TicketPrefix.Length)
                Else
                    ' When the prefix is not found, prefix stays empty. A guest type that requires
                    ' a prefix therefore fails the prefix comparison that follows.
                    ticket = TicketNumber
                End If

                ' perform validations
                ' 1) does the prefixes match
                If gtl(0).TicketPrefix <> String.Empty AndAlso gtl(0).TicketPrefix <> prefix Then Return False

                ' The prefix comparison above requires the text before the match to be exactly the
                ' guest type's prefix, so "A-VP12" is rejected for prefix "VP". CInt throws
                ' InvalidCastException for non-numeric text such as "12B". That exception reaches
                ' the Catch and is rethrown rather than producing False.
                Dim T As Integer = CInt(ticket)
                ' TicketStart and TicketEnd also pass through CInt, so both must hold values that
                ' convert to Integer.
                Dim TS As Integer = CInt(gtl(0).TicketStart)
                Dim TE As Integer = CInt(gtl(0).TicketEnd)

                ' 2) is ticket <= Ticket End and ticket >= ticket start
                If (T > TE) Or (T < TS) Then Return False

                ' Both bounds are inclusive. With TicketStart 1000 and TicketEnd 1999, "VP1000"
                ' and "VP1999" pass and "VP2000" fails. A Return False inside the Try still runs
                ' the Finally, so the command is disposed on every path.
                result = True

            Catch ex As Exception
                result = False

                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsTicketNumberValid"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
                gtl = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if the ticket is retrieved.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsRetrievedTicket(TicketNumber As String, Optional ByVal ConnectionString As String = "") As Boolean
            ' ConnectionString is handed to the two-argument helper as given, even when it is
            ' empty. IsRequestedTicket instead picks the overload by checking its string first.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsRetrievedTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                ' Any exception from this call is logged and rethrown, so result is only returned
                ' after a successful read.
                result = GetValueFromCommand(cmd, ConnectionString)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsRetrievedTicket"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if the ticket is delivered.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsDeliveredTicket(TicketNumber As String, Optional ByVal ConnectionString As String = "") As Boolean
            ' This asks val.IsDeliveredTicket with the ticket number and optional property ID. The
            ' connection string is passed straight through to the helper, as in IsRetrievedTicket.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsDeliveredTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                result = GetValueFromCommand(cmd, ConnectionString)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsDeliveredTicket"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if is a paid ticket.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsPaidTicket(TicketNumber As String) As Boolean

            ' This asks val.IsPaidTicket with the ticket number and optional property ID, using
            ' the helper's default connection. Failures are logged and rethrown.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsPaidTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                result = GetValueFromCommand(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsPaidTicket"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks the the ticket is re-parked.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsReParkedTicket(ParkingTransID As Long, OriginalTicketNumber As String, Customer As String, Optional ByVal ConnectionString As String = "") As Boolean
            ' Unlike the ticket-number checks, this one identifies the parking case by transaction
            ' ID, original ticket number and customer. It never adds @PropertyID, whatever is
            ' configured.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsReParkedTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ParkingTransID", ParkingTransID))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@OriginalTicketNumber", OriginalTicketNumber))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Customer", Customer))

                ' ConnectionString is passed to the helper unchanged, including when it is left at
                ' its empty default.
                result = GetValueFromCommand(cmd, ConnectionString)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsReParkedTicket"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if the ticket is generated.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsGeneratedTicket(TicketNumber As String) As Boolean
            ' This asks val.IsGeneratedTicket with the ticket number and optional property ID on
            ' the default connection, and rethrows any failure after logging it.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsGeneratedTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                result = GetValueFromCommand(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsDeliveredTicket"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Checks if the ticket is scrubbed.
        ''' </summary>
        ''' <returns>bool</returns>
        Public Function IsScrubbedTicket(TicketNumber As String) As Boolean
            ' This asks val.IsScrubbedTicket with the ticket number and optional property ID on
            ' the default connection, and rethrows any failure after logging it.
            Dim result As Boolean = False
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.IsScrubbedTicket")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                result = GetValueFromCommand(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "IsScrubbedTicket"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Retrieves the ticket transaction id.
        ''' </summary>
        ''' <returns>long</returns>
        Public Function RetrieveTicketTransID(TicketNumber As String) As Long
            ' result starts at 0, but it is only returned after a successful call, because
            ' failures are rethrown.
            Dim result As Long = 0
            Dim cmd As SqlClient.SqlCommand = Nothing
            Try
                cmd = New SqlClient.SqlCommand("val.RetrieveTicketTransID")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                ' The helper's value is converted to Long on assignment, so the procedure must
                ' return something numeric.
                result = GetValueFromCommand(cmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketTransID"), ex)

                Throw
            Finally
                If (cmd IsNot Nothing) Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return result
        End Function


        ''' <summary>
        ''' Retrieves tickey by ticket number.
        ''' </summary>
        ''' <returns>ticketInformation</returns>
        Public Function RetrieveTicketByTicketNumber(TicketNumber As String, Optional ByVal connstr As String = "", Optional ByVal conn As SqlClient.SqlConnection = Nothing) As TicketInformation
            ' This loads the full arrival record for a ticket. Unlike the Is* checks, failures are
            ' logged and swallowed here. A Nothing result can therefore mean either no matching
            ' row or a database error.
            Dim result As TicketInformation = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet
            Try
                ' The same procedure serves lookups by ticket number, license plate and VIP
                ' number. Only the set of parameters added decides which key it searches on.
                cmd = New SqlClient.SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If


                ' Connection precedence works in three steps. A non-empty connstr wins and conn is
                ' ignored. Otherwise a supplied conn is bound to the command. With neither, the
                ' helper's default connection is used. conn is never closed or disposed here.
                If (Not String.IsNullOrEmpty(connstr)) Then
                    ds = GetDataSetFromCommand(cmd, connstr)
                Else
                    If (conn IsNot Nothing) Then
                        cmd.Connection = conn
                    End If
                    ds = GetDataSetFromCommand(cmd)
                End If

                ' Result sets are mapped by position. Only the first row of table 0 becomes the
                ' ticket. The first row of table 1 becomes ParkingCustom, and every row of table 2
                ' becomes Damages. When the procedure returns fewer tables, those properties are
                ' simply left unset.
                If (ds IsNot Nothing AndAlso ds.Tables.Count > 0) Then
                    If (ds.Tables(0).Rows.Count > 0) Then
                        result = New TicketInformation
                        result = CommonUtilities.ConnectionHelper.ConvertToList(Of TicketInformation)(ds.Tables(0))(0)
                    End If

                    If (ds.Tables.Count > 1) Then
                        If (ds.Tables(1).Rows.Count > 0) Then
                            result.ParkingCustom = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingCustom)(ds.Tables(1))(0)
                        End If
                    End If

                    If (ds.Tables.Count > 2) Then
                        If (ds.Tables(2).Rows.Count > 0) Then
                            result.Damages = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingDamage)(ds.Tables(2))
                        End If
                    End If

                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByTicketNumber"), ex)
                ' Setting Nothing instead of rethrowing lets callers carry on after a failed
                ' lookup, at the cost of losing the error details, which exist only in the log.
                result = Nothing
            Finally
                If (cmd IsNot Nothing) Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                ' The DataSet is disposed on both the success and the failure path, after the
                ' mapping above has finished with it.
                If (ds IsNot Nothing) Then
                    ds.Dispose()
                    ds = Nothing
                End If

            End Try

            Return result
        End Function

        ''' <summary>
        ''' Retrieves tickey by ticket number using a connection from parameter.
        ''' </summary>
        ''' <returns>ticketInformation</returns>
        Public Function RetrieveTicketByTicketNumberUsingConn(TicketNumber As String, Optional ByVal conn As SqlClient.SqlConnection = Nothing) As TicketInformation
            ' This performs the same lookup and mapping as RetrieveTicketByTicketNumber, without
            ' the connection-string option. It also writes an Info log entry naming the class and
            ' method, found through reflection on the current method.
            Dim result As TicketInformation = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet
            Try
                _log.Info(String.Format("Entering {0} - {1}", System.Reflection.MethodBase.GetCurrentMethod.ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod.Name))
                cmd = New SqlClient.SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@TicketNumber", TicketNumber))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                ' With conn given, the command runs on the caller's connection, which this method
                ' leaves for the caller to manage. Without it, the helper's default connection is
                ' used.
                If (conn IsNot Nothing) Then
                    cmd.Connection = conn
                End If
                ds = GetDataSetFromCommand(cmd)

                ' The table mapping is identical to RetrieveTicketByTicketNumber: the ticket row,
                ' then the first ParkingCustom row, then all damage rows.
                If (ds IsNot Nothing AndAlso ds.Tables.Count > 0) Then
                    If (ds.Tables(0).Rows.Count > 0) Then
                        result = New TicketInformation
                        result = CommonUtilities.ConnectionHelper.ConvertToList(Of TicketInformation)(ds.Tables(0))(0)
                    End If

                    If (ds.Tables.Count > 1) Then
                        If (ds.Tables(1).Rows.Count > 0) Then
                            result.ParkingCustom = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingCustom)(ds.Tables(1))(0)
                        End If
                    End If

                    If (ds.Tables.Count > 2) Then
                        If (ds.Tables(2).Rows.Count > 0) Then
                            result.Damages = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingDamage)(ds.Tables(2))
                        End If
                    End If

                End If

            Catch ex As Exception
                ' Errors are logged under this method's name and turned into a Nothing result
                ' rather than rethrown.
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByTicketNumberUsingConn"), ex)
                result = Nothing
            Finally
                If (cmd IsNot Nothing) Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If (ds IsNot Nothing) Then
                    ds.Dispose()
                    ds = Nothing
                End If

            End Try

            Return result
        End Function

        ''' <summary>
        ''' Retrieves tickey by license plate.
        ''' </summary>
        ''' <returns>ticketInformation</returns>
        Public Function RetrieveTicketByLicensePlate(LicensePlate As String, LicensePlateStateAbbrev As String, Optional ByVal connstr As String = "", Optional ByVal conn As SqlClient.SqlConnection = Nothing) As TicketInformation
            ' This searches by plate plus state abbreviation instead of ticket number. It uses the
            ' same procedure, property-ID rule, connection precedence and result-set mapping as
            ' RetrieveTicketByTicketNumber.
            Dim result As TicketInformation = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet
            Try
                cmd = New SqlClient.SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@License", LicensePlate))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@LicenseStateAbbrev", LicensePlateStateAbbrev))

                '--- determine if we should add the PropertyID
                Me._PropertyID = CommonUtilities.ConfigHandler.GetConfigValue("PropertyID", "1")
                If (Me._PropertyID > 1) Then
                    cmd.Parameters.Add(New SqlClient.SqlParameter("@PropertyID", SqlDbType.Int)).Value = Me._PropertyID
                End If

                If (Not String.IsNullOrEmpty(connstr)) Then
                    ds = GetDataSetFromCommand(cmd, connstr)
                Else
                    If (conn IsNot Nothing) Then
                        cmd.Connection = conn
                    End If
                    ds = GetDataSetFromCommand(cmd)
                End If

                If (ds IsNot Nothing AndAlso ds.Tables.Count > 0) Then
                    If (ds.Tables(0).Rows.Count > 0) Then
                        ' When table 0 holds several rows, only the first is returned. Which row
                        ' that is depends on the order the procedure returns them in.
                        result = CommonUtilities.ConnectionHelper.ConvertToList(Of TicketInformation)(ds.Tables(0))(0)
                    End If

                    If (ds.Tables.Count > 1) Then
                        If (ds.Tables(1).Rows.Count > 0) Then
                            result.ParkingCustom = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingCustom)(ds.Tables(1))(0)
                        End If
                    End If

                    If (ds.Tables.Count > 2) Then
                        If (ds.Tables(2).Rows.Count > 0) Then
                            result.Damages = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingDamage)(ds.Tables(2))
                        End If
                    End If

                End If

            Catch ex As Exception
                ' As with the other loaders, a failure is logged and the caller receives Nothing.
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByLicensePlate"), ex)
                result = Nothing
            Finally
                If (cmd IsNot Nothing) Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                If (ds IsNot Nothing) Then
                    ds.Dispose()
                    ds = Nothing
                End If

            End Try

            Return result
        End Function

        ''' <summary>
        ''' Retrieves ticket by VIP number.
        ''' </summary>
        ''' <returns>ticketInformation</returns>
        Public Function RetrieveTicketByVIPNumber(VIPNumber As String, Optional ByVal ConnectionString As String = "") As TicketInformation
            ' This looks up a ticket by VIP number only. No property ID is added, and
            ' ConnectionString is passed straight through to the helper even when it is empty.
            Dim result As TicketInformation = Nothing
            Dim cmd As SqlClient.SqlCommand = Nothing
            Dim ds As DataSet
            Try
                cmd = New SqlClient.SqlCommand("val.GetArrivalInfoByTicketNumberLicenseReservationNumber")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                cmd.Parameters.Add(New SqlClient.SqlParameter("@VIPNumber", VIPNumber))

                ds = GetDataSetFromCommand(cmd, ConnectionString)

                ' The three result sets are mapped the same way as in the other loaders: the first
                ' ticket row, the first ParkingCustom row, and all damage rows.
                If (ds IsNot Nothing AndAlso ds.Tables.Count > 0) Then
                    If (ds.Tables(0).Rows.Count > 0) Then
                        result = CommonUtilities.ConnectionHelper.ConvertToList(Of TicketInformation)(ds.Tables(0))(0)
                    End If

                    If (ds.Tables.Count > 1) Then
                        If (ds.Tables(1).Rows.Count > 0) Then
                            result.ParkingCustom = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingCustom)(ds.Tables(1))(0)
                        End If
                    End If

                    If (ds.Tables.Count > 2) Then

                        If (ds.Tables(2).Rows.Count > 0) Then
                            result.Damages = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingDamage)(ds.Tables(2))
                        End If
                    End If

                End If

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveTicketByVIPNumber"), ex)
                ' The failure is logged and swallowed here, so the caller receives Nothing rather
                ' than an exception.
                result = Nothing
            Finally
                If (cmd IsNot Nothing) Then
                    cmd.Dispose()
                End If
                cmd = Nothing

                ' The DataSet is released whether the lookup succeeded or failed.
                If (ds IsNot Nothing) Then
                    ds.Dispose()
                    ds = Nothing
                End If

            End Try

            Return result
        End Function


#End Region



    End Class
End Namespace
