' Loads one language's label texts by calling a stored procedure through the inherited data-access
' base and returns them as a dictionary keyed by label name.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient

Namespace SystemHandler
    Public Class LanguageDAL
        Inherits GenericDALv2(Of Application)

        Public Function RetrieveLanguageLabels(LanguageID As Integer) As Dictionary(Of String, String)
            Try
                Using oSQLCommand = New SqlCommand("[syst].[RetrieveLanguageLabels]")
                    oSQLCommand.Parameters.Add("@LanguageID", SqlDbType.Int).Value = LanguageID
                    oSQLCommand.CommandType = CommandType.StoredProcedure
                    Using resultDataSet = MyBase.GetDataSetFromCommand(oSQLCommand)


                        If Not resultDataSet Is Nothing AndAlso resultDataSet.Tables.Count > 0 Then
                            If resultDataSet.Tables(0).Rows.Count > 0 Then
                                ' Keys come from LabelName and values from Value. A repeated or
                                ' null LabelName makes ToDictionary throw, and the Catch below
                                ' logs and rethrows it.
                                Return resultDataSet.Tables(0).AsEnumerable().ToDictionary(Function(row) row.Field(Of String)("LabelName"),
                                                                                                  Function(row) row.Field(Of String)("Value"))
                            Else
                                ' Callers get Nothing, not an empty dictionary, when no rows come
                                ' back, so they must check for Nothing.
                                Return Nothing
                            End If
                        Else
                            Return Nothing
                        End If

                    End Using

                End Using

            Catch ex As Exception
                ' The error is logged with the current method's name and then rethrown, so the
                ' caller still sees the exception.
                _log.Error($"An error ocurred on method {System.Reflection.MethodBase.GetCurrentMethod().Name}, MasterVehicleDAL.", ex)
                Throw
            End Try
        End Function

    End Class
End Namespace
