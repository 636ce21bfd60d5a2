' Lists recipients and adds, updates or deletes them through stored procedures. Each method builds
' a SqlCommand and adds an optional parameter only when the caller supplies a value other than the
' sentinel. Before executing, both methods read the PropertyID setting from configuration and send
' it only when it is above 1. On error the list method logs and returns Nothing, while the change
' method logs and rethrows. Both dispose the command in Finally.
Imports System.Data.SqlClient
Imports System.Reflection
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace SystemHandler
Public Class RecipientDAL
    Inherits GenericDALv2(Of Recipient)


    Public Function RetrieveRecipientList(ByVal Optional AlertId As Integer = -1, ByVal Optional DeviceID As Integer = -1, ByVal Optional ReturnAllAndShowSelected As Boolean = False, ByVal Optional RecipientID As Integer = -1) As List(Of Recipient)
        Dim Command As SqlCommand = Nothing
        Try
            Command = New SqlCommand("syst.RetrieveRecipients")
            If Not AlertId.Equals(-1) Then
                Command.Parameters.Add(New SqlParameter("@AlertId", SqlDbType.Int)).Value = AlertId
            End If
            If Not DeviceID.Equals(-1) Then
                Command.Parameters.Add(New SqlParameter("@DeviceID", SqlDbType.Int)).Value = DeviceID
            End If
            If Not RecipientID.Equals(-1) Then
                Command.Parameters.Add(New SqlParameter("@RecipientId", SqlDbType.Int)).Value = RecipientID
            End If
            Command.Parameters.Add(New SqlParameter("@ReturnAllAndShowSelected", SqlDbType.Bit)).Value = ReturnAllAndShowSelected
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            ' The default of 1 leaves @PropertyID off, so a missing setting or a setting of 1
            ' sends no property filter. A setting of 3 sends @PropertyID=3.
            If _PropertyID > 1 Then
                Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            Command.CommandType = CommandType.StoredProcedure
            Return GetListFromCommand(Of Recipient)(Command)
        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
            ' Errors are logged and then swallowed here, so callers get Nothing instead of an
            ' exception and must check for it before using the list.
            Return Nothing
        Finally
            If Not Command Is Nothing Then Command.Dispose()
            Command = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Add/Update or delete a Recipient
    ''' </summary>
    ''' <param name="RecipientId">Recipient Id</param>
    ''' <param name="FullName">Recipient Full Name</param>
    ''' <param name="EmailAddress">Recipient Email Address</param>
    ''' <param name="PhoneNumber">Recipient Phone Number</param>
    ''' <param name="DeviceID">Device ID</param>
    Public Function AddUpdateOrDeleteRecipient(ByRef RecipientId As Int64, ByVal FullName As String, ByVal EmailAddress As String, ByVal PhoneNumber As String, ByVal DeviceID As String, ByVal Action As Integer) As Boolean
        Dim Command As SqlCommand = Nothing

        Try
            Command = New SqlCommand("syst.AddUpdateOrDeleteRecipient")

            ' The existing id is sent only when it is not -1 and the action is 2 or the Delete
            ' value. For any other action @RecipientId is not passed.
            If Not RecipientId.Equals(-1L) And (Action = 2 Or Action = EnumDBAction.Delete) Then
                Command.Parameters.Add(New SqlParameter("@RecipientId", SqlDbType.Int)).Value = RecipientId
            End If
            Command.Parameters.Add(New SqlParameter("@FullName", SqlDbType.NVarChar)).Value = FullName
            Command.Parameters.Add(New SqlParameter("@EmailAddress", SqlDbType.NVarChar)).Value = EmailAddress
            Command.Parameters.Add(New SqlParameter("@PhoneNumber", SqlDbType.NVarChar)).Value = PhoneNumber
            ' An empty or non-numeric DeviceID is sent as DBNull, so a value such as "abc" does
            ' not fail the conversion. A value such as "12" goes through CInt and CheckSqlInt
            ' before it is sent.
            If Not String.IsNullOrEmpty(DeviceID) And IsNumeric(DeviceID) Then
                Command.Parameters.Add(New SqlParameter("@DeviceID", SqlDbType.Int)).Value = CommonUtilities.DBHelper.CheckSqlInt(IIf(String.IsNullOrEmpty(DeviceID), -1, CInt(DeviceID)))
            Else
                Command.Parameters.Add(New SqlParameter("@DeviceID", SqlDbType.Int)).Value = DBNull.Value
            End If
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            If _PropertyID > 1 Then
                Command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            Command.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            Command.Parameters.Add(New SqlParameter("@Identity", SqlDbType.BigInt)).Direction = ParameterDirection.Output
            Command.CommandType = CommandType.StoredProcedure

            ' Only a returned value of "1" counts as success; any other value gives False without
            ' an exception. On a successful Add, a non-DBNull @Identity output is written back
            ' into the ByRef RecipientId, so the caller's variable then holds the new key.
            Select Case GetValueFromCommand(Command)
                Case "1"
                    If Action = EnumDBAction.Add Then
                        If Not IsDBNull(Command.Parameters("@Identity").Value) Then
                            RecipientId = Command.Parameters("@Identity").Value
                        End If
                    End If
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            _log.Error(String.Format("{0} - {1}", System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName, System.Reflection.MethodBase.GetCurrentMethod().Name), ex)
            AddUpdateOrDeleteRecipient = False
            Throw
        Finally
            If Not (Command Is Nothing) Then
                Command.Dispose()
            End If
            Command = Nothing
        End Try
    End Function

End Class
End Namespace
