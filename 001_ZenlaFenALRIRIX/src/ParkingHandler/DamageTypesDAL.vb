' Reads the damage type list and writes guest type records, both through stored procedures run by
' the inherited GenericDALv2 helpers. The read returns the list, or Nothing on failure. The write
' builds parameters by Action, runs prk.AddUpdateOrDeleteGuestTypes, and judges the outcome from a
' status row in the first result table plus the @RowCount output parameter. It hands the
' procedure's error number back through ErrorID.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
''' <summary>
''' The generic argument is Application, so the read below calls the generic GetListFromCommand(Of
''' DamageType) overload to map rows to DamageType.
''' </summary>
Public Class DamageTypesDAL
    Inherits GenericDALv2(Of Application)
    ''' <summary>
    ''' Returns a list of all Damage Types
    ''' </summary>
    Public Function RetrieveDamagesTypes() As List(Of DamageType)
        Dim Command As SqlCommand
        Try
            Command = New SqlCommand("prk.RetrieveDamageTypes")
            Command.CommandType = CommandType.StoredProcedure
            Command.Parameters.Clear()
            Return MyBase.GetListFromCommand(Of DamageType)(Command)
        Catch ex As Exception
            _log.Error($"An error ocurred on method RetrieveGuestTypes, ParkingHandler.", ex)
            ' Nothing, not an empty list, tells the caller that the read failed.
            Return Nothing
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            Command = Nothing
        End Try
    End Function

    Public Function AddUpdateOrDeleteDamageType(ByRef GuestType As GuestType, ByVal Action As Integer, ByVal UserName As String, ByRef ErrorID As Integer) As Boolean
        Dim Command As SqlCommand
        Dim nErrorID As Integer
        Dim Resultado As Boolean
        Dim DS As DataSet

        Try
            Command = New SqlCommand("prk.AddUpdateOrDeleteGuestTypes")
            Command.CommandType = CommandType.StoredProcedure
            ' @GuestTypeID is sent for every action, including Action 1, where the new key comes
            ' back through @Identity instead.
            Command.Parameters.Add("@GuestTypeID", SqlDbType.Int).Value = GuestType.GuestTypeID
            ' The data fields are sent for any action other than 3. GuestTypeDesc and TicketPrefix
            ' are omitted when they are empty.
            If Action <> 3 Then
                If Not String.IsNullOrEmpty(GuestType.GuestTypeDesc) Then
                    Command.Parameters.Add("@GuestTypeDesc", SqlDbType.NVarChar).Value = GuestType.GuestTypeDesc
                End If
                Command.Parameters.Add("@SystemGuestTypeID", SqlDbType.Int).Value = GuestType.SystemGuestTypeID
                If Not String.IsNullOrEmpty(GuestType.TicketPrefix) Then
                    Command.Parameters.Add("@TicketPrefix", SqlDbType.NVarChar).Value = GuestType.TicketPrefix
                End If
                Command.Parameters.Add("@TicketStart", SqlDbType.NVarChar).Value = GuestType.TicketStart
                Command.Parameters.Add("@TicketEnd", SqlDbType.NVarChar).Value = GuestType.TicketEnd
                Command.Parameters.Add("@DefaultRateID", SqlDbType.Int).Value = GuestType.DefaultRateID
                Command.Parameters.Add("@RequestPriority", SqlDbType.Int).Value = GuestType.RequestPriority
                Command.Parameters.Add("@AllowValetPleaseRequest", SqlDbType.Bit).Value = GuestType.AllowValetPleaseRequest
                Command.Parameters.Add("@AllowSMSRequest", SqlDbType.Bit).Value = GuestType.AllowSMSRequest
                Command.Parameters.Add("@UseAsDefault", SqlDbType.Bit).Value = GuestType.UseAsDefault
                ' PropertyID comes from configuration as text with "1" as the default, and
                ' @PropertyID is sent only when that value is numerically above 1.
                _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
                If _PropertyID > 1 Then Command.Parameters.Add("@PropertyID", SqlDbType.Int).Value = _PropertyID
            End If
            Command.Parameters.Add("@Action", SqlDbType.Int).Value = Action
            Command.Parameters.Add("@RowCount", SqlDbType.Int).Direction = ParameterDirection.Output
            Command.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output
            Command.Parameters.Add("@UserName", SqlDbType.NVarChar).Value = UserName

            DS = MyBase.GetDataSetFromCommand(Command)

            If DS IsNot Nothing Then
                If DS.Tables.Count > 0 Then
                    If DS.Tables(0).Rows.Count > 0 Then
                        ' ErrorNumber 0 means success. 1030 is handed back through ErrorID without
                        ' an error log. Any other number is logged with the row's severity, state,
                        ' procedure, line and message.
                        nErrorID = DS.Tables(0).Rows(0)("ErrorNumber")
                        If nErrorID = 0 Then
                            If Command.Parameters.Contains("@RowCount") Then
                                If CInt(Command.Parameters("@RowCount").Value) > 0 Then
                                    Resultado = True
                                    If Action = 1 Then
                                        If Command.Parameters.Contains("@Identity") Then
                                            GuestType.GuestTypeID = Command.Parameters("@Identity").Value
                                        End If
                                    End If
                                Else
                                    Resultado = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            If nErrorID = 1030 Then
                                Resultado = False
                                ErrorID = nErrorID
                            Else
                                Resultado = False
                                _log.Error($"An error ocurred on method AddUpdateOrDeleteTax, TaxesDAL. ErrorNumer:{DS.Tables(0).Rows(0)("ErrorNumber")}, Severity:{DS.Tables(0).Rows(0)("ErrorSeverity")}, State:{DS.Tables(0).Rows(0)("ErrorState")}, Procedure:{DS.Tables(0).Rows(0)("ErrorProcedure")}, Line:{DS.Tables(0).Rows(0)("ErrorLine")}, Message:{DS.Tables(0).Rows(0)("ErrorMessage")} ")
                            End If
                        End If
                    Else
                        Resultado = False
                        _log.Error($"An error ocurred on method AddUpdateOrDeleteGuestType, GuestTypesDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ")
                    End If
                Else
                    Resultado = False
                    _log.Error($"An error ocurred on method AddUpdateOrDeleteGuestType, GuestTypesDAL. DS.Tables = 0, expecting > 0 ")
                End If
            Else
                Resultado = False
                _log.Error($"An error ocurred on method AddUpdateOrDeleteGuestType, GuestTypesDAL. DS variable is nothing")
            End If
        Catch ex As Exception
            _log.Error($"An error ocurred on method AddUpdateOrDeleteGuestType, GuestTypesDAL.", ex)
            Resultado = False
            ' Exceptions are logged and rethrown, so the ByRef ErrorID is not assigned on that
            ' path.
            Throw
        Finally
            If Command IsNot Nothing Then Command.Dispose()
            Command = Nothing
            If DS IsNot Nothing Then
                DS.Dispose()
                DS = Nothing
            End If
        End Try

        ' ErrorID receives nErrorID on every path that does not throw. It stays 0 when no status
        ' row was read, and otherwise carries the procedure's number, whether logged or not.
        ErrorID = nErrorID
        Return Resultado
    End Function

End Class
End Namespace
