' Reads the tickets that a stored procedure reports as about to expire. It also records, one
' parking transaction at a time, that the SMS expiration alert was sent. Both methods build a
' stored-procedure command and attach the caller's connection when one is given. They then hand
' the command to the inherited GenericDALv2 helpers to run, and dispose it in Finally.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities.ConnectionHelper
Namespace ExpiredTicketHandler
    Public Class ExpiredTicketDAL
        Inherits GenericDALv2(Of ExpiredTicket)
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns Nothing, not an empty list, when the procedure gives no data set, no table or
        ''' zero rows, and also when anything throws. Callers must test for Nothing before
        ''' iterating.
        ''' </summary>
        Public Function RetrieveExpiredTickets(Optional ByVal conn As SqlClient.SqlConnection = Nothing) As List(Of ExpiredTicket)
            Dim cmd As SqlClient.SqlCommand
            Dim ds As DataSet
            Dim _expiredTicketArray As New List(Of ExpiredTicket)
            Try
                cmd = New SqlClient.SqlCommand("val.RetrieveTicketsAboutToExpired")
                cmd.CommandType = CommandType.StoredProcedure
                ' Only a supplied connection is attached; otherwise the command reaches
                ' GetDataSetFromCommand with no connection set on it.
                If Not conn Is Nothing Then
                    cmd.Connection = conn
                End If
                ds = Me.GetDataSetFromCommand(cmd)


                If Not ds Is Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            _expiredTicketArray = ConvertToList(Of ExpiredTicket)(ds.Tables(0))
                        Else
                            _expiredTicketArray = Nothing
                        End If
                    Else
                        _expiredTicketArray = Nothing
                    End If
                Else
                    _expiredTicketArray = Nothing
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, AlertTemplateHandler.", "RetrieveAlertTemplate"), ex)
                _expiredTicketArray = Nothing
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If Not ds Is Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try
            Return _expiredTicketArray
        End Function

        ''' <summary>
        ''' Returns True only when the procedure's scalar result compares equal to the string "1".
        ''' Any other value lets the function end without a Return, which yields the Boolean default
        ''' False. An exception also gives False after it is logged.
        ''' </summary>
        Public Function UpdateAlertSmsExpirationSend(ParkingTransID As Long, Optional conn As SqlClient.SqlConnection = Nothing) As Boolean
            Dim cmd As SqlClient.SqlCommand

            Try
                cmd = New SqlClient.SqlCommand("val.UpdateAlertSmsExpirationSend")
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.Clear()
                If Not conn Is Nothing Then
                    cmd.Connection = conn
                End If
                cmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = ParkingTransID

                If Me.GetValueFromCommand(cmd) = "1" Then
                    Return True
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ServiceDAL.", "UpdateTicketServiceStatus"), ex)
                Return False
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try
        End Function
    End Class
End Namespace
