' Reads and writes parking area records by building stored-procedure SqlCommands in the prk schema
' and handing them to the GenericDALv2 helpers GetListFromCommand, GetDataSetFromCommand and
' GetValueFromCommand to run. Every method creates its own command and disposes it in a Finally
' block, so no command outlives a call. The write method judges success from a status row plus the
' @RowCount and @Identity output parameters. Both RetrieveAreas and the add/update path of
' AddUpdateOrDeleteArea reload the shared _PropertyID field from configuration on each call before
' using it. ConvertToString is a reflection-based dump of an Area for logging or display.
Option Explicit On

#Region " Imports statements "

Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text

Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects

#End Region

Namespace ParkingHandler

    ''' <summary>
    ''' Data access for Area rows, typed through GenericDALv2(Of Area) so the inherited list helper
    ''' yields Area objects.
    ''' </summary>
    Public Class AreasDAL
        Inherits GenericDALv2(Of Area)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns areas from prk.RetrieveAreas, optionally narrowed to one AreaID, optionally on a
        ''' caller-supplied connection string.
        ''' </summary>
        Public Function RetrieveAreas(Optional ByVal AreaID As Integer = -1, Optional ByVal ConnectionString As String = "") As List(Of Area)
            Dim lRetVal As List(Of Area)
            Dim cmd As SqlCommand

            Try
                cmd = New SqlCommand("prk.RetrieveAreas")
                cmd.CommandType = CommandType.StoredProcedure

                ' -1 is the "no filter" sentinel: with the default, no @AreaID parameter is sent
                ' at all, rather than a value of -1.
                If Not AreaID = -1 Then cmd.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = AreaID

                'PPR 8881
                _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                ' The config default is "1", so with no PropertyID setting, or a value of 1, the
                ' @PropertyID parameter is omitted; only values of 2 or more are sent.
                If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID

                ' An empty or Nothing string leaves cmd.Connection unset, so the inherited
                ' GetListFromCommand decides which connection is used.
                If (Not String.IsNullOrEmpty(ConnectionString)) Then
                    cmd.Connection = New SqlConnection(ConnectionString)
                End If

                lRetVal = GetListFromCommand(cmd)

            Catch ex As Exception
                ' The failure is logged here and then rethrown, so callers see the exception
                ' instead of a Nothing result.
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "RetrieveAreas"), ex)
                lRetVal = Nothing
                Throw
            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return lRetVal
        End Function

        Public Function AddUpdateOrDeleteArea(ByRef Area As Area, ByVal Action As Integer, ByVal UserName As String) As Boolean

            Dim lRetVal As Boolean
            Dim ErrorNumber As Integer

            Dim cmd As SqlCommand
            Dim ds As DataSet

            Try
                cmd = New SqlCommand("prk.AddUpdateOrDeleteAreas")
                cmd.CommandType = CommandType.StoredProcedure

                ' AreaID is sent for every action, including an add, where the procedure hands the
                ' new key back through @Identity.
                cmd.Parameters.Add(New SqlParameter("@AreaID", SqlDbType.Int)).Value = Area.AreaID

                ' Action 3 sends only the key, action, user name and output parameters; none of
                ' the area's detail fields or @PropertyID are added.
                If Not Action = 3 Then
                    ' Each detail field below is sent only when its string form is neither Nothing
                    ' nor empty; a skipped field arrives at the procedure as an absent parameter,
                    ' not as NULL.
                    If Not String.IsNullOrEmpty(Area.AreaDesc) Then
                        cmd.Parameters.Add(New SqlParameter("@AreaDesc", SqlDbType.NVarChar)).Value = Area.AreaDesc
                    End If
                    If Not String.IsNullOrEmpty(Area.TotalSpaces) Then
                        cmd.Parameters.Add(New SqlParameter("@TotalSpaces", SqlDbType.Int)).Value = Area.TotalSpaces
                    End If
                    If Not String.IsNullOrEmpty(Area.TotalOccupied) Then
                        cmd.Parameters.Add(New SqlParameter("@TotalOccupied", SqlDbType.Int)).Value = Area.TotalOccupied
                    End If
                    If Not String.IsNullOrEmpty(Area.IsNestedArea) Then
                        cmd.Parameters.Add(New SqlParameter("@IsNestedArea", SqlDbType.Bit)).Value = Area.IsNestedArea
                    End If
                    If Not String.IsNullOrEmpty(Area.NestParentAreaID) Then
                        cmd.Parameters.Add(New SqlParameter("@NestParentAreaID", SqlDbType.Int)).Value = Area.NestParentAreaID
                    End If
                    If Not String.IsNullOrEmpty(Area.AreaCode) Then
                        cmd.Parameters.Add(New SqlParameter("@AreaCode", SqlDbType.NVarChar)).Value = Area.AreaCode
                    End If
                    If Not String.IsNullOrEmpty(Area.SelfMonthlyOccupied) Then 'RMS 3798
                        cmd.Parameters.Add(New SqlParameter("@SelfMonthlyOccupied", SqlDbType.Int)).Value = Area.SelfMonthlyOccupied
                    End If
                    If Not String.IsNullOrEmpty(Area.SelfHotelOccupied) Then 'RMS 3798
                        cmd.Parameters.Add(New SqlParameter("@SelfHotelOccupied", SqlDbType.Int)).Value = Area.SelfHotelOccupied
                    End If
                    If Not String.IsNullOrEmpty(Area.SelfTransientOccupied) Then  'RMS 3798
                        cmd.Parameters.Add(New SqlParameter("@SelfTransientOccupied", SqlDbType.Int)).Value = Area.SelfTransientOccupied
                    End If
                    If Not String.IsNullOrEmpty(Area.SelfOtherOccupied) Then  'RMS 3798
                        cmd.Parameters.Add(New SqlParameter("@SelfOtherOccupied", SqlDbType.Int)).Value = Area.SelfOtherOccupied
                    End If
                    If Not String.IsNullOrEmpty(Area.ValetMonthlyOccupied) Then  'RMS 3798
                        cmd.Parameters.Add(New SqlParameter("@ValetMonthlyOccupied", SqlDbType.Int)).Value = Area.ValetMonthlyOccupied
                    End If
                    If Not String.IsNullOrEmpty(Area.ValetHotelOccupied) Then  'RMS 3798
                        cmd.Parameters.Add(New SqlParameter("@ValetHotelOccupied", SqlDbType.Int)).Value = Area.ValetHotelOccupied
                    End If
                    If Not String.IsNullOrEmpty(Area.ValetTransientOccupied) Then  'RMS 3798
                        cmd.Parameters.Add(New SqlParameter("@ValetTransientOccupied", SqlDbType.Int)).Value = Area.ValetTransientOccupied
                    End If
                    'PPR 8881
                    _PropertyID = ConfigHandler.GetConfigValue("PropertyID", "1")
                    ' Same property rule as in RetrieveAreas: @PropertyID is sent only when the
                    ' configured value is greater than 1.
                    If _PropertyID > 1 Then cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
                End If

                cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
                ' @RowCount and @Identity are output parameters; their values are read back from
                ' cmd after the data set has been filled.
                cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
                cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName


                ' The procedure is expected to return a status row in its first table with
                ' ErrorNumber, ErrorSeverity, ErrorState, ErrorProcedure, ErrorLine and
                ' ErrorMessage columns.
                ds = GetDataSetFromCommand(cmd)

                If ds IsNot Nothing Then
                    If ds.Tables.Count > 0 Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            ErrorNumber = CInt(ds.Tables(0).Rows(0)("ErrorNumber"))

                            If ErrorNumber = 0 Then
                                If cmd.Parameters.Contains("@RowCount") Then
                                    ' Example: ErrorNumber 0, @RowCount 1 and @Identity 42 on an
                                    ' add gives True and sets Area.AreaID to 42; @RowCount 0 gives
                                    ' False and only a warning.
                                    If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                                        lRetVal = True
                                        If Action = Enums.ActionType.Add Then
                                            If cmd.Parameters.Contains("@Identity") Then
                                                Area.AreaID = CInt(cmd.Parameters("@Identity").Value)
                                            End If
                                        End If
                                    Else
                                        lRetVal = False
                                        _log.Warn(String.Format("Warning: Operation executed without error, but Row Count equals 0."))
                                    End If
                                End If
                            Else
                                ' A non-zero ErrorNumber makes the call return False, and the
                                ' whole status row is written to the error log.
                                lRetVal = False
                                _log.Error(String.Format("An error ocurred on method {0}, TaxesDAL. " &
                                                          "ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, " &
                                                          "Line:{5}, Message:{6} ",
                                                          "AddUpdateOrDeleteTax",
                                                          ds.Tables(0).Rows(0)("ErrorNumber"),
                                                          ds.Tables(0).Rows(0)("ErrorSeverity"),
                                                          ds.Tables(0).Rows(0)("ErrorState"),
                                                          ds.Tables(0).Rows(0)("ErrorProcedure"),
                                                          ds.Tables(0).Rows(0)("ErrorLine"),
                                                          ds.Tables(0).Rows(0)("ErrorMessage")))
                            End If
                        Else
                            ' A missing data set, a data set with no tables, or a first table with
                            ' no rows each return False with its own log entry, without throwing.
                            lRetVal = False
                            _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. " &
                                                      "DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdateOrDeleteArea"))
                        End If
                    Else
                        lRetVal = False
                        _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. " &
                                                  "DS.Tables = 0, expecting > 0 ", "AddUpdateOrDeleteArea"))
                    End If
                Else
                    lRetVal = False
                    _log.Error(String.Format("An error ocurred on method {0}, AreasDAL. " &
                                              "DS variable is nothing", "AddUpdateOrDeleteArea"))
                End If

            Catch ex As Exception
                ' Exceptions, whether from the database or from a missing status column, are
                ' logged and rethrown, so the False assigned here is never returned.
                _log.Error(String.Format("An error ocurred on method {0}, AreasDAL.", "AddUpdateOrDeleteArea"), ex)
                lRetVal = False
                Throw
            Finally
                ' Runs on success and on failure, so both the command and the data set are
                ' disposed before the method returns or the exception leaves.
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
                If ds IsNot Nothing Then
                    ds.Dispose()
                    ds = Nothing
                End If
            End Try

            Return lRetVal

        End Function

        ''' <summary>
        ''' Changes one count of an area by Amount through prk.UpdateAreaCount; the count is chosen
        ''' by CountType, which is sent as its integer value.
        ''' </summary>
        Public Function UpdateAreaCount(ByVal AreaID As Long, ByVal CountType As Enums.AreaCountType, ByVal Amount As Integer) As Boolean
            Dim lRetVal As Boolean = False
            Dim cmd As SqlCommand

            Try
                cmd = New SqlCommand("prk.UpdateAreaCount")
                cmd.CommandType = CommandType.StoredProcedure

                cmd.Parameters.Clear()
                ' AreaID is a Long here and is sent as BigInt, unlike the Int used for @AreaID in
                ' the other two procedures.
                cmd.Parameters.Add("@AreaID", SqlDbType.BigInt).Value = AreaID
                cmd.Parameters.Add("@CountType", SqlDbType.Int).Value = CountType
                cmd.Parameters.Add("@Amount", SqlDbType.Int).Value = Amount
                If GetValueFromCommand(cmd) = "1" Then lRetVal = True 'GetValueFromCommand returns "1" as string.

            Catch ex As Exception
                ' Unlike the other methods in this class, the exception is not rethrown: any
                ' failure is logged and the method returns False.
                _log.Error(String.Format("An error ocurred on method {0}, ParkingHandler.", "UpdateAreaCount"), ex)

            Finally
                If cmd IsNot Nothing Then cmd.Dispose()
                cmd = Nothing
            End Try

            Return lRetVal
        End Function

        ''' <summary>
        ''' Builds a text dump of every public instance property of the Area, one "Name:Value , "
        ''' entry per line; a Nothing property value prints as an empty value, for example
        ''' "AreaCode: , ".
        ''' </summary>
        Public Function ConvertToString(a As Area) As String
            Dim myList As PropertyInfo()
            Dim sb As New StringBuilder

            Try
                ' GetProperties does not promise any fixed order, so the order of entries in the
                ' output should not be relied on.
                myList = GetType(Area).GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                For Each prop As PropertyInfo In myList
                    sb.AppendLine(String.Format("{0}:{1} , ", prop.Name, prop.GetValue(a, Nothing)))
                Next
            Catch ex As Exception
                ' If reading any property throws, including when a is Nothing, an empty line is
                ' appended and the entries built so far are returned.
                sb.AppendLine(String.Empty)
            End Try

            Return sb.ToString
        End Function
    End Class


End Namespace
