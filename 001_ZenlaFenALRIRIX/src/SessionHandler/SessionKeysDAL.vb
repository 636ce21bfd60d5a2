' Wraps the syst session-key stored procedures in a data-access class built on GenericDALv2(Of
' SessionKey). It reads, inserts and deletes a user's session key per application, and it stores
' or looks up an authorization token. Each method builds its own StoredProcedure command and hands
' it to an inherited helper: GetListFromCommand for rows mapped to SessionKey, or
' GetValueFromCommand for a single value. The command is disposed in Finally. ApplicationID
' defaults to 0 in every method that takes it, so calls that omit it all share that value.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace SessionHandler
Public Class SessionKeysDAL
    Inherits GenericDALv2(Of SessionKey)
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns every SessionKey row the procedure yields for the user and application, mapped by
    ''' the inherited list helper. Unlike the other methods here, a failure is logged and then
    ''' rethrown, so callers see the exception rather than Nothing.
    ''' </summary>
    Public Function RetrieveSessionKey(ByVal UserID As String, Optional ByVal ApplicationID As Integer = 0) As List(Of SessionKey)
        Dim cmd As SqlClient.SqlCommand
        Try

            'Setting the command that will be executed 
            cmd = New SqlClient.SqlCommand("syst.RetrieveSessionKey")

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            ' UserID arrives as text but is bound to an Int parameter, so it must hold a whole
            ' number. For example, "42" converts at execution, while "abc" fails and goes to the
            ' Catch.
            cmd.Parameters.Add("@UserID", SqlDbType.Int, 20).Value = UserID
            cmd.Parameters.Add("@ApplicationID", SqlDbType.Int).Value = ApplicationID

            Return GetListFromCommand(Of SessionKey)(cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SessionHandler.", "RetrieveSessionKey"), ex)
            RetrieveSessionKey = Nothing

            Throw
        Finally

            ' cmd is still Nothing if the SqlCommand constructor itself threw, so this check keeps
            ' Finally from raising a second exception over the first.
            If (Not cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Reports success only when the helper's single value reads as the text "1". Any other value,
    ''' or an exception (which is logged, not rethrown), yields False.
    ''' </summary>
    Public Function InsertSessionKey(ByVal UserID As String, ByVal SessionKey As String, Optional ByVal MAC As String = "", _
                                     Optional ByVal ApplicationID As Integer = 0) As Boolean
        Dim result As Boolean = False
        Dim cmd As SqlClient.SqlCommand
        Try
            'Setting the command that will be executed 
            cmd = New SqlClient.SqlCommand("syst.InsertSessionKey")

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = UserID
            cmd.Parameters.Add("@ApplicationID", SqlDbType.Int).Value = ApplicationID
            cmd.Parameters.Add("@SessionKey", SqlDbType.NVarChar, 30).Value = SessionKey
            ' With the default empty MAC, the @MAC parameter is left out of the call entirely
            ' rather than sent as an empty string.
            If MAC <> "" Then
                cmd.Parameters.Add("@MAC", SqlDbType.NVarChar).Value = MAC
            End If

            If GetValueFromCommand(cmd) = "1" Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SessionHandler.", "InsertSessionKey"), ex)
            result = False
        Finally
            If (Not cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try

        Return result
    End Function

    ''' <summary>
    ''' This method update the authorization token
    ''' </summary>
    ''' <param name="UserID"></param>
    ''' <param name="AuthorizationToken"></param>
    ''' <param name="ApplicationID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateAuthorizationToken(ByVal UserID As String, ByVal AuthorizationToken As String, Optional ByVal MAC As String = "", Optional ByVal ApplicationID As Integer = 0) As Boolean
        Dim result As Boolean = False
        Dim cmd As SqlClient.SqlCommand
        Try
            'Setting the command that will be executed 
            cmd = New SqlClient.SqlCommand("syst.AuthorizationTokenUpdate")

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = UserID
            cmd.Parameters.Add("@ApplicationID", SqlDbType.Int).Value = ApplicationID
            cmd.Parameters.Add("@AuthorizationToken", SqlDbType.NVarChar, 100).Value = AuthorizationToken
            If MAC <> "" Then
                cmd.Parameters.Add("@MAC", SqlDbType.NVarChar).Value = MAC
            End If

            ' Uses the same success rule as InsertSessionKey: True only for the value "1". The
            ' token parameter is declared with size 100, against 30 for the session key in
            ' InsertSessionKey.
            If GetValueFromCommand(cmd) = "1" Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SessionHandler.", "UpdateAuthorizationToken"), ex)
            result = False
        Finally
            If (Not cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Looks up the session key for a token and returns only the first row. An empty result or any
    ''' error (logged, not rethrown) gives Nothing, so callers cannot tell a missing token from a
    ''' failed query.
    ''' </summary>
    Public Function RetrieveSessionKeyByAuthorizationToken(ByVal AuthorizationToken As String) As SessionKey
        Dim cmd As SqlClient.SqlCommand
        Dim SessionKeyColl As List(Of SessionKey)
        Try

            'Setting the command that will be executed 
            cmd = New SqlClient.SqlCommand("syst.AuthorizationTokenRetrieve")

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@AuthorizationToken", SqlDbType.NVarChar).Value = AuthorizationToken
            SessionKeyColl = GetListFromCommand(Of SessionKey)(cmd)
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SessionHandler.", "RetrieveSessionKeyByAuthorizationToken"), ex)
            SessionKeyColl = Nothing
        Finally
            If (Not cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try

        If Not SessionKeyColl Is Nothing Then
            If SessionKeyColl.Count > 0 Then
                Return SessionKeyColl(0)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Reverses the success rule of the insert and update methods: here the value "0" from the
    ''' procedure means True, and "1" or anything else means False.
    ''' </summary>
    Public Function DeleteSessionKey(ByVal UserID As String, Optional ByVal ApplicationID As Integer = 0) As Boolean
        Dim result As Boolean = False
        Dim cmd As SqlClient.SqlCommand
        Try
            'Setting the command that will be executed 
            cmd = New SqlClient.SqlCommand("syst.DeleteSessionKey")

            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@UserID", SqlDbType.Int).Value = UserID
            cmd.Parameters.Add("@ApplicationID", SqlDbType.Int).Value = ApplicationID

            If GetValueFromCommand(cmd) = "0" Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, SessionHandler.", "DeleteSessionKey"), ex)
            result = False
        Finally
            If (Not cmd Is Nothing) Then
                cmd.Dispose()
            End If
            cmd = Nothing
        End Try

        Return result
    End Function


End Class
End Namespace
