' Appends text lines to a single named file and rolls it over once it grows past MaxSize. Log
' drops a message whose level is above LogLevel; with the defaults (LogLevel 0, message level 1)
' nothing is written until LogLevel is raised. GetFile creates or rotates the file before each
' write. The per-instance mutex serialises setters, rotation and appends within this process.
' Every IO failure is swallowed, so a message may be silently lost.
Imports System
Imports System.IO
Imports System.Threading

Namespace Welnovel.DNN.Modules.DMX.WebDAV
	Class LogFile

#Region " Member Variables "
		Private _fileName As String = Nothing
		Private _logLevel As Integer = 0
		Private _mutex As Mutex = New Mutex
		''' <summary>
		''' Size limit in bytes (1,048,576); the file is rotated once its length exceeds this.
		''' </summary>
		Private _maxSize As Integer = 1024 * 1024 '1 Meg
#End Region

#Region " Public Properties "
		Public Property FileName() As String
			Get
				Return _fileName
			End Get
			Set
				Mutex.WaitOne()
					_fileName = Value
				Mutex.ReleaseMutex()
			End Set
		End Property
		Public Property LogLevel() As Integer
			Get
				Return _logLevel
			End Get
			Set
				Mutex.WaitOne()
					_logLevel = Value
				Mutex.ReleaseMutex()
			End Set
		End Property
		Public Property MaxSize() As Integer
			Get
				Return _maxSize
			End Get
			Set
				Mutex.WaitOne()
					_maxSize = Value
				Mutex.ReleaseMutex()
			End Set
		End Property

#End Region

#Region " Public Methods "
		Public Sub Log(ByVal msg As String, Optional ByVal level As Integer = 1)
			If level > LogLevel Then Exit Sub
			Dim file As FileInfo = GetFile()
			' A missing FileName or any failure opening or rotating the file skips the message.
			If file Is Nothing Then Exit Sub
			Mutex.WaitOne()
			Dim writer As StreamWriter = Nothing
			Try
				' Makes up to three attempts, pausing 100 ms after each failed open or write, and
				' stops after the first line that succeeds.
				For retries = 0 To 2
					Try
						writer = file.AppendText
						writer.WriteLine(msg)
						Exit For
					Catch ex As Exception
						Thread.Sleep(100)
					End Try
				Next
			Catch
			Finally
				If writer IsNot Nothing Then
					writer.Close()
				End If
				Mutex.ReleaseMutex()
			End Try
		End Sub
#End Region

#Region " Private Methods "

		''' <summary>
		''' Created with the instance. An unnamed Mutex orders writers only within this process.
		''' </summary>
		Private ReadOnly Property Mutex() As Mutex
			Get
				Return _mutex
			End Get
		End Property

		Private Function GetFile() As FileInfo
			Dim returnValue As FileInfo = Nothing
			If Not String.IsNullOrEmpty(FileName) Then
				Try
					returnValue = New FileInfo(FileName)
					If Not returnValue.Exists Then
						returnValue.Create().Close()
					Else
						' Picks the first free numbered suffix. If "dav.log" is over the limit and
						' "dav.log.1" and "dav.log.2" already exist, the file moves to "dav.log.3"
						' and a new empty "dav.log" is created.
						If returnValue.Length > MaxSize Then
							Mutex.WaitOne()
							Try
							Dim i = 1
							Dim backup As FileInfo
							Do
								backup = New FileInfo(FileName & "." & CStr(i))
								If Not backup.Exists Then Exit Do
								i += 1
							Loop
							returnValue.MoveTo(backup.FullName)
							returnValue = New FileInfo(FileName)
							returnValue.Create().Close()
							Finally
								Mutex.ReleaseMutex()
							End Try
						End If
					End If
				Catch
					' An IO error during creation or rotation yields Nothing, which Log treats as
					' "skip this message".
					returnValue = Nothing
				End Try
			End If
			Return returnValue
		End Function
#End Region

	End Class
End Namespace
