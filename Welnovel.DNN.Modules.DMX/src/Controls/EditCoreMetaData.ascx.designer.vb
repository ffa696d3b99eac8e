Namespace Controls

    Partial Public Class EditCoreMetaData

        '''<summary>
        '''trEntryType control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents trEntryType As Global.System.Web.UI.HtmlControls.HtmlTableRow

        '''<summary>
        '''plEntryType control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plEntryType As Global.System.Web.UI.UserControl

        '''<summary>
        '''ddEntryType control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents ddEntryType As Global.System.Web.UI.WebControls.DropDownList

        '''<summary>
        '''trUploadedFiles control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents trUploadedFiles As Global.System.Web.UI.HtmlControls.HtmlTableRow

        '''<summary>
        '''plUploadedFiles control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plUploadedFiles As Global.System.Web.UI.UserControl

        '''<summary>
        '''plhUploadedFiles control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plhUploadedFiles As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''trUnzip control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents trUnzip As Global.System.Web.UI.HtmlControls.HtmlTableRow

        '''<summary>
        '''plUnzip control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plUnzip As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkUnzip control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkUnzip As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''chkUseNameAsFolder control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkUseNameAsFolder As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''lblUseNameAsFolder control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblUseNameAsFolder As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''trDescription control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents trDescription As Global.System.Web.UI.HtmlControls.HtmlTableRow

        '''<summary>
        '''plDescription control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plDescription As Global.System.Web.UI.UserControl

        '''<summary>
        '''steTitle control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents steTitle As Global.Welnovel.DNN.Modules.DMX.UI.WebControls.ShortTextEdit

        '''<summary>
        '''lblDescriptionReq control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblDescriptionReq As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''plAuthor control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plAuthor As Global.System.Web.UI.UserControl

        '''<summary>
        '''txtAuthor control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtAuthor As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''plKeywords control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plKeywords As Global.System.Web.UI.UserControl

        '''<summary>
        '''txtKeywords control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtKeywords As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''trVersionsToKeep control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents trVersionsToKeep As Global.System.Web.UI.HtmlControls.HtmlTableRow

        '''<summary>
        '''plVersionsToKeep control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plVersionsToKeep As Global.System.Web.UI.UserControl

        '''<summary>
        '''txtVersionsToKeep control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents txtVersionsToKeep As Global.System.Web.UI.WebControls.TextBox

        '''<summary>
        '''plVisibilityDates control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plVisibilityDates As Global.System.Web.UI.UserControl

        '''<summary>
        '''hidPublishFrom control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents hidPublishFrom As Global.System.Web.UI.WebControls.HiddenField

        '''<summary>
        '''hidPublishTo control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents hidPublishTo As Global.System.Web.UI.WebControls.HiddenField

        '''<summary>
        '''divVisibilityDate control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents divVisibilityDate As Global.System.Web.UI.HtmlControls.HtmlGenericControl

        '''<summary>
        '''plRemarks control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plRemarks As Global.System.Web.UI.UserControl

        '''<summary>
        '''lteRemarks control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lteRemarks As Global.Welnovel.DNN.Modules.DMX.Controls.LongTextEdit

        '''<summary>
        '''trThumbnail control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents trThumbnail As Global.System.Web.UI.HtmlControls.HtmlTableRow

        '''<summary>
        '''plThumbnail control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plThumbnail As Global.System.Web.UI.UserControl

        '''<summary>
        '''chkUseThumbnail control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents chkUseThumbnail As Global.System.Web.UI.WebControls.CheckBox

        '''<summary>
        '''lblUseThumbnail control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents lblUseThumbnail As Global.System.Web.UI.WebControls.Label

        '''<summary>
        '''plhThumbnail control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents plhThumbnail As Global.System.Web.UI.WebControls.PlaceHolder

        '''<summary>
        '''uplThumbnail control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents uplThumbnail As Global.System.Web.UI.WebControls.FileUpload

        '''<summary>
        '''cmdRegenerateThumbnail control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents cmdRegenerateThumbnail As Global.System.Web.UI.WebControls.Button
    End Class
End Namespace
