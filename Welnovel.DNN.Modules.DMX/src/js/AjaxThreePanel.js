/* DMX: the three-panel view (tree, list, details). hidStuff starts with the panel sizes
   "treeWidth|treeHeight|listWidth|listHeight|detailsWidth|detailsHeight". The details pane follows the
   selection: DetailsCallBack renders Controls/Details.ascx for the node or entry. The rest is in
   js/dmx.ajaxui.js. */
dmxViewHooks.init = function (stuff) {
    var tree = dmxObj(dmxView.tree), grid = dmxObj(dmxView.grid), details = dmxObj(dmxView.detailsCallBack);
    if (tree && tree.element && /^\d+$/.test(stuff[1])) { tree.element.style.height = stuff[1] + 'px'; }
    if (grid && grid.element && /^\d+$/.test(stuff[3])) { grid.element.style.maxHeight = stuff[3] + 'px'; grid.element.style.overflow = 'auto'; }
    if (details && details.element && /^\d+$/.test(stuff[5])) { details.element.style.maxHeight = stuff[5] + 'px'; details.element.style.overflow = 'auto'; }
};
dmxViewHooks.nodeSelected = function (node) {
    var cb = dmxObj(dmxView.detailsCallBack);
    if (cb) { cb.callback(node); }
};
dmxViewHooks.itemSelected = function (item) {
    var cb = dmxObj(dmxView.detailsCallBack);
    if (cb && item) { cb.callback('ent' + item.key); }
};
