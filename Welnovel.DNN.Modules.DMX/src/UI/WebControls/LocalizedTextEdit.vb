Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Services.Localization

Namespace UI.WebControls

    ''' <summary>
    ''' Edits a text in the default language and its translations into the portal's other
    ''' languages: one field for DefaultText and one per further locale, named after the control's
    ''' UniqueID ("$" and the locale for a translation). On a postback the posted fields are taken
    ''' over with the other controls' posted data, before any Load, unless ManualUpdate is set;
    ''' Update takes them over at any time.
    ''' </summary>
    Public MustInherit Class LocalizedTextEdit
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public Property DefaultText As String
            Get
                Return CStr(If(ViewState("DefaultText"), ""))
            End Get
            Set(value As String)
                ViewState("DefaultText") = value
            End Set
        End Property

        Public Property LocalizedTexts As LocalizedText
            Get
                If ViewState("LocalizedTexts") Is Nothing Then ViewState("LocalizedTexts") = New LocalizedText()
                Return CType(ViewState("LocalizedTexts"), LocalizedText)
            End Get
            Set(value As LocalizedText)
                ViewState("LocalizedTexts") = value
            End Set
        End Property

        ''' <summary>The translations as posted (taken over first when the form holds them).</summary>
        Public ReadOnly Property GetLocalizedTexts As LocalizedText
            Get
                Update()
                Return LocalizedTexts
            End Get
        End Property

        ''' <summary>The language DefaultText is in; the portal's default language unless set.</summary>
        Public Property DefaultLanguage As String
            Get
                Dim value As String = CStr(ViewState("DefaultLanguage"))
                If String.IsNullOrEmpty(value) Then value = DotNetNuke.Entities.Portals.PortalSettings.Current.DefaultLanguage
                Return value
            End Get
            Set(value As String)
                ViewState("DefaultLanguage") = value
            End Set
        End Property

        Public Property ManualUpdate As Boolean

        ''' <summary>Takes over the posted texts; does nothing when the form does not hold this control.</summary>
        Public Sub Update()
            If Page Is Nothing OrElse Page.Request.Form(UniqueID) Is Nothing Then Exit Sub
            DefaultText = Page.Request.Form(UniqueID)
            Dim texts As New LocalizedText()
            For Each locale As String In OtherLocales()
                Dim posted As String = Page.Request.Form(UniqueID & "$" & locale)
                If posted IsNot Nothing Then texts(locale) = posted
            Next
            LocalizedTexts = texts
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            If Not ManualUpdate Then Update()
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        ''' <summary>The portal's languages other than DefaultLanguage.</summary>
        Protected Function OtherLocales() As List(Of String)
            Dim portalId As Integer = DotNetNuke.Entities.Portals.PortalSettings.Current.PortalId
            Return LocaleController.Instance.GetLocales(portalId).Keys.Where(Function(l) Not String.Equals(l, DefaultLanguage, StringComparison.OrdinalIgnoreCase)).ToList()
        End Function

        ''' <summary>Writes the field for one language: name and value given.</summary>
        Protected MustOverride Sub RenderField(writer As HtmlTextWriter, name As String, value As String)

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            RenderField(writer, UniqueID, DefaultText)
            For Each locale As String In OtherLocales()
                writer.Write("<div class=""dmxLocalizedText""><span class=""Normal"">")
                writer.WriteEncodedText(locale)
                writer.Write("</span> ")
                RenderField(writer, UniqueID & "$" & locale, If(LocalizedTexts.ContainsKey(locale), LocalizedTexts(locale), ""))
                writer.Write("</div>")
            Next
        End Sub

    End Class

    ''' <summary>A one-line text with its translations.</summary>
    Public Class ShortTextEdit
        Inherits LocalizedTextEdit

        Protected Overrides Sub RenderField(writer As HtmlTextWriter, name As String, value As String)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "text")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, name)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, value)
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "NormalTextBox")
            writer.AddStyleAttribute(HtmlTextWriterStyle.Width, "300px")
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()
        End Sub

    End Class

End Namespace

Namespace Controls

    ''' <summary>
    ''' A multi-line text with its translations, each field Height high. With ShowRichTextBox the
    ''' text is HTML, edited in the host's HTML editor, which here is a text area as well.
    ''' </summary>
    Public Class LongTextEdit
        Inherits UI.WebControls.LocalizedTextEdit

        Public Property ShowRichTextBox As Boolean

        Protected Overrides Sub RenderField(writer As HtmlTextWriter, name As String, value As String)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, name)
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "NormalTextBox")
            writer.AddStyleAttribute(HtmlTextWriterStyle.Width, "100%")
            If Not Height.IsEmpty Then writer.AddStyleAttribute(HtmlTextWriterStyle.Height, Height.ToString)
            writer.RenderBeginTag(HtmlTextWriterTag.Textarea)
            writer.WriteEncodedText(value)
            writer.RenderEndTag()
        End Sub

        ''' <summary>The height goes to each field, not to the surrounding block.</summary>
        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            Dim h As Unit = Height
            Height = Unit.Empty
            MyBase.AddAttributesToRender(writer)
            Height = h
        End Sub

    End Class

End Namespace
