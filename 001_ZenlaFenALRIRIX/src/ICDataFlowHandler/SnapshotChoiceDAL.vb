' Reads and writes snapshot choice records through two stored procedures in the icd schema. Each
' command is run by the inherited GetDataSetFromCommand, and ConnectionHelper.ConvertToList maps
' the first result table onto SnapshotChoice objects. The read sends only the filters the caller
' actually supplies, which it detects by sentinel default values. The write sends the record with
' an action code and a user name, then judges success from a status row and a row-count output
' parameter. Both methods log failures to the inherited _log, rethrow exceptions, and dispose
' their command in a Finally block.
Imports System.Data.Common
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports System.Data.SqlClient

Namespace ICDataFlowHandler

    ''' ************************************************************************************************
    ''' <summary>
    ''' This class is designed to server as a DAL Data Access Layer. The purpose of this class is to
    ''' manage all data access requests such as queries and exports used by end users within BRAMEVEX. This
    ''' class as well may be used for INTERNAL applications to query the database.
    ''' </summary>
    ''' ************************************************************************************************
    Public Class SnapshotChoiceDAL
        Inherits CommonUtilities.GenericDALv2(Of ZenlaFen.BRAMEVEX_Objects.SnapshotChoice)

#Region "SnapshotChoices Operations"

        Public Function RetrieveSnapshotChoices(Optional ByVal UserID As Int32 = System.Int32.MinValue, Optional ByVal Name As String = "Any") As List(Of ZenlaFen.BRAMEVEX_Objects.SnapshotChoice)
            Dim result As New List(Of ZenlaFen.BRAMEVEX_Objects.SnapshotChoice)
            Dim cmd As SqlCommand = Nothing
            Dim DS As DataSet = Nothing

            Try

                cmd = New SqlCommand("[icd].[RetrieveSnapshotChoices]")
                cmd.CommandType = CommandType.StoredProcedure

                If Not UserID.Equals(Int32.MinValue) Then _
                    cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = UserID

                If Not Name.Equals("Any") Then _
                    cmd.Parameters.Add(New SqlParameter("@Name", SqlDbType.NVarChar)).Value = Name

                DS = GetDataSetFromCommand(cmd)

                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' Only the first table is mapped; any further tables the procedure
                            ' returns are ignored.
                            result = ConnectionHelper.ConvertToList(Of ZenlaFen.BRAMEVEX_Objects.SnapshotChoice)(DS.Tables(0))
                        End If
                    End If
                End If

            Catch ex As Exception
                ' The error is logged under this method's name and then rethrown unchanged, so a
                ' failing call surfaces as the original exception rather than as a returned value.
                _log.Error(String.Format("An error ocurred on method {0}, ICDataFlowHandler." _
                  , "RetrieveSnapshotChoices"), ex)
                result = Nothing
                Throw
            Finally
                ' The Finally block runs on both success and rethrow. The dataset is disposed only
                ' after ConvertToList has already built result from its rows.
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
                If Not DS Is Nothing Then
                    DS.Dispose()
                    DS = Nothing
                End If
            End Try

            Return result

        End Function

        Function AddUpdateOrDeleteSnapshotChoice(ByRef SnapshotChoice As ZenlaFen.BRAMEVEX_Objects.SnapshotChoice, ByVal UserName As String, ByVal Action As Integer, Optional ByRef ErrorId As Integer = 0) As Boolean
            Dim ret As Boolean
            Dim ErrorNumber As Integer
            Dim cmd As SqlCommand = Nothing
            Try

                cmd = New SqlCommand("icd.AddUpdateOrDeleteSnapshot_Choices")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Add(New SqlParameter("@SnapshotChoiceID", SqlDbType.Int)).Value = SnapshotChoice.SnapshotChoiceID

                ' For actions 3 and 5 the procedure receives just @SnapshotChoiceID, @Action, the
                ' two outputs and @UserName. Every other action sends all twelve detail fields
                ' unconditionally.
                If Not Action = 3 And Not Action = 5 Then
                    cmd.Parameters.Add(New SqlParameter("@Name", SqlDbType.NVarChar)).Value = SnapshotChoice.Name
                    cmd.Parameters.Add(New SqlParameter("@UserID", SqlDbType.Int)).Value = SnapshotChoice.UserID
                    cmd.Parameters.Add(New SqlParameter("@DatastreamName", SqlDbType.NVarChar)).Value = SnapshotChoice.DatastreamName
                    cmd.Parameters.Add(New SqlParameter("@DatastreamID", SqlDbType.Int)).Value = SnapshotChoice.DatastreamID
                    cmd.Parameters.Add(New SqlParameter("@LocationName", SqlDbType.NVarChar)).Value = SnapshotChoice.LocationName
                    cmd.Parameters.Add(New SqlParameter("@LocationID", SqlDbType.Int)).Value = SnapshotChoice.LocationID
                    cmd.Parameters.Add(New SqlParameter("@StartDateTime", SqlDbType.DateTime)).Value = SnapshotChoice.StartDateTime
                    cmd.Parameters.Add(New SqlParameter("@EndDateTime", SqlDbType.DateTime)).Value = SnapshotChoice.EndDateTime
                    cmd.Parameters.Add(New SqlParameter("@DayOfWeek", SqlDbType.Int)).Value = SnapshotChoice.DayOfWeek
                    cmd.Parameters.Add(New SqlParameter("@DayOfWeekName", SqlDbType.NVarChar)).Value = SnapshotChoice.DayOfWeekName
                    cmd.Parameters.Add(New SqlParameter("@StartTime", SqlDbType.NVarChar)).Value = SnapshotChoice.StartTime
                    cmd.Parameters.Add(New SqlParameter("@EndTime", SqlDbType.NVarChar)).Value = SnapshotChoice.EndTime
                End If
                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' Both outputs are read from the command after GetDataSetFromCommand returns, so
                ' the checks below depend on that call having run the procedure to completion.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
                Dim DS As DataSet = GetDataSetFromCommand(cmd)
                If Not DS Is Nothing Then
                    If DS.Tables.Count > 0 Then
                        If DS.Tables(0).Rows.Count > 0 Then
                            ' The first row of the first table is treated as a status row. For
                            ' example, ErrorNumber 0 with @RowCount 1 and Action 1 yields True and
                            ' copies @Identity into SnapshotChoiceID. ErrorNumber 0 with @RowCount
                            ' 0 yields False with only a warning.
                            ErrorNumber = DS.Tables(0).Rows(0)("ErrorNumber")
                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    If cmd.Parameters("@RowCount").Value > 0 Then
                                        ret = True
                                        If Action = 1 Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                SnapshotChoice.SnapshotChoiceID = cmd.Parameters("@Identity").Value
                                            End If
                                        End If
                                    Else
                                        ret = False
                                        _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                    End If
                                End If
                            Else
                                ' A non-zero ErrorNumber is returned through ErrorId, and every
                                ' status column from the row is written to the log.
                                ret = False
                                ErrorId = ErrorNumber
                                _log.Error(String.Format("An error ocurred on method {0}, SnapshotChoiceDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} " _
                                   , "AddUpdateOrDeleteSnapshotChoice", DS.Tables(0).Rows(0)("ErrorNumber"), DS.Tables(0).Rows(0)("ErrorSeverity"), _
                                  DS.Tables(0).Rows(0)("ErrorState"), DS.Tables(0).Rows(0)("ErrorProcedure"), DS.Tables(0).Rows(0)("ErrorLine"), _
                                  DS.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            ' A missing row, a missing table or a missing dataset each return
                            ' False and log an error without raising or touching ErrorId. By the
                            ' return value alone they look the same as a zero row count.
                            ret = False
                            _log.Error(String.Format("An error ocurred on method {0}, SnapshotChoiceDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 " _
                                 , "AddUpdateOrDeleteSnapshotChoice"))
                        End If
                    Else
                        ret = False
                        _log.Error(String.Format("An error ocurred on method {0}, SnapshotChoiceDAL. DS.Tables = 0, expecting > 0 " _
                              , "AddUpdateOrDeleteSnapshotChoice"))

                    End If
                Else
                    ret = False
                    _log.Error(String.Format("An error ocurred on method {0}, SnapshotChoiceDAL. DS variable is nothing " _
                          , "AddUpdateOrDeleteSnapshotChoice"))
                End If
            Catch ex As Exception
                _log.Error(String.Format("An error ocurred on method {0}, SnapshotChoiceDAL." _
                        , "AddUpdateOrDeleteSnapshotChoice"), ex)
                ret = False
                Throw
            Finally
                If Not cmd Is Nothing Then
                    cmd.Dispose()
                End If
                cmd = Nothing
            End Try

            ' Assigning to the function name sets the return value; this line is reached only when
            ' no exception escaped the Try.
            AddUpdateOrDeleteSnapshotChoice = ret

        End Function


#End Region


    End Class

End Namespace
