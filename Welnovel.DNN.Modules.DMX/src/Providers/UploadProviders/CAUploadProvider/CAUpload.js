/* DMX: ComponentArt upload screen (Providers/UploadProviders/CAUploadProvider/Upload.ascx).
   The chosen files go up with the page's postback, where the control stores them; Upload presses the
   edit screen's Next button (or submits the form when there is none). */
function dmxCAUploadStart(nextButtonId) {
    var button = nextButtonId ? document.getElementById(nextButtonId) : null;
    if (button) { button.click(); } else if (document.forms.length > 0) { document.forms[0].submit(); }
}
