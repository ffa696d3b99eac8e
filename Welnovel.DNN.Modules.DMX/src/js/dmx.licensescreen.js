/* DMX: license screen (Admin/License.ascx). Activate posts the account and invoice to the
   module's Web API (API/Activation/Activate), which asks the license server and stores the license it
   returns; the answer is the license, whose status message is shown. */
jQuery(function ($) {
    $('.dmxLicense').each(function () {
        var box = $(this), moduleId = box.data('moduleid');
        var sf = $.ServicesFramework ? $.ServicesFramework(moduleId) : null;
        var root = sf ? sf.getServiceRoot('Welnovel/DMX') : '/DesktopModules/Welnovel/DMX/API/';
        var trial = box.find('.dmxLicenseTrial'), email = box.find('.dmxLicenseEmail'), invoice = box.find('.dmxLicenseInvoice');
        var result = box.find('.dmxLicenseResult');
        function showTrial() {
            var on = trial.is(':checked');
            email.prop('disabled', on);
            invoice.prop('disabled', on);
            if (on) { invoice.val('TRIAL'); }
        }
        trial.prop('checked', box.data('trial') === true || box.data('trial') === 'true').on('change', showTrial);
        showTrial();
        box.find('.dmxLicenseActivate').on('click', function () {
            result.text(box.data('activating'));
            $.ajax({
                type: 'POST', url: root + 'Activation/Activate', contentType: 'application/json', dataType: 'json',
                data: JSON.stringify({ Email: trial.is(':checked') ? '' : email.val(), Invoice: invoice.val() }),
                beforeSend: function (xhr) { if (sf) { sf.setModuleHeaders(xhr); } }
            }).done(function (license) {
                result.text(license && license.StatusMessage ? license.StatusMessage : '');
                if (license && license.Activated) { result.append(' ' + box.data('activated')); window.setTimeout(function () { window.location.reload(); }, 1500); }
            }).fail(function (xhr) {
                result.text(xhr.status + ' ' + (xhr.responseText || xhr.statusText));
            });
        });
    });
});
