' Writes timestamped, level-tagged text lines to one file, using a Stopped/Running/Paused state
' and a bit mask that decides which levels reach the file. Start opens or creates the file and
' must succeed before WriteLogMsg writes anything, and Stop closes it. The named level helpers
' count messages per level, then call WriteLogMsg, and GetMessageCount sums those counters for a
' mask. State changes and writes lock on the instance so threads can share one logger.
Option Strict On
Option Explicit On 

Namespace Services.Logging
Public Class SimpleLogger
    Public Enum State
        Stopped = 0
        Running = 1
        Paused = 2
    End Enum

    ''' <summary>
    ''' Each level is a single bit, so levels combine into masks by Or or addition; All sets the low
    ''' sixteen bits and enables every level.
    ''' </summary>
    Public Enum Level
        Debug = 1
        Info = 2
        Success = 4
        Warning = 8
        [Error] = 16
        Fatal = 32
        All = 65535
    End Enum

    Private _logFilename As String '   - Filename of the log file
    Private _bAppend As Boolean = True '                - Append log messages to file (if exists)
    Private _logFile As System.IO.StreamWriter = Nothing '       - Internal file handle
    ''' <summary>
    ''' This default (Warning, Error and Fatal, 56) holds only when no constructor sets the mask;
    ''' both public constructors replace it.
    ''' </summary>
    Private _levels As Integer = Level.Fatal + Level.Error + Level.Warning ' - Debug level

    Private _state As State = State.Stopped ' - Current state
    Private _debugMsgs As Integer = 0
    Private _infoMsgs As Integer = 0
    Private _successMsgs As Integer = 0
    Private _warningMsgs As Integer = 0
    Private _errorMsgs As Integer = 0
    Private _fatalMsgs As Integer = 0

    ''' <summary>
    ''' Takes an explicit level mask; a caller that passes a Boolean as the third argument gets the
    ''' debug-mode constructor below instead.
    ''' </summary>
    Public Sub New(ByVal logFilename As String, _
                   ByVal bAppend As Boolean, _
                   ByVal logLevels As Integer)
        Me._logFilename = logFilename
        Me._bAppend = bAppend
        Me._levels = logLevels
    End Sub

    Private Sub New()
    End Sub

    Public Sub New(ByVal logFilename As String, _
               ByVal bAppend As Boolean, _
               ByVal bDebugMode As Boolean)
        Me._logFilename = logFilename
        Me._bAppend = bAppend
        Me._debugMode = bDebugMode
        ' 48 is Error (16) plus Fatal (32), so outside debug mode Debug, Info, Success and Warning
        ' lines are dropped.
        If _debugMode Then Me._levels = Level.All Else Me._levels = 48
    End Sub


    Public Property Levels() As Integer
        Get
            Return Me._levels
        End Get
        Set(ByVal value As Integer)
            Me._levels = value
        End Set
    End Property

    Public ReadOnly Property LoggerState() As SimpleLogger.State
        Get
            Return Me._state
        End Get
    End Property

    Public ReadOnly Property LogFilename() As String
        Get
            Return Me._logFilename
        End Get
    End Property

    Dim _debugMode As Boolean = False
    Public Property DebugMode() As Boolean
        Get
            Return _debugMode
        End Get
        Set(ByVal value As Boolean)
            _debugMode = value
        End Set
    End Property

    Public Function Start() As Boolean
        SyncLock Me
            ' Only a stopped logger can start; a second Start returns False and keeps the file
            ' that is already open.
            If Me.LoggerState <> SimpleLogger.State.Stopped Then Return False

            ' - Basic check if filename is valid:
            If String.IsNullOrEmpty(_logFilename) Then Return False

            ' - Should we start with a new file?
            If Not _bAppend Then
                ' - Tries to delete existing log when the append flag is not set
                Try
                    System.IO.File.Delete(_logFilename)
                Catch ex As Exception
                    ' - When file cannot be deleted return false
                    Return False
                End Try
            End If

            ' On any failure below the method returns False with the state still Stopped, so
            ' WriteLogMsg keeps returning False.
            If Not System.IO.File.Exists(_logFilename) Then ' - File does not exists, create new text file
                Try
                    _logFile = System.IO.File.CreateText(_logFilename)
                Catch ex As Exception
                    _logFile = Nothing
                    Return False
                End Try
            Else ' - File exists, append text
                Try
                    _logFile = System.IO.File.AppendText(_logFilename)
                Catch ex As Exception
                    _logFile = Nothing
                    Return False
                End Try
            End If

            ' - Set the logFile as autoflush (don't have to call flush)
            Me._logFile.AutoFlush = True

            ' - Set state before returning true
            Me._state = SimpleLogger.State.Running
            Return True
        End SyncLock
    End Function


    ''' <summary>
    ''' While paused, WriteLogMsg accepts messages and returns True but discards them; the file
    ''' stays open.
    ''' </summary>
    Public Function Pause() As Boolean
        SyncLock Me
            If Me.LoggerState <> SimpleLogger.State.Running Then Return False
            Me._state = SimpleLogger.State.Paused
            Return True
        End SyncLock
    End Function

    Public Function [Resume]() As Boolean
        SyncLock Me
            If Me.LoggerState <> SimpleLogger.State.Paused Then Return False
            Me._state = SimpleLogger.State.Running
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Only a running logger stops; a paused one must be resumed first, or Stop returns False and
    ''' leaves the file open.
    ''' </summary>
    Public Function [Stop]() As Boolean
        SyncLock Me
            If Me.LoggerState <> SimpleLogger.State.Running Then Return False

            ' - Close file and set to nothing
            Try
                _logFile.Close()
                Me._logFile = Nothing
            Catch ex As Exception
                Return False
            End Try

            ' - Set state before returning true
            Me._state = SimpleLogger.State.Stopped
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Counters rise through Interlocked outside the lock and before any filtering, so every call
    ''' counts, including messages dropped by the mask, a pause or a stopped logger; a direct
    ''' WriteLogMsg call is not counted.
    ''' </summary>
    Public Function Debug(ByVal msg As String) As Boolean
        System.Threading.Interlocked.Increment(Me._debugMsgs)
        Return Me.WriteLogMsg(SimpleLogger.Level.Debug, msg)
    End Function

    Public Function Info(ByVal msg As String) As Boolean
        System.Threading.Interlocked.Increment(Me._infoMsgs)
        Return Me.WriteLogMsg(SimpleLogger.Level.Info, msg)
    End Function

    Public Function [Success](ByVal msg As String) As Boolean
        System.Threading.Interlocked.Increment(Me._successMsgs)
        Return Me.WriteLogMsg(SimpleLogger.Level.Success, msg)
    End Function

    Public Function Warning(ByVal msg As String) As Boolean
        System.Threading.Interlocked.Increment(Me._warningMsgs)
        Return Me.WriteLogMsg(SimpleLogger.Level.Warning, msg)
    End Function

    Public Function [Error](ByVal msg As String) As Boolean
        System.Threading.Interlocked.Increment(Me._errorMsgs)
        Return Me.WriteLogMsg(SimpleLogger.Level.Error, msg)
    End Function

    Public Function Fatal(ByVal msg As String) As Boolean
        System.Threading.Interlocked.Increment(Me._fatalMsgs)
        Return Me.WriteLogMsg(SimpleLogger.Level.Fatal, msg)
    End Function

    ''' <summary>
    ''' Adds the counter of each level whose bit is in the mask; a mask of 48 returns error plus
    ''' fatal messages, and All returns every counter.
    ''' </summary>
    Public Function GetMessageCount(ByVal levelMask As Integer) As Integer
        Dim result As Integer = 0 '  - Result
        If (CInt(Level.Debug) And levelMask) <> 0 Then result += Me._debugMsgs
        If (CInt(Level.Info) And levelMask) <> 0 Then result += Me._infoMsgs
        If (CInt(Level.Success) And levelMask) <> 0 Then result += Me._successMsgs
        If (CInt(Level.Warning) And levelMask) <> 0 Then result += Me._warningMsgs
        If (CInt(Level.Error) And levelMask) <> 0 Then result += Me._errorMsgs
        If (CInt(Level.Fatal) And levelMask) <> 0 Then result += Me._fatalMsgs
        Return result
    End Function

    ''' <summary>
    ''' A level is enabled only when all of its bits are in the mask. A disabled level or a pause
    ''' still returns True, so False means only that the logger is stopped.
    ''' </summary>
    Public Function WriteLogMsg(ByVal level As SimpleLogger.Level, ByVal msg As String) As Boolean
        SyncLock Me
            ' - Check if the file is opened
            If Me.LoggerState = SimpleLogger.State.Stopped Then Return False

            ' - Check if the level is enabled or the logger is paused
            If Me.LoggerState = SimpleLogger.State.Paused OrElse (Me._levels And CInt(level)) <> CInt(level) Then Return True

            ' - Write message to file
            Dim t As Date = DateTime.Now
            Dim s As String

            ' Each line starts with the two-digit day of month and the time, then the first letter
            ' of the level name (D, I, S, W, E or F). Month and year are left out because
            ' LoggingController puts them in the file name.
            s = String.Format("{0:dd HH:mm:ss} {1}: {2}", t, level.ToString.Substring(0, 1), msg)
            Me._logFile.WriteLine(s)
            Return True
        End SyncLock
    End Function

End Class
End Namespace
