' Reads typed values out of loosely typed key/value stores (IDictionary, Hashtable,
' NameValueCollection, Settings.CustomSettings and Dictionary(Of String, String)) through
' extension calls on those stores. The generic Get returns a converted value and lets conversion
' errors reach the caller. The ReadValue overloads write into a ByRef variable instead. All but
' the NameValueCollection Boolean overload leave that variable untouched when the lookup finds no
' entry or the conversion throws. Callers therefore assign the default first and then call
' ReadValue, so one call both supplies the fallback and applies any stored value.
Imports System.Collections.Specialized
Imports System.Runtime.CompilerServices

Namespace Common

Public Module CollectionReadExtensions

#Region "IDictionary"
    ''' <summary>
    ''' Converts the entry with Convert.ChangeType, which parses string input with the current
    ''' thread culture, so text such as "1,5" read as Double depends on that culture; conversion
    ''' exceptions are not caught here, unlike in ReadValue.
    ''' </summary>
    <Extension()>
    Public Function [Get](Of T As IConvertible)(dictionary As IDictionary, name As String) As T
        If dictionary Is Nothing Then Throw New ArgumentNullException("dictionary")
        ' A missing key returns Nothing, which for a value type such as Integer or Boolean arrives
        ' as 0 or False, so an absent key cannot be told apart from a stored zero or False.
        If Not dictionary.Contains(name) Then Return Nothing
        Return CType(Convert.ChangeType(dictionary.Item(name), GetType(T)), T)
    End Function
#End Region

#Region "Hashtable"

    <Extension()> Public Sub ReadValue(ByRef ValueTable As Hashtable, _
         ByVal ValueName As String, _
         ByRef Variable As Integer)

        ' Hashtable returns Nothing both for an absent key and for a key stored with Nothing, so
        ' both skip the assignment; a Nothing ValueName makes this lookup throw
        ' ArgumentNullException, which sits outside the Try and reaches the caller.
        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                ' CInt rounds to the nearest integer with ties to even, so "12.6" gives 13 and
                ' "2.5" gives 2; text such as "abc" throws inside the Try and the variable keeps
                ' what the caller set.
                Variable = CInt(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As Hashtable, _
         ByVal ValueName As String, _
         ByRef Variable As Long)

        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                ' CLng rounds the same way as CInt but over the Int64 range, so "3000000000" fits
                ' here while the Integer overload would throw and keep the old value.
                Variable = CLng(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As Hashtable, _
       ByVal ValueName As String, _
       ByRef Variable As String)

        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                ' CStr turns a stored number, date or Boolean into its text form, so a stored 5
                ' arrives as "5".
                Variable = CStr(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub


    <Extension()> Public Sub ReadValue(ByRef ValueTable As Hashtable, _
       ByVal ValueName As String, _
       ByRef Variable As Boolean)

        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                ' CBool accepts "True" or "False" in any case and numeric strings, where "0" is
                ' False and any other number True; words such as "yes" throw and the variable is
                ' kept.
                Variable = CBool(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As Hashtable, _
     ByVal ValueName As String, _
     ByRef Variable As DateTime)

        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                ' CDate unboxes a stored DateTime as is, but parses a string with the current
                ' culture, so a day/month string can be read either way depending on the thread
                ' culture.
                Variable = CDate(ValueTable(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As Hashtable, _
    ByVal ValueName As String, _
    ByRef Variable As TimeSpan)

        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                ' TimeSpan.Parse reads the d.hh:mm:ss form: "01:30:00" is 90 minutes and a bare
                ' "2" is two days.
                Variable = TimeSpan.Parse(CStr(ValueTable(ValueName)))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As Hashtable, _
     ByVal ValueName As String, _
     ByRef Variable As [Nullable](Of DateTime))

        If ValueTable.Item(ValueName) Is Nothing = False Then
            Try
                ' Assigning the CDate result gives the Nullable a value, while a missing key
                ' leaves a Nothing variable as Nothing, so callers can tell an absent setting from
                ' a set one.
                Variable = CDate(ValueTable(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

#End Region

#Region "NameValueCollection"

    <Extension()> Public Sub ReadValue(ByRef ValueTable As NameValueCollection, _
        ByVal ValueName As String, _
        ByRef Variable As Integer)

        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                Variable = CInt(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As NameValueCollection, _
     ByVal ValueName As String, _
     ByRef Variable As Long)

        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                Variable = CLng(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As NameValueCollection, _
       ByVal ValueName As String, _
       ByRef Variable As String)

        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                ' When a key was added more than once, Item returns all its values joined with
                ' commas, so the variable receives text such as "a,b".
                Variable = ValueTable.Item(ValueName)
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As NameValueCollection, _
       ByVal ValueName As String, _
       ByRef Variable As Boolean)

        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                Variable = CBool(ValueTable.Item(ValueName))
            Catch
                ' Reached only when CBool throws: "on" or "YES" becomes True through ToLower, and
                ' any other unparseable text, such as "maybe", sets False. Unlike the other
                ' overloads, a failed conversion here overwrites the caller's default.
                Select Case ValueTable.Item(ValueName).ToLower
                    Case "on", "yes"
                        Variable = True
                    Case Else
                        Variable = False
                End Select
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As NameValueCollection, _
 ByVal ValueName As String, _
 ByRef Variable As DateTime)

        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                Variable = CDate(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByRef ValueTable As NameValueCollection, _
 ByVal ValueName As String, _
 ByRef Variable As TimeSpan)

        If (ValueTable.Item(ValueName) Is Nothing = False) Then
            Try
                Variable = TimeSpan.Parse(CStr(ValueTable.Item(ValueName)))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

#End Region

#Region "CustomSettings"

    <Extension()> Public Sub ReadValue(ByVal ValueTable As Settings.CustomSettings, _
                         ByVal ValueName As String, _
                         ByRef Variable As Integer)

        ' The entry is fetched twice through Item(ValueName, True), once for the Nothing test and
        ' once for the conversion; this store has Integer, String, Boolean, DateTime and TimeSpan
        ' overloads only.
        If (ValueTable.Item(ValueName, True) Is Nothing = False) Then
            Try
                Variable = CInt(ValueTable.Item(ValueName, True))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub
    <Extension()> Public Sub ReadValue(ByVal ValueTable As Settings.CustomSettings, _
                         ByVal ValueName As String, _
                         ByRef Variable As String)

        If (ValueTable.Item(ValueName, True) Is Nothing = False) Then
            Try
                Variable = CStr(ValueTable.Item(ValueName, True))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByVal ValueTable As Settings.CustomSettings, _
                         ByVal ValueName As String, _
                         ByRef Variable As Boolean)

        If (ValueTable.Item(ValueName, True) Is Nothing = False) Then
            Try
                Variable = CBool(ValueTable.Item(ValueName, True))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByVal ValueTable As Settings.CustomSettings, _
                         ByVal ValueName As String, _
                         ByRef Variable As DateTime)

        If (ValueTable.Item(ValueName, True) Is Nothing = False) Then
            Try
                Variable = CDate(ValueTable.Item(ValueName, True))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub
    <Extension()> Public Sub ReadValue(ByVal ValueTable As Settings.CustomSettings, _
                         ByVal ValueName As String, _
                         ByRef Variable As TimeSpan)

        If (ValueTable.Item(ValueName, True) Is Nothing = False) Then
            Try
                Variable = TimeSpan.Parse(CStr(ValueTable.Item(ValueName, True)))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

#End Region

#Region "Dictionary(Of String, String)"

    <Extension()> Public Sub ReadValue(ByVal ValueTable As Generic.Dictionary(Of String, String), _
                        ByVal ValueName As String, _
                        ByRef Variable As Integer)

        ' ContainsKey replaces the Nothing test, so a key stored with a Nothing value still
        ' reaches the conversion; a Nothing dictionary or Nothing ValueName throws from
        ' ContainsKey, outside the Try.
        If (ValueTable.ContainsKey(ValueName)) Then
            Try
                Variable = CInt(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByVal ValueTable As Generic.Dictionary(Of String, String), _
                         ByVal ValueName As String, _
                         ByRef Variable As String)

        If (ValueTable.ContainsKey(ValueName)) Then
            Try
                ' The stored value is already a String, so a present key always overwrites the
                ' variable, even with Nothing.
                Variable = CStr(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByVal ValueTable As Generic.Dictionary(Of String, String), _
                         ByVal ValueName As String, _
                         ByRef Variable As Boolean)

        If (ValueTable.ContainsKey(ValueName)) Then
            Try
                Variable = CBool(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

    <Extension()> Public Sub ReadValue(ByVal ValueTable As Generic.Dictionary(Of String, String), _
                         ByVal ValueName As String, _
                         ByRef Variable As DateTime)

        If (ValueTable.ContainsKey(ValueName)) Then
            Try
                Variable = CDate(ValueTable.Item(ValueName))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub
    <Extension()> Public Sub ReadValue(ByVal ValueTable As Generic.Dictionary(Of String, String), _
                         ByVal ValueName As String, _
                         ByRef Variable As TimeSpan)

        If (ValueTable.ContainsKey(ValueName)) Then
            Try
                Variable = TimeSpan.Parse(CStr(ValueTable.Item(ValueName)))
            Catch ex As Exception
            End Try
        End If

        Return
    End Sub

#End Region

End Module

End Namespace
