Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities

Imports System.Data.SqlClient

Namespace ParkingHandler
''' <summary>
''' Reads member records through prk.RetrieveMemberRecords.
''' </summary>
Public Class MemberDAL
    Inherits GenericDALv2(Of Member)

#Region "Retrieve Operations"
    ''' <summary>
    ''' Connection order: conn first, then a non-empty ConnectionString, then the base class
    ''' default. Errors are logged and return Nothing, not an empty list.
    ''' </summary>
    Public Function RetrieveMemberRecords(Optional conn As SqlConnection = Nothing, Optional ConnectionString As String = "") As List(Of Member)
        ' The empty list is replaced by whatever the base class returns on every successful path.
        Dim msr As New List(Of Member)
        Dim command As SqlCommand = Nothing

        Try
            command = New SqlCommand("prk.RetrieveMemberRecords")
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.Clear()
            'for external db
            _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
            ' Same rule as elsewhere: @PropertyID is added only for a configured value above 1, so
            ' the default "1" sends nothing.
            If _PropertyID > 1 Then
                command.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If

            ' A supplied conn takes priority, and ConnectionString is then ignored.
            If Not conn Is Nothing Then
                command.Connection = conn
                msr = MyBase.GetListFromCommand(command)
            Else
                ' IsNullOrEmpty sends both Nothing and "" to the base class default connection.
                If String.IsNullOrEmpty(ConnectionString) Then
                    msr = MyBase.GetListFromCommand(command)
                Else
                    msr = MyBase.GetListFromCommand(command, ConnectionString)
                End If
            End If
            Return msr
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveMemberRecords"), ex)
            ' On failure callers get Nothing, so they must check for Nothing and not only for
            ' Count = 0.
            msr = Nothing
            Return msr
        Finally
            ' The Finally block runs after either Return, so the command is disposed on both the
            ' success and error paths.
            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
        End Try
    End Function

#End Region
    
End Class
End Namespace
