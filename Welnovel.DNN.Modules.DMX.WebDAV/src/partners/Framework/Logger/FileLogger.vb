Imports System
Imports System.IO

Namespace partners.Framework.Logger


    ''' <summary>
    ''' Logging mechanism that writes messages into a daily log file.
    ''' </summary>
    Class FileLogger

        ''' <summary>
        ''' Only shared members are used, so no instances are made.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Info is the default until Level is set.
        ''' </summary>
        Private Shared m_logLevel As LogLevel = LogLevel.Info

        ''' <summary>
        ''' Gets or sets the logging level in the FileLogger class. 
        ''' </summary>
        ''' <value> The logging level. </value>
        Public Shared Property Level() As LogLevel
            Get
                Return m_logLevel
            End Get
            Set(ByVal value As LogLevel)
                m_logLevel = value
            End Set
        End Property

        ''' <summary>
        ''' Writes a client message with info level into a log file.
        ''' </summary>
        ''' <param name="message"> The message. </param>
        Public Shared Sub WriteMessage(ByVal message As String)
            WriteMessage(LogLevel.Info, message)
        End Sub

        ''' <summary>
        ''' Writes a client message with current level into a log file.
        ''' </summary>
        ''' <param name="level">
        '''   The severity level of the message. The message will be written if the 
        '''   severity level is equal to or greater than the provider's logging level.
        ''' </param>
        ''' <param name="Messages"> The messages which be written to the log.  </param>
        Public Shared Sub WriteMessage(ByVal level As LogLevel, ByVal ParamArray Messages As String())

            ' Off drops everything. Otherwise a message is written only when its level's value is
            ' at least Level's, so LogLevel values must rise with severity.
            If m_logLevel = LogLevel.Off OrElse m_logLevel > level Then
                Exit Sub
            End If
            'We need to the folder properties with the log path
            Dim LogFolder As String = Welnovel.DNN.Modules.DMX.Common.Settings.HostSettings.GetHostSettings().HostLogPath

            'Define the Logging file for each day
            Dim LoggingFilePath As String = LogFolder & "DMXWebDAV-" & Now.ToString("yyyy-MM-dd") & ".log"
            'Check if logging file exists. 
            'If the File exists then use that or else create and write 
            Dim objStreamWriter As StreamWriter = Nothing
            ' Any error opening or writing is swallowed, so logging never throws to the caller.
            Try
                ' True appends, creating the file when missing. The path joins HostLogPath
                ' directly with "DMXWebDAV-yyyy-MM-dd.log", so HostLogPath must end with a
                ' separator.
                objStreamWriter = New StreamWriter(LoggingFilePath, True)
                For Each Message As String In Messages
                    ' The file name holds the date, so each line carries only the day of month and
                    ' the time to hundredths.
                    objStreamWriter.Write(Format(Now, "dd HH:mm:ss.ff") & " ")
                    objStreamWriter.WriteLine(Message)
                Next Message
                objStreamWriter.Flush()
            Catch
            Finally
                If Not objStreamWriter Is Nothing Then
                    objStreamWriter.Close()
                    objStreamWriter.Dispose()
                End If
                objStreamWriter = Nothing
            End Try

        End Sub

        ''' <summary>
        ''' Writes buffer into the log file.
        ''' </summary>
        ''' <param name="buffer"> The buffer.  </param>
        ''' <param name="offset"> The start index within the buffer . </param>
        ''' <param name="count"> The number of bytes to write into the log. </param>
        ''' <param name="level">
        ''' The severity level of the message. The message will be written if the 
        ''' severity level is equal to or greater than the provider's logging level.
        ''' </param>
        Friend Shared Sub WriteMessage(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer, ByVal level As LogLevel)
            ' Bytes are decoded as UTF-8. Offset and count must lie within buffer, or GetString
            ' throws before any logging happens.
            WriteMessage(level, New System.Text.UTF8Encoding().GetString(buffer, offset, count))
        End Sub
    End Class


End Namespace
