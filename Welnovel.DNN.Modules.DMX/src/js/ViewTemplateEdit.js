/* DMX: editing view template files (Admin/ViewTemplateEdit.ascx). ContentCallBack loads a
   file of the template into the text box, SaveCallBack writes it back; both take (template, file). */
var dmxTemplateChanged = false;

function dmxTemplateName() { return document.getElementById(dmxTemplateSelect).value; }
function dmxTemplateFileName() { return document.getElementById(dmxTemplateFile).value; }

function templateChanged(value) { dmxTemplateChanged = true; }

function saveTemplate() {
    var content = document.getElementById(dmxTemplateContent);
    if (!content) { return; }
    window[dmxTemplateSaveCallBack].callback(dmxTemplateName(), dmxTemplateFileName(), content.value);
    dmxTemplateChanged = false;
}

function checkSave() {
    if (dmxTemplateChanged && window.confirm(dmxTemplateSaveQuestion)) { saveTemplate(); }
}

/* Called with the newly chosen file; the file shown until now is still in the text box. */
function changeTemplate(file) {
    if (dmxTemplateChanged && window.confirm(dmxTemplateSaveQuestion)) {
        window[dmxTemplateSaveCallBack].callback(dmxTemplateName(), dmxTemplateShown, document.getElementById(dmxTemplateContent).value);
    }
    dmxTemplateChanged = false;
    dmxTemplateShown = file;
    window[dmxTemplateContentCallBack].callback(dmxTemplateName(), file);
}

var dmxTemplateShown = null;
window.addEventListener('load', function () {
    var files = document.getElementById(dmxTemplateFile);
    if (files) { dmxTemplateShown = files.value; }
});
