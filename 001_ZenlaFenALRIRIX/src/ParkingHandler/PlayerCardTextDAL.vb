' Loads the player list through the prk.RetrievePlayersFromTextFile procedure, adding PropertyID
' only when the configured value exceeds 1. Unlike the other methods here, it logs exceptions
' without rethrowing them. Callers therefore receive the list as it stood, which is empty if the
' load failed.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace ParkingHandler

    Public Class PlayerCardTextDAL
        Inherits GenericDALv2(Of PlayerCardText)

        Public Function RetrievePlayersFromTextFile() As List(Of PlayerCardText)

            Dim oReturnList As New List(Of PlayerCardText)
            Dim oCmd As SqlCommand = Nothing

            Try

                oCmd = New SqlCommand("prk.RetrievePlayersFromTextFile")
                oCmd.CommandType = CommandType.StoredProcedure

                oCmd.Parameters.Clear()

                'add propertyID
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If (_PropertyID) > 1 Then
                    oCmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                'Get The List of Objects
                oReturnList = GetListFromCommand(oCmd)

            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrievePlayersFromTextFile"), ex)

            Finally
                If oCmd IsNot Nothing Then oCmd.Dispose()
                oCmd = Nothing
                ' A full garbage collection is forced after every call, whether the load succeeded
                ' or failed.
                GC.Collect()
            End Try

            Return oReturnList

        End Function

    End Class

End Namespace
