Namespace Services.Localization

    ''' <summary>
    ''' Localizes the column headings of the grids the screens fill in code: a heading "Title" takes
    ''' the text of "Title.Header" in the resource file, as DNN does for data grids; a heading whose
    ''' key is missing keeps its text. Other controls are searched for such grids.
    ''' </summary>
    Public Class Localization

        Public Shared Sub LocalizeControl(ByVal ctl As Control, ByVal resourceFile As String)
            If TypeOf ctl Is ComponentArt.Web.UI.Grid Then
                For Each column As ComponentArt.Web.UI.GridColumn In ctl.Controls.OfType(Of ComponentArt.Web.UI.GridColumn)()
                    column.HeadingText = HeaderText(column.HeadingText, resourceFile)
                Next
            ElseIf TypeOf ctl Is GridView Then
                For Each column As DataControlField In CType(ctl, GridView).Columns
                    column.HeaderText = HeaderText(column.HeaderText, resourceFile)
                Next
            Else
                For Each child As Control In ctl.Controls
                    LocalizeControl(child, resourceFile)
                Next
            End If
        End Sub

        Private Shared Function HeaderText(ByVal text As String, ByVal resourceFile As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            Dim localized As String = DotNetNuke.Services.Localization.Localization.GetString(text & ".Header", resourceFile)
            Return If(String.IsNullOrEmpty(localized), text, localized)
        End Function

    End Class

End Namespace
