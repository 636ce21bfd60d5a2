' Groups data access for applications, server time, automated report items, report configuration
' values and shift times behind GenericDALv2(Of Application). Two styles coexist. Most methods
' build a command, attach a caller's SqlConnection when one is given, and pass it to the inherited
' GetListFromCommand or GetDataSetFromCommand helpers. The automated-report-item methods instead
' open the caller's connection themselves and read through a SqlDataReader. They close that
' connection in Finally, so it must be closed when passed in. Every method catches and logs
' failures through the inherited _log instead of rethrowing. Functions then return a fallback:
' Nothing, 0, False, an empty list, an empty string or the local clock.
Imports CommonUtilities
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.Data.SqlClient
Imports System.IO

Namespace SystemHandler
Public Class ApplicationsDAL
    Inherits GenericDALv2(Of Application)
    Public Sub New()

    End Sub

    ''' <summary>
    ''' This method retrieves the Application list
    ''' </summary>
    ''' <param name="ApplicationID">Optional ApplicationID to query</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetrieveApplications(Optional ApplicationID As Integer = -1) As List(Of Application)

        Dim cmd As SqlClient.SqlCommand

        Try
            'Setting the command that will be executed 
            cmd = New SqlClient.SqlCommand("syst.GetApplications")
            cmd.CommandType = CommandType.StoredProcedure

            ' -1 is the sentinel for no filter. RetrieveApplications(5) sends @ApplicationID = 5,
            ' while RetrieveApplications() sends no parameter at all.
            If ApplicationID <> -1 Then
                cmd.Parameters.Add(New SqlParameter("@ApplicationID", SqlDbType.Int)).Value = ApplicationID
            End If

            Return GetListFromCommand(Of Application)(cmd)

        Catch ex As Exception
            ' The log entry is the declaring type's full name plus the method name, both read by
            ' reflection at run time rather than typed as literals.
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
                      System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            Return Nothing
        Finally
            If Not (cmd Is Nothing) Then
                cmd.Dispose()
            End If

            cmd = Nothing
        End Try

    End Function

    ''' <summary>
    ''' This method gets the applications in which a user has access.
    ''' </summary>
    ''' <param name="iUserID">User Integer used for query.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUserApplicationList(ByVal iUserID As Integer) As List(Of Application)

        Dim vCom As SqlClient.SqlCommand

        Try

            vCom = New SqlClient.SqlCommand("syst.GetUserApplications")
            vCom.CommandType = CommandType.StoredProcedure
            vCom.Parameters.Clear()
            ' No SqlDbType is stated, so the parameter type is inferred from the Integer value,
            ' which gives Int.
            vCom.Parameters.Add(New SqlParameter("@UserID", iUserID))
            Return GetListFromCommand(Of Application)(vCom)
        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
                     System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            Return Nothing
        Finally
            If Not (vCom Is Nothing) Then
                vCom.Dispose()
            End If

            vCom = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the value of dbo.fn_GetDateTimeOffSetHours applied to the server's getdate(). If the
    ''' query fails or returns no row, the local Now is returned instead, so callers always get a
    ''' DateTime. A passed conn is attached to the command, and conn_string is handed to
    ''' GetDataSetFromCommand.
    ''' </summary>
    Public Function GetServerDateTime(Optional conn As SqlConnection = Nothing, Optional conn_string As String = "") As DateTime
        Dim cmd As SqlClient.SqlCommand
        Dim ds As DataSet
        ' Assigned before the Try so that the local clock becomes the result on every failure
        ' path.
        Dim serverDateTime As DateTime = Now
        Try

            cmd = New SqlClient.SqlCommand("select dbo.fn_GetDateTimeOffSetHours(getdate())")
            cmd.CommandType = CommandType.Text

            cmd.Parameters.Clear()

            If conn IsNot Nothing Then
                cmd.Connection = conn
            End If

            ds = GetDataSetFromCommand(cmd, conn_string)

            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' The first column of the first row is converted implicitly to DateTime. A
                        ' value that does not convert throws; the Catch logs it and the local time
                        ' is kept.
                        serverDateTime = ds.Tables(0).Rows(0)(0)
                    End If
                End If
            End If

        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
                 System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
        End Try
        Return serverDateTime
    End Function

    ''' <summary>
    ''' Action 4 on the shared report-item procedure removes every automated report item. The return
    ''' value is the first row's Result, or 0 when there is no row or on error. The caller's
    ''' connection is opened here, so it must be closed on entry, and is closed again on every path.
    ''' </summary>
    Public Function DeleteAllAutomatedReportItems(ByVal conn As SqlConnection)
        ' The function has no As clause, so it returns Object, and callers receive this Long
        ' boxed.
        Dim iResult As Long = 0
        Dim command As New SqlCommand()
        Dim reader As SqlDataReader
        Try
            command = New SqlCommand("rpt.AddUpdateOrDeleteAutomatedReportItems", conn)
            command.Parameters.Add("@Action", SqlDbType.Int).Value = 4
            command.CommandType = CommandType.StoredProcedure

            conn.Open()
            reader = command.ExecuteReader()
            ' Read moves to the first row. HasRows is then checked so that an empty result keeps 0
            ' instead of throwing on the column access.
            reader.Read()
            If reader.HasRows Then


                ' Result is taken as text and converted implicitly back to Long, so "3" becomes 3.
                ' A non-numeric value, or the empty text a NULL gives, throws, and the method
                ' returns 0 through the Catch.
                iResult = reader("Result").ToString()

            End If
            reader.Close()
            conn.Close()
        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)

            Return 0

        Finally
            ' Reader and connection are closed again here so that the error path also releases
            ' them. Repeating Close after the Try already closed them is harmless, because both
            ' Close methods accept being called on a closed object.
            If reader IsNot Nothing Then reader.Close()
            If conn IsNot Nothing Then conn.Close()
            command = Nothing
            reader = Nothing
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Follows the same pattern as DeleteAllAutomatedReportItems, but sends Action 3 with the
    ''' item's ARIID. It returns the first row's Result as a Long, or 0 when there is no row or on
    ''' error. The caller's connection must be closed on entry because it is opened here; it is
    ''' closed again on every path.
    ''' </summary>
    Public Function DeleteAutomatedReportItem(ByVal ARIID As Long, ByVal conn As SqlConnection) As Long
        Dim iResult As Long = 0
        Dim command As New SqlCommand()
        Dim reader As SqlDataReader
        Try
            command = New SqlCommand("rpt.AddUpdateOrDeleteAutomatedReportItems", conn)
            command.Parameters.Add("@Action", SqlDbType.Int).Value = 3
            command.Parameters.Add("@ARIID", SqlDbType.Int).Value = ARIID
            command.CommandType = CommandType.StoredProcedure

            conn.Open()
            reader = command.ExecuteReader()
            reader.Read()
            If reader.HasRows Then


                iResult = reader("Result").ToString()

            End If
            reader.Close()
            conn.Close()
        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
                System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)

            Return 0

        Finally
            If reader IsNot Nothing Then reader.Close()
            If conn IsNot Nothing Then conn.Close()
            command = Nothing
            reader = Nothing
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Reads every row into a list. Each row's AutomatedReportItem column holds serialized XML,
    ''' which is deserialized into an AutomatedReportItem. The row's ARIID and Title columns then
    ''' overwrite those properties, so the columns win over any values in the XML. The caller's
    ''' connection must be closed on entry and is closed on every path.
    ''' </summary>
    Public Function RetrievePendingAutomatedReportItems(ByVal conn As SqlConnection) As List(Of AutomatedReportItem)
        Dim reports As New List(Of AutomatedReportItem)
        Dim command As SqlCommand
        Dim reader As SqlDataReader
        ' Row counter used only for logging; it starts at 1, so the first row logs as Item #: 1.
        Dim ii As Integer = 1

        Try
            ' A Nothing conn throws here, inside the Try, so the method logs the error and returns
            ' an empty list.
            _log.Info("RetrievePendingAutomatedReportItems: Database: " & conn.Database)


            command = New SqlCommand("rpt.RetrieveAutomatedReportItems", conn)
            command.CommandType = CommandType.StoredProcedure

            conn.Open()

            'Execute the reader
            reader = command.ExecuteReader()
            While reader.Read
                _log.Info("rpt.RetrieveAutomatedReportItems: Item #: " & ii)
                Dim Report As New AutomatedReportItem
                ' This new instance only supplies the type for the XmlSerializer; Deserialize
                ' replaces it with the object read from the row.
                Dim ser As New Xml.Serialization.XmlSerializer(Report.GetType)

                ' Only the exact declaration <?xml version="1.0"?> is stripped before parsing. A
                ' declaration carrying other attributes, such as an encoding, stays in the text.
                Report = ser.Deserialize(New StringReader(reader("AutomatedReportItem").ToString().Replace("<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?>", "")))
                Report.ARIID = reader("ARIID").ToString()
                _log.Info("rpt.RetrieveAutomatedReportItems: ARIID #: " & Report.ARIID.ToString())
                Report.Title = reader("Title").ToString()
                _log.Info("rpt.RetrieveAutomatedReportItems: Title #: " & Report.Title)
                reports.Add(Report)
                ii += 1
            End While
            reader.Close()
            conn.Close()

        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
                 System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)


            ' Any failure, including one row whose XML will not deserialize, discards the items
            ' already read. Callers therefore get either the full list or an empty one, never
            ' Nothing or a partial list.
            reports = New List(Of AutomatedReportItem)

        Finally
            If reader IsNot Nothing Then reader.Close()
            If conn IsNot Nothing Then conn.Close()
            command = Nothing
            reader = Nothing
        End Try

        Return reports
    End Function

    Public Sub AddAutomatedReportItem(ByVal s As String, ByVal conn As SqlConnection)

        Dim iResult As Long = 0
        Dim command As New SqlCommand()
        Dim reader As SqlDataReader
        Try
            command = New SqlCommand("rpt.AddUpdateOrDeleteAutomatedReportItems", conn)
            command.Parameters.Add("@Action", SqlDbType.Int).Value = 1
            command.Parameters.Add("@AutomatedReportItem", SqlDbType.NVarChar).Value = s
            command.CommandType = CommandType.StoredProcedure

            conn.Open()
            reader = command.ExecuteReader()
            reader.Read()
            If reader.HasRows Then


                iResult = reader("Result").ToString()

            End If
            reader.Close()
            conn.Close()
        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
                 System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        Finally
            If reader IsNot Nothing Then reader.Close()
            If conn IsNot Nothing Then conn.Close()
            command = Nothing
            reader = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row for the config key within the group. It returns
    ''' String.Empty when there is no row or the call fails. GroupID is bound to BigInt, so it must
    ''' be numeric text such as "12".
    ''' </summary>
    Public Function ReturnConfigValue(ByVal GroupID As String, ByVal ConfigKey As String, Optional ByVal conn As SqlConnection = Nothing) As String
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Dim retValue As String = String.Empty

        Try
            cmd = New SqlCommand("[rpt].[RetrieveConfigValueFromAutomatedReport]")
            cmd.Parameters.Add("@ConfigKey", SqlDbType.NVarChar).Value = ConfigKey
            cmd.Parameters.Add("@GroupID", SqlDbType.BigInt).Value = GroupID
            cmd.CommandType = CommandType.StoredProcedure

            If (conn IsNot Nothing) Then
                cmd.Connection = conn
            End If

            ' Only conn can steer the connection here, since no connection string is passed to the
            ' helper.
            ds = GetDataSetFromCommand(cmd)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        retValue = ds.Tables(0).Rows(0)(0)
                    End If
                End If
            End If

        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Returns True whenever the procedure runs without an exception. The returned DataSet is not
    ''' examined, so whatever outcome the procedure reports does not change the result.
    ''' </summary>
    Public Function UpdateNextRunDateTime(ByVal GroupID As String, ByVal WhenDateTime As DateTime, Optional ByVal conn As SqlConnection = Nothing) As Boolean
        Dim retValue As Boolean = True
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing

        Try
            cmd = New SqlCommand("[rpt].[UpdateAutomatedReportNextRunDateTime]")
            ' The value is sent as text, not as a DateTime. "hh ... tt" is a 12-hour clock with a
            ' designator, so 14:30 becomes "02:30:00 PM" on the following day. The invariant
            ' culture keeps the "/" separator and the AM/PM designator the same on every machine.
            cmd.Parameters.Add(New SqlParameter("@NextRunDateTime", SqlDbType.NVarChar)).Value = WhenDateTime.AddDays(1).ToString("yyyy/MM/dd hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
            cmd.Parameters.Add(New SqlParameter("@GroupID", SqlDbType.BigInt)).Value = GroupID
            cmd.CommandType = CommandType.StoredProcedure

            If (conn IsNot Nothing) Then
                cmd.Connection = conn
            End If

            ds = GetDataSetFromCommand(cmd)

        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
              System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            retValue = False
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
        End Try

        Return retValue
    End Function

    ''' <summary>
    ''' Returns the shift's start time as text, taken from the first column of the first row. It
    ''' returns String.Empty when nothing comes back or the call fails. Begin and end are both
    ''' logged; the end entry sits in Finally, so it is written on every path.
    ''' </summary>
    Public Function GetShiftStartTime(ByVal ShiftNUmber As Integer, Optional ByVal conn As SqlConnection = Nothing) As String
        _log.Info(String.Format("Beging {0} - {1}", System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName, _
                    System.Reflection.MethodInfo.GetCurrentMethod.Name))
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Dim retValue As String = String.Empty

        Try
            cmd = New SqlCommand("[prk].[RetrieveShiftTimes]")
            cmd.Parameters.Add("@ShiftNumber", SqlDbType.Int).Value = ShiftNUmber
            cmd.Parameters.Add("@ReturnStartTime", SqlDbType.Bit).Value = True
            cmd.CommandType = CommandType.StoredProcedure

            If (conn IsNot Nothing) Then
                cmd.Connection = conn
            End If

            ds = GetDataSetFromCommand(cmd)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        retValue = ds.Tables(0).Rows(0)(0)
                    End If
                End If
            End If

        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
             System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
            _log.Info(String.Format("Ending {0} - {1}", System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName, _
                   System.Reflection.MethodInfo.GetCurrentMethod.Name))
        End Try
        Return retValue
    End Function

    Public Function GetShiftEndTime(ByVal ShiftNUmber As Integer, Optional ByVal conn As SqlConnection = Nothing) As String
        _log.Info(String.Format("Beging {0} - {1}", System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName, _
                  System.Reflection.MethodInfo.GetCurrentMethod.Name))
        Dim cmd As SqlClient.SqlCommand = Nothing
        Dim ds As DataSet = Nothing
        Dim retValue As String = String.Empty

        Try
            cmd = New SqlCommand("[prk].[RetrieveShiftTimes]")
            cmd.Parameters.Add("@ShiftNumber", SqlDbType.Int).Value = ShiftNUmber
            cmd.Parameters.Add("@ReturnStartTime", SqlDbType.BigInt).Value = False
            cmd.Parameters.Add("@ReturnEndTime", SqlDbType.BigInt).Value = True
            cmd.CommandType = CommandType.StoredProcedure

            If (conn IsNot Nothing) Then
                cmd.Connection = conn
            End If

            ds = GetDataSetFromCommand(cmd)

            If Not ds Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        retValue = ds.Tables(0).Rows(0)(0)
                    End If
                End If
            End If

        Catch ex As Exception
            _log.Error(System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName & " - " & _
             System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        Finally
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If
            cmd = Nothing
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
            ds = Nothing
            _log.Info(String.Format("Ending {0} - {1}", System.Reflection.MethodInfo.GetCurrentMethod().ReflectedType.FullName, _
                  System.Reflection.MethodInfo.GetCurrentMethod.Name))
        End Try
        Return retValue
    End Function
End Class
End Namespace
