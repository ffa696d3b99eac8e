''' <summary>
''' Supplies one constant usable unqualified anywhere in this assembly.
''' </summary>
Module Globals
	''' <summary>
	''' Includes the leading dot, so it appends directly to a name.
	''' </summary>
	Public Const glbExtension As String = ".resources"
End Module
