Imports System.Xml

Namespace Services.Localization

    ''' <summary>
    ''' The texts of one field per locale, e.g. "de-DE" → "Bericht". In XML the texts travel as one
    ''' escaped document (Localizations/Localization elements with a Locale attribute), so the
    ''' element holding them has text content only.
    ''' </summary>
    <Serializable()>
    Public Class LocalizedText
        Inherits Dictionary(Of String, String)

        Public Sub New()
        End Sub

        ''' <summary>Reads the rows of a localizations reader: column Locale and the given text column.</summary>
        Public Sub New(ByVal dr As IDataReader, ByVal fieldName As String)
            Using dr
                While dr.Read
                    Dim locale As String = Convert.ToString(dr("Locale"))
                    Me(locale) = If(IsDBNull(dr(fieldName)), "", Convert.ToString(dr(fieldName)))
                End While
            End Using
        End Sub

        Protected Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Function ToXml() As String
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.CreateElement("Localizations")
            doc.AppendChild(root)
            For Each locale As String In Keys
                Dim node As XmlElement = doc.CreateElement("Localization")
                node.SetAttribute("Locale", locale)
                node.InnerText = Me(locale)
                root.AppendChild(node)
            Next
            Return doc.OuterXml
        End Function

        Public Sub WriteXml(ByVal writer As XmlWriter)
            writer.WriteString(ToXml())
        End Sub

        ''' <summary>Reads the text content at the reader's position, as written by WriteXml.</summary>
        Public Sub ReadXml(ByVal reader As XmlReader)
            Dim content As String = reader.ReadContentAsString()
            If String.IsNullOrEmpty(content) Then Exit Sub
            Dim doc As New XmlDocument
            doc.LoadXml(content)
            ReadXml(doc.DocumentElement)
        End Sub

        ''' <summary>Takes either the Localizations element itself or an element holding it as text.</summary>
        Public Sub ReadXml(ByVal node As XmlNode)
            If node Is Nothing Then Exit Sub
            If node.SelectNodes("Localization").Count = 0 AndAlso node.InnerText.TrimStart.StartsWith("<") Then
                Dim doc As New XmlDocument
                doc.LoadXml(node.InnerText)
                node = doc.DocumentElement
            End If
            For Each localization As XmlNode In node.SelectNodes("Localization")
                Me(localization.Attributes("Locale").Value) = localization.InnerText
            Next
        End Sub

        ''' <summary>
        ''' JSON members ", ""en_US"": ""text""" for the default language text and then every
        ''' locale held, with "_" in the locale names; to be appended to an open JSON object.
        ''' </summary>
        Public Function ToJSONArray(ByVal defaultLanguage As String, ByVal defaultText As String) As String
            Dim sb As New Text.StringBuilder
            sb.AppendFormat(", ""{0}"": ""{1}""", defaultLanguage.Replace("-", "_"), JsonEscape(defaultText))
            For Each locale As String In Keys
                If locale <> defaultLanguage Then sb.AppendFormat(", ""{0}"": ""{1}""", locale.Replace("-", "_"), JsonEscape(Me(locale)))
            Next
            Return sb.ToString
        End Function

        Private Shared Function JsonEscape(ByVal value As String) As String
            Return System.Web.HttpUtility.JavaScriptStringEncode(If(value, ""))
        End Function

    End Class

End Namespace
