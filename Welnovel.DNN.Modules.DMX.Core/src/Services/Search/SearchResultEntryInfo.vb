' Turns one search hit into a full entry with search data, filled from a single data reader row.
' The base entry columns come first, then the search id, rank, extract, hit count and folder
' title, then an extension object read from the same row. Token lookups check the search fields
' first, then the base entry, then the extension, so a template sees one set of property names for
' the result.
Imports System.Globalization
Imports System.Xml.Serialization
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Tokens

Namespace Services.Search
    Public Class SearchResultEntryInfo
        Inherits EntryInfo

#Region " Public Properties "

        Public Property SearchId As String = ""
        Public Property Rank As Double = 0
        Public Property Extract As String = ""
        Public Property Hits As Integer = 0

        Public Property Extension As New ExtensionInfo

        Public Property FolderTitle As String = ""

        ''' <summary>
        ''' The row needs every column that the base Fill, this method and Extension.Fill read,
        ''' because all three read the same reader.
        ''' </summary>
        Public Overrides Sub Fill(ByVal dr As System.Data.IDataReader)
            MyBase.Fill(dr)
            ' Null.SetNull maps a DBNull column to DotNetNuke's null value for the property's
            ' type, which it gets from the current value, so the Convert calls never receive
            ' DBNull.
            SearchId = Convert.ToString(Null.SetNull(dr("SearchId"), SearchId))
            Rank = Convert.ToDouble(Null.SetNull(dr("Rank"), Rank))
            Extract = Convert.ToString(Null.SetNull(dr("Extract"), Extract))
            Hits = Convert.ToInt32(Null.SetNull(dr("Hits"), Hits))
            FolderTitle = Convert.ToString(Null.SetNull(dr("FolderTitle"), FolderTitle))
            Extension.Fill(dr)
        End Sub

        Public Overrides Function GetProperty(ByVal strPropertyName As String, ByVal strFormat As String, ByVal formatProvider As CultureInfo, ByVal AccessingUser As DotNetNuke.Entities.Users.UserInfo, ByVal AccessLevel As DotNetNuke.Services.Tokens.Scope, ByRef PropertyNotFound As Boolean) As String

            ' OutputFormat defaults to "D" and is used only for Hits. Rank falls back to "G"
            ' instead, because "D" is valid only for integral types. For example, Hits 42 with no
            ' format gives "42".
            Dim OutputFormat As String = String.Empty
            If strFormat = String.Empty Then
                OutputFormat = "D"
            Else
                OutputFormat = strFormat
            End If

            strPropertyName = strPropertyName.ToLower 'Normalize strPropertyName to lowercase for faster lookups
            Select Case strPropertyName
                Case "searchid" : Return PropertyAccess.FormatString(SearchId, strFormat)
                Case "rank" : Return Rank.ToString(If(strFormat = String.Empty, "G", strFormat), formatProvider)
                Case "extract" : Return PropertyAccess.FormatString(Extract, strFormat)
                Case "hits" : Return Hits.ToString(OutputFormat, formatProvider)
                Case "foldertitle" : Return PropertyAccess.FormatString(FolderTitle, strFormat)
                Case Else
                    ' Unmatched names go to the base entry first. The extension is asked only when
                    ' the base sets PropertyNotFound, so a base property hides an extension
                    ' property of the same name, and the extension's PropertyNotFound becomes the
                    ' caller's result.
                    Dim PropertyValue As String = MyBase.GetProperty(strPropertyName, strFormat, formatProvider, AccessingUser, AccessLevel, PropertyNotFound)
                    If PropertyNotFound Then
                        PropertyValue = Extension.GetProperty(strPropertyName, strFormat, formatProvider, AccessingUser, AccessLevel, PropertyNotFound)
                    End If
                    Return PropertyValue
            End Select
        End Function

#End Region

    End Class
End Namespace
