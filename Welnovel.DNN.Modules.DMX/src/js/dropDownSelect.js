/* DMX: category drop-down (Controls/CategoryDropDownSelect.ascx). Choosing a category in the
   tree puts its node id ("cat12") into the hidden text box the server reads and its name into the box. */
function dmxDropDownParts(treeId) {
    var prefix = treeId.replace(/tvCategories$/, '');
    return { box: document.getElementById(prefix + 'txtCategoryId'), combo: window[prefix + 'cbSelectCategory'] };
}

function dmxDropDownNodeSelect(sender, args) {
    var node = args.node;
    if (node.get_value() !== 'canselect') { return false; }
    var parts = dmxDropDownParts(sender.id);
    if (parts.box) { parts.box.value = node.get_id(); }
    if (parts.combo) { parts.combo.set_text(node.get_text()); parts.combo.collapse(); }
    return true;
}

window.addEventListener('load', function () {
    for (var name in window) {
        if (/tvCategories$/.test(name) && window[name] && window[name].get_selectedNode) {
            var node = window[name].get_selectedNode(), parts = dmxDropDownParts(name);
            if (node && parts.combo) { parts.combo.set_text(node.get_text()); }
        }
    }
});
