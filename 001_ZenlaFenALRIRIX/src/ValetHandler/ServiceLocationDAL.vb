Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ValetHandler
''' <summary>
''' A DAL for communicate with the database objects
'''for the ServiceLocation entity
''' </summary>
Public Class ServiceLocationDAL
    Inherits GenericDALv2(Of Application)


    ''' <summary>
    ''' Retrieves a list of ServiceLocation
    ''' </summary>
    ''' <returns>A list of service locations</returns>
    Public Function RetrieveServiceLocation() As List(Of ServiceLocation)
        ' Lists service locations through the base class's list helper. Any exception is logged
        ' and turned into Nothing, so callers must handle Nothing as well as a list.
        Dim lstReturnValue As List(Of ServiceLocation)
        Dim myCmd As SqlClient.SqlCommand = Nothing
        Try

            myCmd = New SqlClient.SqlCommand("[val].[RetrieveServiceLocation]")
            myCmd.CommandType = System.Data.CommandType.StoredProcedure
            myCmd.Parameters.Clear()

            lstReturnValue = Me.GetListFromCommand(Of ServiceLocation)(myCmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveServiceLocation"), ex)
            lstReturnValue = Nothing
        Finally
            If myCmd IsNot Nothing Then
                myCmd.Dispose()
            End If
            myCmd = Nothing
        End Try

        Return lstReturnValue
    End Function

End Class
End Namespace
