/* DMX: the two-panel view (tree and list). hidStuff starts with the panel sizes
   "treeWidth|treeHeight|listWidth|listHeight"; the heights are applied to the tree and the list.
   Everything else is in js/dmx.ajaxui.js. */
dmxViewHooks.init = function (stuff) {
    var tree = dmxObj(dmxView.tree), grid = dmxObj(dmxView.grid);
    if (tree && tree.element && /^\d+$/.test(stuff[1])) { tree.element.style.height = stuff[1] + 'px'; }
    if (grid && grid.element && /^\d+$/.test(stuff[3])) { grid.element.style.maxHeight = stuff[3] + 'px'; grid.element.style.overflow = 'auto'; }
};
