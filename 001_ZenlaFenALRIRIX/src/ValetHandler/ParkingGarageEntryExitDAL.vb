' Loads the garage entry and exit rows for one parking transaction. It runs a single stored
' procedure and maps the first result table to ParkingGarageEntryExit objects with
' ConnectionHelper.ConvertToList.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ValetHandler
Public Class ParkingGarageEntryExitDAL
    Inherits GenericDALv2(Of ParkingGarageEntryExit)

    ''' <summary>
    ''' Retrieves a list of ParkingGarageEntryExit for the specified ParkingTransID 
    ''' </summary>
    ''' <param name="ParkingTransID">The ParkingTransID for the ParkingGarageEntryExit we want to query.</param>
    ''' <returns>A list of ParkingGarageEntryExit</returns>
    Public Function RetrieveParkingGarageEntryExit(ByVal ParkingTransID As Int64) As List(Of ParkingGarageEntryExit)
        Dim lstReturnValue As List(Of BRAMEVEX_Objects.ParkingGarageEntryExit)
        Dim myCmd As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Try

            myCmd = New SqlClient.SqlCommand("val.RetrieveParking_GarageEntryExit")
            myCmd.CommandType = System.Data.CommandType.StoredProcedure
            myCmd.Parameters.Clear()
            ' The ID is sent as BigInt to match the Int64 argument; zero or negative values are
            ' not checked and reach the procedure as given.
            myCmd.Parameters.Add("@ParkingTransID", SqlDbType.BigInt).Value = ParkingTransID


            ds = Me.GetDataSetFromCommand(myCmd)

            ' Callers must test for Nothing. It is returned for a missing DataSet, no tables, an
            ' empty first table, and any exception, which is logged here and not rethrown, so no
            ' data and a failure look the same.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows.Count > 0 Then

                    lstReturnValue = CommonUtilities.ConnectionHelper.ConvertToList(Of ParkingGarageEntryExit)(ds.Tables(0))

                Else
                    lstReturnValue = Nothing
                End If
            Else
                lstReturnValue = Nothing
            End If

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveParkingGarageEntryExit"), ex)
            lstReturnValue = Nothing
        Finally
            If myCmd IsNot Nothing Then
                myCmd.Dispose()
            End If
            myCmd = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        End Try

        Return lstReturnValue
    End Function

End Class
End Namespace
