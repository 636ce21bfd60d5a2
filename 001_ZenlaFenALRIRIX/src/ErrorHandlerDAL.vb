' Records error messages by calling a SQL Server stored procedure, and falls back to appending a
' line to a local text file when the database write throws. Every public SaveError overload goes
' through the same path: SaveError_Database first, then SaveError_LocalFile, and any failure of
' the file write is swallowed so callers never receive an exception. The constructors and
' properties set the state these methods share. That state is either a caller's connection or a
' connection string from which a connection is opened on first use and then kept, plus a log file
' path, a default source and a default user ID. Overloads that omit the source or user use the
' defaults. Dispose should be called to release a connection this object opened itself.
Imports System.Data.SqlClient
Imports ZenlaFen.BRAMEVEX_Objects
Imports System.IO

Public Class ErrorHandlerDAL
    Implements IDisposable

#Region "Member Variables"
    ''' <summary>
    ''' Holds either the caller's connection or one opened lazily by SaveError_Database from
    ''' m_sDBConnString. Once set, it is reused for every later database write.
    ''' </summary>
    Private m_objDBConn As SqlConnection = Nothing
    ''' <summary>
    ''' Stays empty when a connection was passed in; Dispose reads a non-empty value as meaning this
    ''' object opened the connection.
    ''' </summary>
    Private m_sDBConnString As String
    ''' <summary>
    ''' If this is left empty, the StreamWriter constructor throws, and the fallback's failure is
    ''' swallowed, so the message is recorded nowhere.
    ''' </summary>
    Private m_sLogFileName As String
    ''' <summary>
    ''' Default source and user for overloads that don't take them; a user ID of 0 means no user and
    ''' reaches the database as NULL.
    ''' </summary>
    Private m_sErrorSource As String
    Private m_iUserID As Integer
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Stamps the current local time, type GeneralError, the stored source and user, and
    ''' transaction ID 0, which is sent as NULL. If the database write throws, the same text goes to
    ''' the file; if that throws too, the error is dropped.
    ''' </summary>
    Public Sub SaveError(ByVal sErrorMessage As String)
        Try
            Call SaveError_Database(Now, CommonUtilities.Enums.ErrorType.GeneralError, m_sErrorSource, sErrorMessage, _
                                        m_iUserID, 0)
        Catch ex As Exception
            Try
                Call SaveError_LocalFile(Now, m_sErrorSource, sErrorMessage, m_iUserID)
            Catch inner As Exception   'If the local log file fails then do nothing
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Same as the previous overload, but uses the caller's timestamp instead of Now.
    ''' </summary>
    Public Sub SaveError(ByVal dErrorDateTime As DateTime, ByVal sErrorMessage As String)
        Try
            Call SaveError_Database(dErrorDateTime, CommonUtilities.Enums.ErrorType.GeneralError, m_sErrorSource, sErrorMessage, _
                                        m_iUserID, 0)
        Catch ex As Exception
            Try
                Call SaveError_LocalFile(dErrorDateTime, m_sErrorSource, sErrorMessage, m_iUserID)
            Catch inner As Exception   'If the local log file fails then do nothing
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' The caller's source applies to this call only; m_sErrorSource is left unchanged.
    ''' </summary>
    Public Sub SaveError(ByVal sErrorMessage As String, ByVal sErrorSource As String)
        Try
            Call SaveError_Database(Now, CommonUtilities.Enums.ErrorType.GeneralError, sErrorSource, sErrorMessage, _
                                        m_iUserID, 0)
        Catch ex As Exception
            Try
                Call SaveError_LocalFile(Now, sErrorSource, sErrorMessage, m_iUserID)
            Catch inner As Exception   'If the local log file fails then do nothing
            End Try
        End Try
    End Sub
    Public Sub SaveError(ByVal dErrorDateTime As DateTime, ByVal sErrorMessage As String, ByVal sErrorSource As String)
        Try
            Call SaveError_Database(dErrorDateTime, CommonUtilities.Enums.ErrorType.GeneralError, sErrorSource, sErrorMessage, _
                                        m_iUserID, 0)
        Catch ex As Exception
            Try
                Call SaveError_LocalFile(dErrorDateTime, sErrorSource, sErrorMessage, m_iUserID)
            Catch inner As Exception   'If the local log file fails then do nothing
            End Try
        End Try
    End Sub
    Public Sub SaveError(ByVal sErrorMessage As String, ByVal sErrorSource As String, ByVal iUserID As Integer)
        Try
            Call SaveError_Database(Now, CommonUtilities.Enums.ErrorType.GeneralError, sErrorSource, sErrorMessage, _
                                        iUserID, 0)
        Catch ex As Exception
            Try
                Call SaveError_LocalFile(Now, sErrorSource, sErrorMessage, iUserID)
            Catch inner As Exception   'If the local log file fails then do nothing
            End Try
        End Try
    End Sub
    Public Sub SaveError(ByVal dErrorDateTime As DateTime, ByVal sErrorMessage As String, ByVal sErrorSource As String, _
                         ByVal iUserID As Integer)
        Try
            Call SaveError_Database(dErrorDateTime, CommonUtilities.Enums.ErrorType.GeneralError, sErrorSource, sErrorMessage, _
                                        iUserID, 0)
        Catch ex As Exception
            Try
                Call SaveError_LocalFile(dErrorDateTime, sErrorSource, sErrorMessage, iUserID)
            Catch inner As Exception   'If the local log file fails then do nothing
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Only this overload passes an error type and transaction ID through. Neither value reaches
    ''' the local file, which records just time, source, description and user.
    ''' </summary>
    Public Sub SaveError(ByVal dErrorDateTime As DateTime, ByVal iErrorType As CommonUtilities.Enums.ErrorType, ByVal sErrorMessage As String, _
                         ByVal sErrorSource As String, ByVal iUserID As Integer, ByVal lTransID As Long)
        Try
            Call SaveError_Database(dErrorDateTime, iErrorType, sErrorSource, sErrorMessage, iUserID, lTransID)
        Catch ex As Exception
            Try
                Call SaveError_LocalFile(dErrorDateTime, sErrorSource, sErrorMessage, iUserID)
            Catch inner As Exception   'If the local log file fails then do nothing
            End Try
        End Try
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Makes sure a connection exists, then runs syst.LogError with six parameters. Every exception
    ''' is rethrown wrapped, keeping the message and the original as InnerException, and the public
    ''' caller reacts by switching to the file fallback.
    ''' </summary>
    Private Sub SaveError_Database(ByVal dErrorDateTime As DateTime, ByVal iErrorType As CommonUtilities.Enums.ErrorType, _
                                   ByVal sErrorSource As String, ByVal sErrorDescription As String, ByVal iUserID As Integer, _
                                   ByVal lTransID As Long)

        Dim objCmd As SqlCommand

        'If a persistant database connection was not passed in to the class, then open the connection now
        If (m_objDBConn Is Nothing) Then
            Try
                m_objDBConn = New SqlConnection(m_sDBConnString)
                m_objDBConn.Open()
            Catch ex As Exception
                ' Resets to Nothing so the next call tries to open a fresh connection instead of
                ' keeping an object that failed to open.
                m_objDBConn = Nothing
                Throw New Exception(ex.Message, ex)
            End Try
        End If

        objCmd = Nothing

        Try
            objCmd = New SqlCommand("syst.LogError", m_objDBConn)
            objCmd.CommandType = CommandType.StoredProcedure

            'Add params to command object
            objCmd.Parameters.Clear()
            objCmd.Parameters.Add(New SqlParameter("@ErrorDateTime", dErrorDateTime))
            objCmd.Parameters.Add(New SqlParameter("@ErrorType", iErrorType))
            objCmd.Parameters.Add(New SqlParameter("@ErrorSource", sErrorSource))
            objCmd.Parameters.Add(New SqlParameter("@ErrorDesc", sErrorDescription))
            ' Zero means "no user". For example, SaveError("Timeout") on an instance built without
            ' a user ID sends @UserID = NULL, while a user ID of 42 sends 42.
            If (iUserID = 0) Then
                objCmd.Parameters.Add(New SqlParameter("@UserID", DBNull.Value))
            Else
                objCmd.Parameters.Add(New SqlParameter("@UserID", iUserID))
            End If
            ' Same zero-means-none rule for transactions; only the six-argument overload can pass
            ' a non-zero value here.
            If (lTransID = 0) Then
                objCmd.Parameters.Add(New SqlParameter("@TransID", DBNull.Value))
            Else
                objCmd.Parameters.Add(New SqlParameter("@TransID", lTransID))
            End If

            'Execute stored proc
            objCmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            ' The command is disposed whether or not the call succeeded, but the connection stays
            ' open for the next write.
            If Not (objCmd Is Nothing) Then
                objCmd.Dispose()
                objCmd = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Opens the file in append mode, creating it if absent, and writes one line per error: time,
    ''' ": ", source, ", ", description, ", ", user ID. Unlike the database path, a user ID of 0 is
    ''' written as the literal 0, e.g. "…: Billing, Timeout, 0".
    ''' </summary>
    Private Sub SaveError_LocalFile(ByVal dErrorDateTime As DateTime, ByVal sErrorSource As String, _
                                    ByVal sErrorDescription As String, ByVal iUserID As Integer)

        Dim objLogFile As StreamWriter

        objLogFile = Nothing

        Try
            objLogFile = New StreamWriter(m_sLogFileName, True)
            objLogFile.WriteLine(dErrorDateTime.ToString & ": " & sErrorSource & ", " & sErrorDescription & _
                                ", " & iUserID.ToString)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            ' Closing in Finally flushes the line and releases the file handle, so a later call
            ' can open the same file again.
            If Not (objLogFile Is Nothing) Then
                objLogFile.Close()
                objLogFile.Dispose()
                objLogFile = Nothing
            End If
        End Try

    End Sub
#End Region

#Region "New And Kill"
    ''' <summary>
    ''' Every field starts empty. A connection or connection string, plus LogFileName, must be set
    ''' through the properties before SaveError can store anything.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_objDBConn = Nothing
        m_sDBConnString = String.Empty
        m_sLogFileName = String.Empty
        m_sErrorSource = String.Empty
        m_iUserID = 0
    End Sub
    ''' <summary>
    ''' The parameter is only read. The object keeps a reference to the caller's connection, which
    ''' Dispose leaves open, so the caller stays responsible for closing it.
    ''' </summary>
    Public Sub New(ByRef objDatabaseConnection As SqlConnection)
        MyBase.New()
        m_objDBConn = objDatabaseConnection
        m_sDBConnString = String.Empty
        m_sLogFileName = String.Empty
        m_sErrorSource = String.Empty
        m_iUserID = 0
    End Sub
    ''' <summary>
    ''' No connection is opened here. A bad string surfaces only on the first SaveError, and then
    ''' that message goes to the file fallback.
    ''' </summary>
    Public Sub New(ByVal sDatabaseConnectionString As String)
        MyBase.New()
        m_objDBConn = Nothing
        m_sDBConnString = sDatabaseConnectionString
        m_sLogFileName = String.Empty
        m_sErrorSource = String.Empty
        m_iUserID = 0
    End Sub
    ''' <summary>
    ''' Same pattern as the other constructors: one set of overloads takes a live connection and
    ''' leaves the connection string empty, the other takes a string and leaves the connection
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByRef objDatabaseConnection As SqlConnection, ByVal sLogFileName As String)
        MyBase.New()
        m_objDBConn = objDatabaseConnection
        m_sDBConnString = String.Empty
        m_sLogFileName = sLogFileName
        m_sErrorSource = String.Empty
        m_iUserID = 0
    End Sub
    Public Sub New(ByVal sDatabaseConnectionString As String, ByVal sLogFileName As String)
        MyBase.New()
        m_objDBConn = Nothing
        m_sDBConnString = sDatabaseConnectionString
        m_sLogFileName = sLogFileName
        m_sErrorSource = String.Empty
        m_iUserID = 0
    End Sub
    Public Sub New(ByRef objDatabaseConnection As SqlConnection, ByVal sLogFileName As String, ByVal iUserID As Integer)
        MyBase.New()
        m_objDBConn = objDatabaseConnection
        m_sDBConnString = String.Empty
        m_sLogFileName = sLogFileName
        m_sErrorSource = String.Empty
        m_iUserID = iUserID
    End Sub
    Public Sub New(ByVal sDatabaseConnectionString As String, ByVal sLogFileName As String, ByVal iUserID As Integer)
        MyBase.New()
        m_objDBConn = Nothing
        m_sDBConnString = sDatabaseConnectionString
        m_sLogFileName = sLogFileName
        m_sErrorSource = String.Empty
        m_iUserID = iUserID
    End Sub
    Public Sub New(ByRef objDatabaseConnection As SqlConnection, ByVal sLogFileName As String, ByVal sErrorSource As String)
        MyBase.New()
        m_objDBConn = objDatabaseConnection
        m_sDBConnString = String.Empty
        m_sLogFileName = sLogFileName
        m_sErrorSource = sErrorSource
        m_iUserID = 0
    End Sub
    Public Sub New(ByVal sDatabaseConnectionString As String, ByVal sLogFileName As String, ByVal sErrorSource As String)
        MyBase.New()
        m_objDBConn = Nothing
        m_sDBConnString = sDatabaseConnectionString
        m_sLogFileName = sLogFileName
        m_sErrorSource = sErrorSource
        m_iUserID = 0
    End Sub
    Public Sub New(ByRef objDatabaseConnection As SqlConnection, ByVal sLogFileName As String, ByVal sErrorSource As String, ByVal iUserID As Integer)
        MyBase.New()
        m_objDBConn = objDatabaseConnection
        m_sDBConnString = String.Empty
        m_sLogFileName = sLogFileName
        m_sErrorSource = sErrorSource
        m_iUserID = iUserID
    End Sub
    Public Sub New(ByVal sDatabaseConnectionString As String, ByVal sLogFileName As String, ByVal sErrorSource As String, ByVal iUserID As Integer)
        MyBase.New()
        m_objDBConn = Nothing
        m_sDBConnString = sDatabaseConnectionString
        m_sLogFileName = sLogFileName
        m_sErrorSource = sErrorSource
        m_iUserID = iUserID
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Setting this replaces the connection used by later writes; the setter does not close the one
    ''' it replaces.
    ''' </summary>
    Public Property DatabaseConnection() As SqlConnection
        Get
            Return m_objDBConn
        End Get
        Set(ByVal Value As SqlConnection)
            m_objDBConn = Value
        End Set
    End Property
    ''' <summary>
    ''' The string is read only when m_objDBConn is Nothing. Changing it after a connection has been
    ''' opened does not affect writes while that connection is kept.
    ''' </summary>
    Public Property DatabaseConnectionString() As String
        Get
            Return m_sDBConnString
        End Get
        Set(ByVal Value As String)
            m_sDBConnString = Value
        End Set
    End Property
    Public Property LogFileName() As String
        Get
            Return m_sLogFileName
        End Get
        Set(ByVal Value As String)
            m_sLogFileName = Value
        End Set
    End Property
    ''' <summary>
    ''' Default user for overloads without an iUserID argument; 0 is stored as NULL in the database
    ''' and as 0 in the file.
    ''' </summary>
    Public Property UserID() As Integer
        Get
            Return m_iUserID
        End Get
        Set(ByVal Value As Integer)
            m_iUserID = Value
        End Set
    End Property
    ''' <summary>
    ''' Default source for overloads without an sErrorSource argument; empty until set here or by a
    ''' constructor.
    ''' </summary>
    Public Property ErrorSource As String
        Get
            Return m_sErrorSource
        End Get
        Set(ByVal value As String)
            m_sErrorSource = value
        End Set
    End Property
#End Region

#Region "IDisp Pattern"
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' SuppressFinalize is called after cleanup so that a derived class with a finalizer would
        ' not release the same resources twice.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Dispose closes and disposes only a connection opened here from the connection string; a
    ''' connection the caller passed in stays open for the caller. With no finalizer, nothing is
    ''' released unless Dispose is called.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' The connection string is the ownership test. Constructors taking a connection leave
            ' it empty, so their connection skips this branch, unless the string is later set
            ' through DatabaseConnectionString.
            If Not (m_objDBConn Is Nothing) AndAlso m_sDBConnString <> String.Empty Then
                ' Close runs only when the connection is not already closed; Dispose follows
                ' either way, and the field is cleared so a later SaveError would open a new
                ' connection.
                If (m_objDBConn.State <> ConnectionState.Closed) Then
                    m_objDBConn.Close()
                End If
                m_objDBConn.Dispose()
                m_objDBConn = Nothing
            End If
        End If
    End Sub
#End Region

End Class
