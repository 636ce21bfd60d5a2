' Reads and writes system configuration rows through stored procedures. Results come back as
' DataSets, DataTables, typed ConfigSystemItem lists, a key/value dictionary, or a single item
' with a fallback value; one inline query also returns report run times. Each method builds a
' SqlCommand and adds optional parameters only when their sentinel values are not in use. It then
' runs the command through the inherited GetDataSetFromCommand or GetListFromCommand and disposes
' the command, and usually the DataSet, in Finally. Most methods reread the PropertyID setting
' into the shared _PropertyID field on each call before deciding whether to scope the query by
' property, and failures are logged and turned into Nothing, False, a default item or an empty
' dictionary rather than thrown.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports CommonUtilities
Imports System.Reflection

Namespace SystemHandler
  ''' <summary>
  ''' Relies on the base class's GetDataSetFromCommand and GetListFromCommand for every database
  ''' call, including the overloads that take a connection string.
  ''' </summary>
  Public Class ConfigSystemItemsDAL
    Inherits GenericDALv2(Of Application)

    Public Sub New()

    End Sub

    Public Function RetrieveInitialConfiguration(Optional DeviceID As Integer = -1) As DataSet
      Dim cmd As SqlCommand = Nothing
      Dim ds As DataSet = Nothing
      Try

        cmd = New SqlCommand("syst.RetrieveIntialConfiguration")

        If Not DeviceID.Equals(-1) Then
          cmd.Parameters.Add("@DeviceID", SqlDbType.Int).Value = DeviceID
        End If
        ' The PropertyID setting defaults to "1" and overwrites whatever an earlier call left in
        ' _PropertyID. @PropertyID is only sent for values above 1, so the default never passes
        ' it.
        _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
        If _PropertyID > 1 Then
            cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
        End If

        cmd.CommandType = CommandType.StoredProcedure

        ds = MyBase.GetDataSetFromCommand(cmd)

      Catch ex As Exception
        _log.Error(String.Format("{0} - {1}", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
      End Try
      Return ds
    End Function

    ''' <summary>
    ''' Returns matching rows as ConfigSystemItem objects, or Nothing when there are no rows or the
    ''' call fails, so callers cannot tell an empty result from an error. The list is built inside
    ''' Try, so the conversion runs before Finally disposes the DataSet.
    ''' </summary>
    Public Function GetConfigByKeyPrefix(Prefix As String, Optional DeviceID As Integer = -1, Optional ForMaintenance As Boolean = False, Optional conn As SqlConnection = Nothing, Optional ConnectionString As String = "") As List(Of ConfigSystemItem)
      Dim cmd As SqlCommand = Nothing
      Dim ds As DataSet = Nothing
      Try
        cmd = New SqlCommand("syst.GetConfigSystemByKeyPrefixOrConfigKey")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        ' An empty or Nothing prefix omits @KeyPrefix entirely, unlike GetConfigByKeyPrefixDT,
        ' which sends an empty string.
        If Not String.IsNullOrEmpty(Prefix) Then
          cmd.Parameters.Add("@KeyPrefix", SqlDbType.NVarChar, 50).Value = Prefix
        End If

        ' DeviceID 0 is not the sentinel, so it is still sent; only -1 leaves the parameter off.
        If DeviceID <> -1 Then
          cmd.Parameters.Add("@DeviceID", SqlDbType.Int).Value = DeviceID
        End If

        If ForMaintenance Then
          cmd.Parameters.Add("@ForMaintenance", SqlDbType.Bit).Value = ForMaintenance
        End If

        ' Property scoping applies only when no positive device is given. DeviceID 5 sends
        ' @DeviceID=5 without @PropertyID, while DeviceID 0 or -1 can add @PropertyID when the
        ' setting exceeds 1.
        If DeviceID < 1 Then
          _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
          If _PropertyID > 1 Then
            cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
          End If
        End If

        ' An explicit connection wins over the connection string. When neither is given, the
        ' command's Connection stays Nothing and the choice is left to GetDataSetFromCommand.
        If conn Is Nothing AndAlso Not String.IsNullOrEmpty(ConnectionString) Then
          conn = New SqlConnection(ConnectionString)
        End If
        cmd.Connection = conn


        ds = MyBase.GetDataSetFromCommand(cmd)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
          If ds.Tables(0).Rows.Count > 0 Then
            Return ConnectionHelper.ConvertToList(Of ConfigSystemItem)(ds.Tables(0))
          Else
            Return Nothing
          End If
        Else
          Return Nothing
        End If
      Catch ex As Exception
        _log.Error(String.Format("{0} - {1}", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
        Return Nothing
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
        If Not ds Is Nothing Then
          ds.Dispose()
        End If
        ds = Nothing
      End Try
    End Function

    Public Function GetConfigByKeyPrefixDT(Prefix As String, Optional DeviceID As Integer = -1, Optional ForMaintenance As Boolean = False) As DataTable
      Dim cmd As SqlCommand = Nothing
      Dim ds As DataSet = Nothing
      Dim dt As DataTable = Nothing
      Try
        cmd = New SqlCommand("syst.GetConfigSystemByKeyPrefixOrConfigKey")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        If Not String.IsNullOrEmpty(Prefix) Then
          cmd.Parameters.Add("@KeyPrefix", SqlDbType.NVarChar, 50).Value = Prefix
        Else
          cmd.Parameters.Add("@KeyPrefix", SqlDbType.NVarChar, 50).Value = ""
        End If


        If DeviceID <> -1 Then
          cmd.Parameters.Add("@DeviceID", SqlDbType.Int).Value = DeviceID
        End If

        If ForMaintenance Then
          cmd.Parameters.Add("@ForMaintenance", SqlDbType.Bit).Value = ForMaintenance
        End If

        _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
        If _PropertyID > 1 Then
          cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
        End If

        ds = MyBase.GetDataSetFromCommand(cmd)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
          If ds.Tables(0).Rows.Count > 0 Then
            ' The table is copied because the DataSet that owns the original is disposed in
            ' Finally. With zero rows, dt stays Nothing rather than becoming an empty table.
            dt = ds.Tables(0).Copy()
          End If
        End If
      Catch ex As Exception
        _log.Error(String.Format("{0} - {1}", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
        Return Nothing
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
        If Not ds Is Nothing Then
          ds.Dispose()
        End If
        ds = Nothing
      End Try
      Return dt
    End Function

    Public Function RetrieveConfigSystem(DeviceID As Integer) As DataTable
      Dim cmd As SqlCommand = Nothing
      Dim ds As DataSet = Nothing
      Dim dt As DataTable = Nothing
      Try
        cmd = New SqlCommand("syst.RetrieveConfigSystem")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@DeviceID", SqlDbType.Int).Value = DeviceID

        _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
        If _PropertyID > 1 Then
          cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
        End If

        ds = MyBase.GetDataSetFromCommand(cmd)
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
          If ds.Tables(0).Rows.Count > 0 Then
            dt = ds.Tables(0).Copy()
          End If
        End If
      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "RetrieveConfigSystem"), ex)
        Return Nothing
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
        If Not ds Is Nothing Then
          ds.Dispose()
        End If
        ds = Nothing
      End Try
      Return dt
    End Function

    ''' <summary>
    ''' Returns the first row matching ConfigKey and never returns Nothing. When there is no table,
    ''' no row, or an exception, it returns a new ConfigSystemItem with only ConfigValue set to the
    ''' supplied default.
    ''' </summary>
    Public Function GetConfigByKey(ConfigKey As String, Optional [default] As String = "", Optional DeviceID As Integer = -1, Optional conn As SqlConnection = Nothing, Optional ConnectionString As String = "") As ConfigSystemItem
      Dim cmd As SqlCommand = Nothing
      Dim ds As DataSet = Nothing
      Try
        cmd = New SqlCommand("syst.GetConfigSystemByKeyPrefixOrConfigKey")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@ConfigKey", SqlDbType.NVarChar, 50).Value = ConfigKey

        If DeviceID <> -1 Then
          cmd.Parameters.Add("@DeviceID", SqlDbType.Int).Value = DeviceID
        End If

        _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
        If _PropertyID > 1 Then
          cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
        End If

        ' Connection order is a supplied SqlConnection first, then the connection-string overload,
        ' otherwise the base class's parameterless call.
        If conn IsNot Nothing Then
          cmd.Connection = conn
          ds = MyBase.GetDataSetFromCommand(cmd)
        Else
          If String.IsNullOrEmpty(ConnectionString) Then
            ds = MyBase.GetDataSetFromCommand(cmd)
          Else
            ds = MyBase.GetDataSetFromCommand(cmd, ConnectionString)
          End If
        End If

        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
          If ds.Tables(0).Rows.Count > 0 Then
            ' If the key matches several rows, only the first converted item is returned.
            Return ConnectionHelper.ConvertToList(Of ConfigSystemItem)(ds.Tables(0))(0)
          Else
            Dim config = New ConfigSystemItem()
            config.ConfigValue = [default]
            Return config
          End If
        Else
          Dim config = New ConfigSystemItem()
          config.ConfigValue = [default]
          Return config
        End If
      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "GetConfigByKey"), ex)
        Dim config = New ConfigSystemItem()
        config.ConfigValue = [default]
        Return config
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
        If Not ds Is Nothing Then
          ds.Dispose()
        End If
        ds = Nothing
      End Try
    End Function

    Public Function GetConfigValuesByKeys(ConfigKeys As String, Optional DeviceID As Integer = -1, Optional conn As SqlConnection = Nothing, Optional ConnectionString As String = "") As Dictionary(Of String, String)
      Dim cmd As SqlCommand = Nothing
      Dim ds As DataSet = Nothing
      Dim Dictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
      Try
        cmd = New SqlCommand("[syst].[GetConfigByKey]")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@ConfigKey", SqlDbType.NVarChar, 1000).Value = ConfigKeys

        If DeviceID <> -1 Then
            cmd.Parameters.Add("@DeviceID", SqlDbType.Int).Value = DeviceID
        End If

        If conn IsNot Nothing Then
          cmd.Connection = conn
          ds = MyBase.GetDataSetFromCommand(cmd)
        Else
          If String.IsNullOrEmpty(ConnectionString) Then
            ds = MyBase.GetDataSetFromCommand(cmd)
          Else
            ds = MyBase.GetDataSetFromCommand(cmd, ConnectionString)
          End If
        End If

        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
          If ds.Tables(0).Rows.Count > 0 Then

            For Each row As DataRow In ds.Tables(0).Rows

              ' For duplicate keys the first row wins; later rows with the same ConfigKey are
              ' skipped instead of making Dictionary.Add throw.
              If Not Dictionary.ContainsKey(row("ConfigKey").ToString()) Then
                Dictionary.Add(row("ConfigKey").ToString(), row("ConfigValue").ToString())
              End If

            Next
          End If
        End If
      Catch ex As Exception
        _log.Error(String.Format("{0} - {1}", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
        If Not ds Is Nothing Then
          ds.Dispose()
        End If
        ds = Nothing
      End Try
      Return Dictionary

    End Function

    ''' <summary>
    ''' Starts with an empty list, but a failure replaces it with Nothing, so callers see Nothing on
    ''' error and whatever GetListFromCommand returns otherwise.
    ''' </summary>
    Public Function GetConfigSystemTypeValues() As List(Of ConfigSystemTypeValue)
      Dim lstConfigSystemTypeValues = New List(Of ConfigSystemTypeValue)
      Dim cmd As SqlCommand = Nothing
      Try
        cmd = New SqlCommand("syst.GetConfigSystemTypeValues")
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        lstConfigSystemTypeValues = MyBase.GetListFromCommand(Of ConfigSystemTypeValue)(cmd)
      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, SystemHandler.", "GetConfigSystemTypeValues"), ex)
        lstConfigSystemTypeValues = Nothing
      Finally
        If Not cmd Is Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
      End Try
      Return lstConfigSystemTypeValues
    End Function

    Public Function AddUpdateConfigSystem(Config As ConfigSystemItem, Action As Enums.Actions, UserName As String, Optional ConfigSystemList As Dictionary(Of String, ConfigSystemItem) = Nothing, Optional ConnectionString As String = "") As Boolean
      Dim cmd As SqlCommand = Nothing
      Dim ds As DataSet = Nothing
      Dim ErrorNumber As Integer
      Try
        cmd = New SqlCommand("syst.[AddUpdateConfigSystem]")
        cmd.Parameters.Add(New SqlParameter("@ConfigID", SqlDbType.Int)).Value = Config.ConfigID
        ' A Remove sends only @ConfigID, @Action, @UserName and the two outputs, skipping key,
        ' value, type, device, list and property.
        If Action <> Enums.Actions.Remove Then
          cmd.Parameters.Add(New SqlParameter("@ConfigKey", SqlDbType.NVarChar)).Value = Config.ConfigKey
          ' The stored value is trimmed, and a Nothing ConfigValue makes Trim throw, which the
          ' Catch turns into False.
          cmd.Parameters.Add(New SqlParameter("@ConfigValue", SqlDbType.NVarChar)).Value = Config.ConfigValue.Trim()
          ' ConfigSystemtypeID is tested as a string, so an empty one leaves the parameter off.
          If ((Not String.IsNullOrEmpty(Config.ConfigSystemtypeID))) Then
            cmd.Parameters.Add(New SqlParameter("@ConfigSystemTypeID", SqlDbType.Int)).Value = Config.ConfigSystemtypeID
          End If
          If Config.DeviceID > 0 Then
            cmd.Parameters.Add(New SqlParameter("@DeviceID", SqlDbType.Int)).Value = Config.DeviceID
          End If
          ' The table-valued @ConfigSystemList is always sent for non-remove actions. Only
          ' AddMultiple fills it; every other action sends the empty two-column table.
          If Action = Enums.Actions.AddMultiple Then
            cmd.Parameters.Add(New SqlParameter("@ConfigSystemList", SqlDbType.Structured)).Value = CreateTable(ConfigSystemList)
          Else
            cmd.Parameters.Add(New SqlParameter("@ConfigSystemList", SqlDbType.Structured)).Value = CreateTable(Nothing)
          End If
          _PropertyID = ConfigHandler.GetConfigValue(Of String)("PropertyID", "1")
          If _PropertyID > 1 Then
            cmd.Parameters.Add(New SqlParameter("@PropertyID", SqlDbType.Int)).Value = _PropertyID
          End If
        End If

        ' The enum is sent as its integer value.
        cmd.Parameters.Add(New SqlParameter("@Action", SqlDbType.Int)).Value = Action
        cmd.Parameters.Add(New SqlParameter("@RowCount", SqlDbType.Int)).Direction = ParameterDirection.Output
        cmd.Parameters.Add(New SqlParameter("@Identity", SqlDbType.Int)).Direction = ParameterDirection.Output
        cmd.Parameters.Add(New SqlParameter("@UserName", SqlDbType.NVarChar)).Value = UserName
        cmd.CommandType = CommandType.StoredProcedure
        If Not String.IsNullOrEmpty(ConnectionString) Then
          ds = MyBase.GetDataSetFromCommand(cmd, ConnectionString)
        Else
          ds = MyBase.GetDataSetFromCommand(cmd)
        End If
        If ds IsNot Nothing Then
          If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
              ' ErrorNumber is read from the first result row, and a DBNull there fails the
              ' conversion and ends in the Catch returning False.
              ErrorNumber = ds.Tables(0).Rows(0)("ErrorNumber")
              If ErrorNumber = 0 Then
                ' Output parameter values are read only after GetDataSetFromCommand returns. Both
                ' outputs were added above, so the Contains checks hold, and a DBNull @RowCount
                ' makes CInt throw, turning the result into False.
                If cmd.Parameters.Contains("@RowCount") Then
                  If CInt(cmd.Parameters("@RowCount").Value) > 0 Then
                    If Action = Enums.Actions.Add Then
                      If cmd.Parameters.Contains("@Identity") Then
                        Config.ConfigID = cmd.Parameters("@Identity").Value
                      End If
                    End If
                    Return True
                  Else
                    ' Completing without an error number but touching no rows counts as failure,
                    ' not success.
                    _log.Warn("Warning: Operation executed without error, but Row Count equals 0.")
                    Return False
                  End If
                End If
              Else
                ' Logs every error column of the first result row, and each CStr throws if that
                ' column is DBNull, which leads to the generic log entry in the Catch.
                _log.Error(String.Format("An error ocurred on method {0}, ConfigSystemItemsDAL. ErrorNumer:{1}, Severity:{2}, State:{3}, Procedure:{4}, Line:{5}, Message:{6} ", "AddUpdatConfigSystem", CStr(ds.Tables(0).Rows(0)("ErrorNumber")), CStr(ds.Tables(0).Rows(0)("ErrorSeverity")), CStr(ds.Tables(0).Rows(0)("ErrorState")), CStr(ds.Tables(0).Rows(0)("ErrorProcedure")), CStr(ds.Tables(0).Rows(0)("ErrorLine")), CStr(ds.Tables(0).Rows(0)("ErrorMessage"))))
                Return False
              End If
            Else
              _log.Error(String.Format("An error ocurred on method {0}, ConfigSystemItemsDAL. DS.Tables(0).Rows.Count = 0, expecting > 0 ", "AddUpdatConfigSystem"))
              Return False
            End If
          Else
            _log.Error(String.Format("An error ocurred on method {0}, ConfigSystemItemsDAL. DS.Tables = 0, expecting > 0 ", "AddUpdatConfigSystem"))
            Return False
          End If
        Else
          _log.Error(String.Format("An error ocurred on method {0}, ConfigSystemItemsDAL. DS variable is nothing", "AddUpdatConfigSystem"))
          Return False
        End If

      Catch ex As Exception
        _log.Error(String.Format("An error ocurred on method {0}, ConfigSystemItemsDAL.", "AddUpdatConfigSystem"), ex)
        Return False
      Finally
        If Not Cmd Is Nothing Then
          Cmd.Dispose()
        End If
        Cmd = Nothing
        If Not ds Is Nothing Then
          ds.Dispose()
        End If
        ds = Nothing
      End Try
      ' Reached only if the nested checks fall through without returning, and it reports failure.
      Return False
    End Function

    ''' <summary>
    ''' Builds the rows for the structured parameter, with iKey holding each item's ConfigID and
    ''' iValue its ConfigValue, in that column order. Dictionary keys are ignored and only the
    ''' values are read, so two items give two rows. A Nothing or empty dictionary yields the two
    ''' columns with no rows.
    ''' </summary>
    Private Function CreateTable(ByVal Dictionary As Dictionary(Of String, ConfigSystemItem)) As DataTable

      Dim Tabla As New DataTable("temp")
      Dim columnaKey As New DataColumn("iKey", Type.GetType("System.Int32"))
      Dim columnaValue As New DataColumn("iValue", Type.GetType("System.String"))

      Tabla.Columns.Add(columnaKey)
      Tabla.Columns.Add(columnaValue)

      If Dictionary IsNot Nothing AndAlso Dictionary.Count > 0 Then
        For Each e As ConfigSystemItem In Dictionary.Values
          Dim row() As Object = {e.ConfigID, e.ConfigValue}
          Tabla.Rows.Add(row)
        Next
      End If

      Return Tabla

    End Function

    ''' <summary>
    ''' Reads GroupID, ConfigValue and NextRunDateTime for the 'When_Time' rows of the automated
    ''' reports table with inline SQL. It returns a copy of the result, or Nothing on no rows or
    ''' error.
    ''' </summary>
    Public Function GetARITimes(Optional conn As SqlConnection = Nothing, Optional ConnectionString As String = "") As DataTable
      _log.Info(String.Format("Beging {0} - {1}", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))
      Dim cmd As SqlCommand = Nothing
      Dim ds As DataSet = Nothing
      Dim dt As DataTable = Nothing
      Try
        cmd = New SqlCommand("SELECT GroupID,ConfigValue,NextRunDateTime FROM rpt.Automated_Reports WHERE ConfigKey='When_Time'")
        cmd.CommandType = CommandType.Text

        If conn IsNot Nothing Then
          cmd.Connection = conn
          ds = MyBase.GetDataSetFromCommand(cmd)
        Else
          If String.IsNullOrEmpty(ConnectionString) Then
            ds = MyBase.GetDataSetFromCommand(cmd)
          Else
            ds = MyBase.GetDataSetFromCommand(cmd, ConnectionString)
          End If
        End If
        If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
          If ds.Tables(0).Rows.Count > 0 Then
            dt = ds.Tables(0).Copy()
          End If
        End If
      Catch ex As Exception
            _log.Error(String.Format("{0} - {1}", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name), ex)
      Finally
        If cmd IsNot Nothing Then
          cmd.Dispose()
        End If
        cmd = Nothing
        If ds IsNot Nothing Then
          ds.Dispose()
        End If
        ds = Nothing
        ' This is logged in Finally, so the end marker appears even when the query fails.
        _log.Info(String.Format("Ending {0} - {1}", MethodBase.GetCurrentMethod().ReflectedType.FullName, MethodBase.GetCurrentMethod().Name))
      End Try
      Return dt
    End Function

  End Class
End Namespace
