Namespace Global.ZenlaFen.BRAMEVEX_DataAcquisition

    ''' <summary>How a monitored property's values are read (Property.ConnectionTypeID).</summary>
    Public Enum ConnectionType
        SQLServer = 1
        PropertyHTTPConnection = 2
    End Enum

End Namespace
