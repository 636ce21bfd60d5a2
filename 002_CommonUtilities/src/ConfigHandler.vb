Imports System.Configuration

''' <summary>
''' Reads the application settings (appSettings of the running program's config file).
''' </summary>
Public Class ConfigHandler

    ''' <summary>
    ''' Returns the setting named Key, or DefaultValue when the key is missing.
    ''' </summary>
    Public Shared Function GetConfigValue(ByVal Key As String, ByVal DefaultValue As String) As String
        Return GetConfigValue(Of String)(Key, DefaultValue)
    End Function

    ''' <summary>
    ''' Returns the setting named Key converted to T, or DefaultValue when the key is missing.
    ''' </summary>
    Public Shared Function GetConfigValue(Of T)(ByVal Key As String, ByVal DefaultValue As T) As T
        Dim value As String = ConfigurationManager.AppSettings(Key)
        If value Is Nothing Then Return DefaultValue
        Return CType(Convert.ChangeType(value, GetType(T)), T)
    End Function

End Class
