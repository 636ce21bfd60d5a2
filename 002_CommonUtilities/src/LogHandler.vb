Imports log4net

''' <summary>
''' Thin wrapper around a log4net logger. The name given picks the logger, so callers that share
''' a name write to the same log. Without a log4net configuration nothing is written.
''' </summary>
Public Class LogHandler

    Private ReadOnly _logger As ILog

    Public Sub New(ByVal LoggerName As String)
        _logger = LogManager.GetLogger(GetType(LogHandler).Assembly, LoggerName)
    End Sub

    ''' <summary>Logs information; what follows the message is taken as Error takes it.</summary>
    Public Sub Info(ByVal Message As Object, ByVal ParamArray Args() As Object)
        If Args.Length = 1 AndAlso TypeOf Args(0) Is Exception Then
            _logger.Info(Message, DirectCast(Args(0), Exception))
        ElseIf Args.Length > 0 Then
            _logger.InfoFormat(CStr(Message), Args)
        Else
            _logger.Info(Message)
        End If
    End Sub

    Public Sub Warn(ByVal Message As Object, Optional ByVal ex As Exception = Nothing)
        _logger.Warn(Message, ex)
    End Sub

    ''' <summary>
    ''' Logs an error: with one Exception after the message, the exception too; with other values,
    ''' the message's {n} placeholders filled from them.
    ''' </summary>
    Public Sub [Error](ByVal Message As Object, ByVal ParamArray Args() As Object)
        If Args.Length = 0 Then
            _logger.Error(Message)
        ElseIf Args.Length = 1 AndAlso TypeOf Args(0) Is Exception Then
            _logger.Error(Message, DirectCast(Args(0), Exception))
        Else
            _logger.ErrorFormat(CStr(Message), Args)
        End If
    End Sub

End Class
