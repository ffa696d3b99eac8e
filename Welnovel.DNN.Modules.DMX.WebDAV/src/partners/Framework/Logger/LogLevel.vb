' Severity levels ordered from All at 0 up to Off at 6.
Namespace partners.Framework.Logger
	Public Enum LogLevel As Integer
		All = 0
		Debug = 1
		Info = 2
		Warn = 3
		[Error] = 4
		Fatal = 5
		Off = 6
	End Enum
End Namespace
