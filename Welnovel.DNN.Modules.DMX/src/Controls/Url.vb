Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Controls

    ''' <summary>
    ''' The link of a hyperlink entry: UrlType "U" (an address, Url holds it) or "T" (a page of the
    ''' portal, Url holds its tab id), chosen with two radio buttons; Url is typed in one text box.
    ''' Texts: "UrlTypeU.Text" / "UrlTypeT.Text" in the shared resources.
    ''' </summary>
    Public Class Url
        Inherits CompositeControl

        Private ReadOnly _type As New RadioButtonList With {.RepeatDirection = RepeatDirection.Horizontal, .CssClass = "Normal"}
        Private ReadOnly _text As New TextBox With {.CssClass = "NormalTextBox", .Width = Unit.Pixel(300)}

        Protected Overrides Sub CreateChildControls()
            Const resources As String = "DesktopModules/Welnovel/DMX/App_LocalResources/SharedResources"
            For Each t As String In New String() {"U", "T"}
                Dim text As String = DotNetNuke.Services.Localization.Localization.GetString("UrlType" & t, resources)
                _type.Items.Add(New ListItem(If(text = "", t, text), t))
            Next
            _type.SelectedValue = "U"
            Controls.Add(_type)
            Controls.Add(_text)
        End Sub

        Public ReadOnly Property UrlType As String
            Get
                EnsureChildControls()
                Return _type.SelectedValue
            End Get
        End Property

        Public Property Url As String
            Get
                EnsureChildControls()
                Return _text.Text.Trim
            End Get
            Set(value As String)
                EnsureChildControls()
                _text.Text = value
            End Set
        End Property

    End Class

End Namespace
