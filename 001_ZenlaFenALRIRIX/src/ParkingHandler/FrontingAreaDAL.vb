' Reads and writes parking fronting areas through stored procedures, handing commands to the
' GetListFromCommand and GetDataSetFromCommand helpers of the GenericDALv2 base.
' RetrieveFrontingAreas can filter by area and returns FrontingArea objects.
' AddUpdateOrDeleteFrontingArea copies an area's counters into parameters, chosen by an action
' code. It then judges success from an error row in the returned data set and from the @RowCount
' output. Both methods log and rethrow failures, and they dispose their command in Finally.
' ConvertToString makes a text dump of an area by reflection.
Imports System.Data.SqlClient
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

Namespace ParkingHandler
Public Class FrontingAreaDAL
    Inherits GenericDALv2(Of BRAMEVEX_Objects.FrontingArea)

#Region " Methods "

    Public Function RetrieveFrontingAreas(Optional ByVal AreaID As Integer = -1) As List(Of FrontingArea)
        Dim cmd As SqlCommand
        Try
            cmd = New SqlCommand("prk.RetrieveFrontingAreas")
            cmd.CommandType = CommandType.StoredProcedure

            If AreaID <> -1 Then cmd.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaID

            Return Me.GetListFromCommand(cmd)

        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveFrontingAreas"), ex)
            RetrieveFrontingAreas = Nothing
            ' The bare Throw keeps the original stack trace. Because the exception propagates, the
            ' Nothing assigned above never reaches the caller.
            Throw
        Finally
            ' Finally runs on both the Return and the Throw paths. The Nothing check covers a
            ' failure before the command was constructed.
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

    Public Function AddUpdateOrDeleteFrontingArea(ByRef FrontingArea As FrontingArea, ByVal Action As Integer, ByVal UserName As String) As Boolean
        Dim cmd As SqlCommand
        Dim ds As Data.DataSet
        Try
            cmd = New SqlCommand("prk.AddUpdateOrDeleteFrontingAreas")
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = FrontingArea.AreaID
            ' For Action 3, only @AreaID, @Action, the two outputs and @UserName are sent. Any
            ' other action also sends all eight valet, minute and count fields from the object.
            If Action <> 3 Then
                cmd.Parameters.Add(New SqlParameter("@GroupAValets", SqlDbType.Int)).Value = FrontingArea.GroupAValets
                cmd.Parameters.Add(New SqlParameter("@GroupAMinutes", SqlDbType.Int)).Value = FrontingArea.GroupAMinutes
                cmd.Parameters.Add(New SqlParameter("@GroupBValets", SqlDbType.Int)).Value = FrontingArea.GroupBValets
                cmd.Parameters.Add(New SqlParameter("@GroupBMinutes", SqlDbType.Int)).Value = FrontingArea.GroupBMinutes
                cmd.Parameters.Add(New SqlParameter("@GroupCValets", SqlDbType.Int)).Value = FrontingArea.GroupCValets
                cmd.Parameters.Add(New SqlParameter("@GroupCMinutes", SqlDbType.Int)).Value = FrontingArea.GroupCMinutes
                cmd.Parameters.Add(New SqlParameter("@FrontsWaiting", SqlDbType.Int)).Value = FrontingArea.FrontsWaiting
                cmd.Parameters.Add(New SqlParameter("@ValetsLoggedIn", SqlDbType.Int)).Value = FrontingArea.ValetsLoggedIn

                ' PropertyID comes from configuration with a fallback of "1", and it is sent only
                ' when above 1. A missing setting therefore leaves @PropertyID off, while a
                ' setting of 2 sends @PropertyID = 2.
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
            End If
            cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
            ' @RowCount is filled by the procedure and read below to confirm that rows were
            ' affected. @Identity is declared as an output but not read here.
            cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
            cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName

            ds = Me.GetDataSetFromCommand(cmd)

            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first row of the first table is expected to hold ErrorNumber plus
                        ' severity, state, procedure, line and message columns; an ErrorNumber of
                        ' 0 means the procedure reported no error.
                        Dim ErrNumber As Integer = ds.Tables(0).Rows(0).Item("ErrorNumber")

                        If ErrNumber = 0 Then
                            If cmd.Parameters.Contains("@RowCount") Then
                                ' Output parameter values are available only after execution. A
                                ' @RowCount of 1 returns True, while 0 returns False and logs a
                                ' warning instead of an error.
                                If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                    AddUpdateOrDeleteFrontingArea = True
                                Else
                                    AddUpdateOrDeleteFrontingArea = False
                                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                End If
                            End If
                        Else
                            AddUpdateOrDeleteFrontingArea = False
                            ' A nonzero ErrorNumber logs all six error columns from the result
                            ' row, and the method returns False.
                            _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdateOrDeleteFrontingArea", CStr(ds.Tables(0).Rows(0).Item("ErrorNumber")), CStr(ds.Tables(0).Rows(0).Item("ErrorSeverity")), CStr(ds.Tables(0).Rows(0).Item("ErrorState")), CStr(ds.Tables(0).Rows(0).Item("ErrorProcedure")), CStr(ds.Tables(0).Rows(0).Item("ErrorLine")), CStr(ds.Tables(0).Rows(0).Item("ErrorMessage"))))
                        End If
                    Else
                        AddUpdateOrDeleteFrontingArea = False
                        _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteFrontingArea"))
                    End If
                Else
                    AddUpdateOrDeleteFrontingArea = False
                    _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteFrontingArea"))
                End If
            Else
                AddUpdateOrDeleteFrontingArea = False
                _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. DS variable is nothing", "AddUpdateOrDeleteFrontingArea"))
            End If
        Catch ex As Exception
            _log.Error(String.Format("An error ocurred on method {0}, AreasDAL.", "AddUpdateOrDeleteFrontingArea"), ex)
            AddUpdateOrDeleteFrontingArea = False
            Throw
        Finally
            If cmd IsNot Nothing Then cmd.Dispose()
            cmd = Nothing
            ' The data set is disposed along with the command, whether the method returns normally
            ' or rethrows.
            If ds IsNot Nothing Then ds.Dispose()
            ds = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes one line per public instance property in the form "Name:Value , ". For example, an
    ''' AreaID of 5 gives "AreaID:5 , ". Any exception is swallowed after an empty line is appended,
    ''' so the text built up to that point is still returned.
    ''' </summary>
    Public Function ConvertToString(ByVal a As FrontingArea) As String
        Dim sb As New System.Text.StringBuilder
        Try
            Dim props As Reflection.PropertyInfo() = GetType(FrontingArea).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
            For Each prop In props
                sb.AppendLine(String.Format("{0}:{1} , ", prop.Name, prop.GetValue(a, Nothing)))
            Next
        Catch ex As Exception
            sb.AppendLine(String.Empty)
        End Try
        Return sb.ToString
    End Function

#End Region

End Class
End Namespace
