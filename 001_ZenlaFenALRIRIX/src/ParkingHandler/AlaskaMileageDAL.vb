' Fetches Alaska mileage records for a start and end date by running the
' prk.RetrieveAlaskaMileageRecords stored procedure through the inherited list helper. The command
' is always disposed in Finally, and any exception is logged and turned into a Nothing result.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities

Imports System.Data.SqlClient

Namespace ParkingHandler
Public Class AlaskaMileageDAL
    Inherits GenericDALv2(Of AlaskaMileageRecord)

#Region "Retrieve Operations"
    Public Function RetrieveAlaskaMileageRecords(StartDate As String, EndDate As String) As List(Of AlaskaMileageRecord)
        Dim msr As New List(Of AlaskaMileageRecord)
        Dim command As SqlCommand = Nothing

        Try
            command = New SqlCommand("prk.RetrieveAlaskaMileageRecords")
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.Clear()

            ' Both dates are sent as NVarChar(10) strings, so the caller must format them.
            ' SqlClient truncates a longer input to its first ten characters, which drops a time
            ' part.
            command.Parameters.Add(New SqlParameter("@StartDate", SqlDbType.NVarChar, 10)).Value = StartDate
            command.Parameters.Add(New SqlParameter("@EndDate", SqlDbType.NVarChar, 10)).Value = EndDate

            msr = MyBase.GetListFromCommand(command)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveQantasMileageRecords"), ex)
            ' On failure callers get Nothing rather than an empty list, so they must check for
            ' Nothing before iterating.
            msr = Nothing
        Finally
            If Not command Is Nothing Then
                command.Dispose()
            End If
            command = Nothing
        End Try
        Return msr
    End Function

#End Region


End Class
End Namespace
