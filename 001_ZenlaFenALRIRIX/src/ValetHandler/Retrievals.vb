' Reads average retrieval and delivery timing figures through stored procedures, with one DAL per
' result shape: RetrievalsDAL fills RetrievalStatus rows and RetrievalsLocationDAL fills
' RetrievalStatusLocation rows. Each method builds a stored-procedure command and adds the
' property ID from configuration only when it is above 1. It then hands the command to the
' inherited GetListFromCommand and disposes the command in Finally. On any exception the error is
' logged and Nothing is returned, so callers must check for Nothing rather than expect an empty
' list.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ValetHandler
    Public Class RetrievalsDAL
        Inherits GenericDALv2(Of RetrievalStatus)

        Public Function RetrieveAverageTime() As List(Of RetrievalStatus)
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("prk.GetAverageRetrievalTime")
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                ' The value is read with "1" as the fallback argument. Property 1 sends no
                ' @PropertyID at all, so the procedure's own handling of the absent parameter
                ' applies, while a value such as 3 is sent as 3.
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                cmd.CommandType = CommandType.StoredProcedure
                ' Finally still runs after the Return expression is evaluated, so the command is
                ' disposed only once GetListFromCommand has produced the list.
                Return Me.GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "GetAverageRetrievalTime"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try
        End Function

        Public Function RetrievalDeliveryAverageTime(Optional ByVal Records As Integer = 10, Optional ByVal RetrievalOrDelivery As Boolean = False) As List(Of RetrievalStatus)
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("prk.GetAverageRetrievalDeliveryTime")

                ' Non-positive counts fall back to the default: Records = 0 or -5 is sent as 10,
                ' while 25 is sent unchanged.
                If (Records < 1) Then Records = 10
                cmd.Parameters.Add("@Records", SqlDbType.Int).Value = Records
                ' The Boolean is sent as an explicit bit: False sends 0 and True sends 1.
                If (RetrievalOrDelivery = False) Then
                    cmd.Parameters.Add("@RetrievalOrDelivery", SqlDbType.Bit).Value = 0
                Else
                    cmd.Parameters.Add("@RetrievalOrDelivery", SqlDbType.Bit).Value = 1
                End If
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                cmd.CommandType = CommandType.StoredProcedure
                Return Me.GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "GetAverageRetrievalTime"), ex)
                Return Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try
        End Function
    End Class
    Public Class RetrievalsLocationDAL
        Inherits GenericDALv2(Of RetrievalStatusLocation)

        ''' <summary>
        ''' Same parameter rules as RetrievalDeliveryAverageTime (Records clamp, bit flag, optional
        ''' property), but calls the by-location procedure and maps rows to RetrievalStatusLocation.
        ''' </summary>
        Public Function RetrievalDeliveryAverageTimeByLocation(Optional ByVal Records As Integer = 10, Optional ByVal RetrievalOrDelivery As Boolean = False) As List(Of RetrievalStatusLocation)
            Dim cmd As SqlCommand
            Try
                cmd = New SqlCommand("prk.GetAverageRetrievalDeliveryTimeByLocation")

                If (Records < 1) Then Records = 10
                cmd.Parameters.Add("@Records", SqlDbType.Int).Value = Records
                If (RetrievalOrDelivery = False) Then
                    cmd.Parameters.Add("@RetrievalOrDelivery", SqlDbType.Bit).Value = 0
                Else
                    cmd.Parameters.Add("@RetrievalOrDelivery", SqlDbType.Bit).Value = 1
                End If
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then
                    cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If
                cmd.CommandType = CommandType.StoredProcedure
                Return Me.GetListFromCommand(cmd)
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "GetAverageRetrievalTimeByLocation"), ex)
                ' Nothing, not an empty list, tells the caller the query failed.
                Return Nothing
            Finally
                If cmd IsNot Nothing Then
                    cmd.Dispose()
                    cmd = Nothing
                End If
            End Try
        End Function
    End Class
End Namespace
