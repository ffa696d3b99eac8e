/* DMX: the default upload control (Providers/UploadProviders/JsUploadProvider/Upload.ascx).
   Files chosen or dropped go one by one to the module's Web API (API/BlueImp/UploadFile) with the jQuery
   File Upload plugin, all under one upload id; the id travels with the page's next postback (field
   "uploadid"), where the control turns the uploaded files into the new entries. Each request names the
   entry (a new version) or the folder (new entries) the upload is for, which the API checks. When every file is up,
   the edit screen's Next button is clicked. */
jQuery(function ($) {
    $('.dmxJsUpload').each(function () {
        var box = $(this), moduleId = box.data('moduleid'), next = box.data('nextbutton'), res = {};
        try { res = JSON.parse(box.attr('data-resources') || '{}'); } catch (e) { }
        function text(key, fallback) { return res[key + '.Text'] || fallback; }
        var sf = $.ServicesFramework ? $.ServicesFramework(moduleId) : null;
        var root = sf ? sf.getServiceRoot('Welnovel/DMX') : '/DesktopModules/Welnovel/DMX/API/';
        var uploadId = 'upl' + new Date().getTime() + Math.floor(Math.random() * 1000000);
        var pending = 0, list = box.find('.dmxUploadList'), zone = box.find('.dmxDropZone');
        box.find('.dmxUploadId').val(uploadId);
        zone.prepend($('<p class="Normal"/>').text(text('ChooseFiles', 'Choose files or drop them here')));
        zone.on('dragover', function () { zone.addClass('dmxDragOver'); }).on('dragleave drop', function () { zone.removeClass('dmxDragOver'); });
        function headers(xhr) {
            if (sf) { sf.setModuleHeaders(xhr); }
            xhr.setRequestHeader('uploadid', uploadId);
            xhr.setRequestHeader('entryId', box.data('entryid'));
            xhr.setRequestHeader('collectionId', box.data('collectionid'));
        }
        box.find('.dmxFileInput').fileupload({
            url: root + 'BlueImp/UploadFile', dataType: 'json', paramName: 'files[]', dropZone: zone,
            sequentialUploads: true, beforeSend: headers,
            add: function (e, data) {
                var name = data.files[0].name;
                data.context = $('<li class="Normal"/>').text(name + ' ').append('<span class="dmxProgress"><span></span></span><span class="dmxState"></span>').appendTo(list);
                pending += 1;
                data.context.find('.dmxState').text(text('Uploading', 'Uploading'));
                data.submit();
            },
            progress: function (e, data) {
                data.context.find('.dmxProgress span').css('width', Math.round(data.loaded * 100 / data.total) + '%');
            },
            done: function (e, data) {
                var name = data.files[0].name, status = $.grep(data.result || [], function (s) { return s.name === name; })[0];
                if (status && status.error) {
                    data.context.addClass('NormalRed').find('.dmxState').text(status.error);
                } else {
                    data.context.find('.dmxState').text(text('Uploaded', 'Uploaded') + ' ');
                    $('<a href="#" class="CommandButton"/>').text(text('Remove', 'Remove')).appendTo(data.context).on('click', function () {
                        $.ajax({ type: 'POST', url: root + 'BlueImp/Delete', contentType: 'application/json', beforeSend: headers,
                                 data: JSON.stringify({ id: uploadId, name: name }) });
                        data.context.remove();
                        return false;
                    });
                }
            },
            fail: function (e, data) {
                data.context.addClass('NormalRed').find('.dmxState').text(text('UploadFailed', 'Upload failed'));
            },
            always: function () {
                pending -= 1;
                if (pending === 0 && next && list.find('li').not('.NormalRed').length > 0) {
                    var button = document.getElementById(next);
                    if (button) { button.click(); }
                }
            }
        });
        if (!box.data('multiple')) { box.find('.dmxFileInput').removeAttr('multiple'); }
    });
});
