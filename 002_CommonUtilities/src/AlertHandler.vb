Imports System.Text.RegularExpressions

''' <summary>
''' Alert e-mail: checks addresses and sends one message to the alert recipients through the
''' SMTP server named by the SMTPServer, SMTPPort, SMTPLogin and SMTPPassword settings.
''' </summary>
Public Class AlertHandler

    ''' <summary>True when the text has the form name@domain.tld.</summary>
    Public Shared Function IsValidEmailFormat(ByVal EmailAddress As String) As Boolean
        If String.IsNullOrEmpty(EmailAddress) Then Return False
        Return Regex.IsMatch(EmailAddress.Trim(), "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

    ''' <summary>
    ''' Sends Body to every address in Recipients, with the files named in Attachments (paths,
    ''' separated by ";") attached. CC is added to the recipients when it is given.
    ''' </summary>
    Public Shared Sub SendMailForAlerts(ByVal From As String, ByVal Recipients As List(Of String), ByVal CC As String, ByVal Subject As String, ByVal Body As String, ByVal Attachments As String)
        Dim addresses As New List(Of String)(Recipients)
        If Not String.IsNullOrEmpty(CC) Then addresses.Add(CC)
        If addresses.Count = 0 Then Return
        UtilsHandler.SendEmail(String.Join(";", addresses), If(Attachments, String.Empty), Subject, From, Body,
                               ConfigHandler.GetConfigValue("SMTPServer", "localhost"),
                               ConfigHandler.GetConfigValue("SMTPLogin", String.Empty),
                               ConfigHandler.GetConfigValue("SMTPPassword", String.Empty),
                               ConfigHandler.GetConfigValue("SMTPPort", "25"))
    End Sub

End Class
