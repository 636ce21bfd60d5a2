' Gives data access to company records through stored procedures in the res schema, building on
' GenericDALv2(Of Reservation). Each method builds a stored procedure command and runs it through
' the inherited GetDataSetFromCommand. Any exception is logged with the class and method name, and
' the command is disposed in Finally. One method reads companies for a lot ID; the other links a
' company to a lot and reports the outcome as a Boolean.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ReservationsHandler

Public Class CompaniesDAL
    Inherits GenericDALv2(Of Reservation)

    Public Sub New()
    End Sub

    Public Function RetrieveCompaniesWithoutBy(LotID As String) As DataSet
        Dim SqlCmd As SqlCommand = Nothing
        Dim DataSet As DataSet = Nothing
        Try
            SqlCmd = New SqlCommand("res.[RetrieveCompaniesWithoutByLotID]")
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Parameters.Add(New SqlParameter("@LotID", SqlDbType.NVarChar)).Value = LotID
            ' If this call throws, DataSet stays Nothing, so callers get Nothing rather than an
            ' exception.
            DataSet = Me.GetDataSetFromCommand(SqlCmd)

            ' Only the first table is renamed, so callers can look it up by "[res].[companies]". A
            ' Nothing result or one with zero tables is returned unchanged.
            If DataSet IsNot Nothing Then
                If DataSet.Tables.Count > 0 Then
                    DataSet.Tables(0).TableName = "[res].[companies]"
                End If
            End If

        Catch ex As Exception
            _log.Error($"{System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName} - {System.Reflection.MethodBase.GetCurrentMethod().Name}",
                                       ex)
        Finally
            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
                SqlCmd = Nothing
            End If
        End Try

        Return DataSet
    End Function

    Public Function UpdateCompanyWithLotID(CompanyID As Long, LotID As String) As Boolean
        Dim SqlCmd As SqlCommand = Nothing
        Dim ToReturn As Boolean
        Try
            SqlCmd = New SqlCommand("res.[UpdateCompanyWithLotID]")
            SqlCmd.CommandType = CommandType.StoredProcedure
            SqlCmd.Parameters.Add(New SqlParameter("@CompanyID", SqlDbType.BigInt)).Value = CompanyID
            SqlCmd.Parameters.Add(New SqlParameter("@LotID", SqlDbType.NVarChar)).Value = LotID
            ' The returned DataSet is discarded. True below means only that no exception was
            ' raised, not that any row changed.
            Me.GetDataSetFromCommand(SqlCmd)
            ToReturn = True
        Catch ex As Exception
            _log.Error($"{System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.FullName} - {System.Reflection.MethodBase.GetCurrentMethod().Name}",
                                       ex)
            ToReturn = False
        Finally
            If SqlCmd IsNot Nothing Then
                SqlCmd.Dispose()
                SqlCmd = Nothing
            End If
        End Try

        Return ToReturn
    End Function
End Class
End Namespace
