' Wraps two SQL Server stored procedures for VIN data on top of the generic data-access base,
' which runs each prepared SqlCommand and maps its results. RetrieveVINData sends a partial VIN
' and a year and returns the mapped VINData rows, or Nothing after logging any exception.
' AddVINData sends VIN, year, make and model, then decides success from the first returned row and
' the @RowCount output parameter. Unlike the lookup, it logs and then rethrows exceptions.
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities

Namespace ParkingHandler
    Public Class VINDataDAL
        Inherits CommonUtilities.GenericDALv2(Of VINData)

        ''' <summary>
        ''' Retrieve VIN Data related to VIN number 
        ''' </summary>
        ''' <returns>List of VINData</returns>
        Public Function RetrieveVINData(VINPart As String, VINYear As String) As List(Of VINData)

            Dim returnValue As List(Of VINData)

            ' The stored procedure decides how VINPart is matched against stored VINs; this method
            ' only passes both values through as NVarChar parameters.
            Using cmdd As New SqlClient.SqlCommand("prk.RetrieveVIN_Data")

                Try
                    cmdd.Parameters.Add("@VINPart", SqlDbType.NVarChar).Value = VINPart
                    cmdd.Parameters.Add("@VINYear", SqlDbType.NVarChar).Value = VINYear
                    cmdd.CommandType = CommandType.StoredProcedure

                    returnValue = MyBase.GetListFromCommand(cmdd)

                Catch ex As Exception
                    ' Failures are swallowed here, so callers get Nothing rather than an empty
                    ' list and must check for Nothing before iterating.
                    _log.Error(String.Format("An error ocurred on method {0}, ValetHandler.", "RetrieveVINData"), ex)
                    returnValue = Nothing
                End Try

            End Using

            Return returnValue

        End Function

        ''' <summary>
        ''' Add new VIN plate information related to new Parking Spot
        ''' </summary>
        Public Function AddVINData(ByVal VIN As String, ByVal Make As String, ByVal Model As String, ByVal Year As String) As Boolean

            ' Ans starts as False, so any branch that never assigns it still reports failure.
            Dim Ans As Boolean
            Dim ErrorNum As Integer

            Using cmdd As New SqlClient.SqlCommand("[prk].[AddVINData]")
                Dim ds As DataSet

                Try
                    cmdd.CommandType = CommandType.StoredProcedure

                    cmdd.Parameters.Add(New SqlClient.SqlParameter("@VIN", SqlDbType.NVarChar, 255)).Value = VIN
                    cmdd.Parameters.Add(New SqlClient.SqlParameter("@YEAR", SqlDbType.NVarChar, 255)).Value = Year
                    cmdd.Parameters.Add(New SqlClient.SqlParameter("@MAKE", SqlDbType.NVarChar, 255)).Value = Make
                    cmdd.Parameters.Add(New SqlClient.SqlParameter("@MODEL", SqlDbType.NVarChar, 255)).Value = Model
                    ' The procedure fills this output parameter. It is read only after
                    ' GetDataSetFromCommand has filled the data set, because ADO.NET sets output
                    ' values once the result set has been consumed.
                    cmdd.Parameters.Add(New SqlClient.SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output


                    ds = MyBase.GetDataSetFromCommand(cmdd)

                    'Verify the Error Message and read to extract the information
                    If Not ds Is Nothing Then
                        If ds.Tables.Count > 0 Then
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' The first row of the first table is treated as a status row,
                                ' where ErrorNumber 0 means success. A DBNull or non-numeric value
                                ' here throws and goes to the Catch block.
                                ErrorNum = CType(ds.Tables(0).Rows(0)("ErrorNumber"), Integer)

                                If ErrorNum = 0 Then
                                    If cmdd.Parameters.Contains("@RowCount") Then
                                        ' With ErrorNumber 0 and @RowCount 1, the method returns
                                        ' True. With ErrorNumber 0 and @RowCount 0, it returns
                                        ' False and logs a warning: the call ran cleanly but
                                        ' reported no rows.
                                        If CType(cmdd.Parameters("@RowCount").Value, Integer) > 0 Then
                                            Ans = True
                                        Else
                                            Ans = False
                                            _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                                        End If
                                    End If
                                Else
                                    ' Any nonzero ErrorNumber returns False and logs every
                                    ' error-detail column from the same status row.
                                    Ans = False
                                    _log.Error(String.Format("An error ocurred on method {0}, AddVINData. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ",
                                                                     "AddVINData",
                                                                     CType(ds.Tables(0).Rows(0)("ErrorNumber"), String),
                                                                     CType(ds.Tables(0).Rows(0)("ErrorSeverity"), String),
                                                                     CType(ds.Tables(0).Rows(0)("ErrorState"), String),
                                                                     CType(ds.Tables(0).Rows(0)("ErrorProcedure"), String),
                                                                     CType(ds.Tables(0).Rows(0)("ErrorLine"), String),
                                                                     CType(ds.Tables(0).Rows(0)("ErrorMessage"), String)))
                                End If
                            Else
                                Ans = False
                                _log.Error(String.Format("An error ocurred on method {0}, VINDataDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddVINData"))

                            End If
                        Else
                            Ans = False
                            _log.Error(String.Format("An error ocurred on method {0}, VINDataDAL. DS.Tables = 0, expecting > 0 ", "AddVINData"))
                        End If
                    Else
                        Ans = False
                        _log.Error(String.Format("An error ocurred on method {0}, VINDataDAL. DS variable is nothing", "AddVINData"))
                    End If

                Catch ex As Exception
                    _log.Error(String.Format("An error ocurred on method {0}, VINDataDAL.", "AddVINData"), ex)
                    Ans = False
                    ' Exceptions reach the caller after logging, so the Return below runs only on
                    ' paths that did not throw.
                    Throw
                Finally
                    ' ds is still Nothing if the failure came before GetDataSetFromCommand
                    ' returned, so it is checked before disposing.
                    If Not ds Is Nothing Then
                        ds.Dispose()
                        ds = Nothing
                    End If
                End Try

            End Using

            Return Ans

        End Function

    End Class
End Namespace
