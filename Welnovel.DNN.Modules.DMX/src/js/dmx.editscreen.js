/* DMX: edit screen details (Controls/EditCoreMetaData.ascx). The visibility period is kept
   in two hidden fields ("yyyy-MM-dd HH:mm:ssZ"); this shows them as two date boxes and writes the chosen
   dates back, an empty box meaning "no limit". */
window.addEventListener('load', function () {
    var boxes = document.querySelectorAll('.dmxVisibilityDate[data-start-id]');
    for (var i = 0; i < boxes.length; i++) {
        var box = boxes[i];
        [['data-start-id', 'data-start-title'], ['data-end-id', 'data-end-title']].forEach(function (pair) {
            var hidden = document.getElementById(box.getAttribute(pair[0]));
            if (!hidden) { return; }
            var label = document.createElement('label'), input = document.createElement('input');
            input.type = 'date';
            var year = parseInt(hidden.value.substring(0, 4), 10);
            input.value = year > 1900 && year < 9000 ? hidden.value.substring(0, 10) : '';
            input.addEventListener('change', function () { hidden.value = input.value ? input.value + ' 00:00:00' : ''; });
            if (!input.value) { hidden.value = ''; }
            label.appendChild(document.createTextNode(box.getAttribute(pair[1]) + ' '));
            label.appendChild(input);
            box.appendChild(label);
        });
    }
});
