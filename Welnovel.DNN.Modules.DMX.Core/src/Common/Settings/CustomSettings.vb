Imports System.Xml

Namespace Common.Settings

    ''' <summary>
    ''' A settings file of the old XML form: Setting elements under the root, each with a Key and a
    ''' Value child.
    ''' </summary>
    Public Class CustomSettings
        Inherits XmlDocument

        Public Sub New()
            XmlResolver = Nothing
        End Sub

        ''' <summary>Loads the file; a missing file leaves an empty settings root.</summary>
        Public Sub LoadConfiguration(ByVal fileName As String)
            If IO.File.Exists(fileName) Then
                Load(fileName)
            Else
                LoadXml("<Settings />")
            End If
        End Sub

        ''' <summary>The value stored under the key, or Nothing when no Setting carries it.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal key As String, ByVal ignoreCase As Boolean) As String
            Get
                If DocumentElement Is Nothing Then Return Nothing
                Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
                For Each setting As XmlNode In DocumentElement.SelectNodes("Setting")
                    Dim keyNode As XmlNode = setting.SelectSingleNode("Key")
                    If keyNode IsNot Nothing AndAlso String.Equals(keyNode.InnerText, key, comparison) Then
                        Dim valueNode As XmlNode = setting.SelectSingleNode("Value")
                        Return If(valueNode Is Nothing, Nothing, valueNode.InnerText)
                    End If
                Next
                Return Nothing
            End Get
        End Property

    End Class

End Namespace
