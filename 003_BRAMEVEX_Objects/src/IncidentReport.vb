''' <summary>
''' An incident report record as the DAL reads and writes it; ConnectionHelper.ConvertToList fills
''' each property from the result column of the same name.
''' </summary>
Public Class IncidentReport

    ''' <summary>
    ''' Answer1 to Answer10 are Booleans declared in name order, so Answer10 sits right after
    ''' Answer1; each matches by number one of the String properties Question1 to Question10.
    ''' </summary>
    Public Property Answer1 As Boolean
    Public Property Answer10 As Boolean
    Public Property Answer2 As Boolean
    Public Property Answer3 As Boolean
    Public Property Answer4 As Boolean
    Public Property Answer5 As Boolean
    Public Property Answer6 As Boolean
    Public Property Answer7 As Boolean
    Public Property Answer8 As Boolean
    Public Property Answer9 As Boolean
    Public Property ClaimsNumber As String
    Public Property ContactName As String
    Public Property CustomerAddress As String
    Public Property CustomerFirstName As String
    Public Property CustomerLastName As String
    Public Property EmailAddress As String
    Public Property FollowUpResolution As String
    ''' <summary>
    ''' Images holds a whole DataTable rather than a scalar and is Nothing until assigned, so
    ''' callers must check it before reading rows.
    ''' </summary>
    Public Property Images As DataTable
    ''' <summary>
    ''' The incident's date and time are split: IncidentDate is a DateTime, while TimeOfIncident is
    ''' free text that nothing here parses.
    ''' </summary>
    Public Property IncidentDate As DateTime
    Public Property IncidentReportID As Integer
    Public Property LocationID As Integer
    Public Property ParkedByEmployeeName As String
    ''' <summary>
    ''' ParkingTransID is a Long here, while other records in this project hold it as an Integer or
    ''' a String.
    ''' </summary>
    Public Property ParkingTransID As Long
    Public Property Question1 As String
    Public Property Question10 As String
    Public Property Question2 As String
    Public Property Question3 As String
    Public Property Question4 As String
    Public Property Question5 As String
    Public Property Question6 As String
    Public Property Question7 As String
    Public Property Question8 As String
    Public Property Question9 As String
    Public Property ReportDateTime As DateTime
    Public Property RetrieveByEmployeeName As String
    Public Property TelephoneNumber As String
    Public Property TimeOfIncident As String
    Public Property TypeClaimID As Integer
    Public Property ValetTeamMembersInvolved As String
    Public Property WhatHappenedCustomerVersion As String
    Public Property WhatHappenedValetVersion As String

End Class
