''' <summary>
''' Instance form of ConnectionHelper's connection settings, for callers that hold a helper.
''' </summary>
Public Class ConnectionHelperV2

    ''' <summary>The same "ConnectionString" setting as ConnectionHelper.DefaultConnectionString.</summary>
    Public ReadOnly Property DefaultConnectionString As String
        Get
            Return ConnectionHelper.DefaultConnectionString
        End Get
    End Property

End Class
