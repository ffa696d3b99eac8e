/* DMX: client side of the tree/grid views (Views/AjaxTwoPanel.ascx, Views/AjaxThreePanel.ascx).
   The markup calls dmxAjaxView({...}) with the client ids of its controls; the menus (Resources/DefaultMenus)
   call dmxMenu('command') and dmxAdmin('ControlKey'); the ComponentArt client events name the dmx* handlers
   below. Server side: the view's callbacks (tree, grid, menus, CommandCallBack, ViewCallBack). */
var dmxView = null;
var dmxViewHooks = {};
var cbresult = null;

function dmxObj(id) { return window[id] || (window.CA ? CA.find(id) : null); }
function dmxText(key, fallback) { return (dmxView && dmxView.res && dmxView.res[key + '.Text']) || fallback; }
function dmxId(nodeId) { return String(nodeId).replace(/^ent/, ''); }
function dmxIsTrue(v) { return /^(true|1)$/i.test(String(v)); }

function dmxAjaxView(cfg) {
    dmxView = cfg;
    var stuff = dmxStuff();
    cfg.node = stuff[6] || ('ent' + cfg.rootId);
    cfg.selection = stuff[7] ? ['ent' + stuff[7]] : [];
    var tree = dmxObj(cfg.tree), selected = tree && tree.get_selectedNode ? tree.get_selectedNode() : null;
    if (selected) { cfg.node = selected.get_id(); }
    if (dmxViewHooks.init) { dmxViewHooks.init(stuff); }
    cfg.res = {};
    var url = cfg.downloadUrl.replace(/Entries\/Download.*$/, 'Resources/Get');
    var xhr = new XMLHttpRequest();
    xhr.open('GET', url);
    xhr.onload = function () { if (xhr.status === 200) { try { cfg.res = JSON.parse(xhr.responseText); if (typeof cfg.res === 'string') { cfg.res = JSON.parse(cfg.res); } } catch (e) { } } };
    xhr.send();
}

/* hidStuff holds "sizes|…|node|entry": field 6 is the node to reopen after a postback. */
function dmxStuff(node, entry) {
    var box = document.getElementById(dmxView.stuff), parts = (box && box.value ? box.value : '||||||').split('|');
    while (parts.length < 8) { parts.push(''); }
    if (node !== undefined) { parts[6] = node; parts[7] = entry || ''; if (box) { box.value = parts.join('|'); } }
    return parts;
}

function dmxTargets() {
    if (dmxView.selection.length > 0) { return dmxView.selection; }
    return /^ent\d+$/.test(dmxView.node) ? [dmxView.node] : [];
}

function dmxGo(query) {
    var url = dmxView.baseUrl;
    window.location.href = url + (url.indexOf('?') < 0 ? '?' : '&') + query;
}

function dmxAdminUrl(key, query) {
    var url = dmxView.editUrl.replace('DMXKEY', key);
    return query ? url + (url.indexOf('?') < 0 ? '?' : '&') + query : url;
}

function dmxAdmin(key) { window.location.href = dmxAdminUrl(key); }

function dmxDownload(entryId) {
    window.location.href = dmxView.downloadUrl + '?PortalId=' + dmxView.portalId + '&TabId=' + dmxView.tabId + '&EntryId=' + dmxId(entryId);
}

function dmxRefreshMenu() {
    var cb = dmxObj(dmxView.menuCallBack);
    if (cb) { cb.callback(dmxView.node, dmxView.selection.join(',')); }
}

function dmxLoadGrid(node) {
    var cb = dmxObj(dmxView.gridCallBack);
    if (cb) { cb.callback(node); }
    if (dmxViewHooks.nodeSelected) { dmxViewHooks.nodeSelected(node); }
}

/* Opens a node: selects it in the tree when it is there, else the server rebuilds the tree around it. */
function dmxOpenNode(node) {
    dmxView.node = node;
    dmxView.selection = [];
    dmxStuff(node, '');
    var tree = dmxObj(dmxView.tree);
    if (tree && tree.findNodeById(node)) {
        tree.selectNodeById(node);
    } else {
        dmxObj(dmxView.treeCallBack).callback(node);
        dmxLoadGrid(node);
        dmxRefreshMenu();
    }
}

function dmxRefresh() {
    dmxView.selection = [];
    dmxObj(dmxView.treeCallBack).callback(dmxView.node);
    dmxLoadGrid(dmxView.node);
    dmxRefreshMenu();
}

function dmxCommand(command) {
    var cb = dmxObj(dmxView.commandCallBack);
    cb.callback.apply(cb, arguments);
}

function dmxMenu(command) {
    var targets = dmxTargets(), first = targets.length > 0 ? targets[0] : null;
    switch (command) {
        case 'new': dmxGo('Command=Core_Edit&CollectionId=' + dmxId(dmxView.node)); break;
        case 'edit': dmxGo('Command=Core_Edit&EntryId=' + dmxId(first)); break;
        case 'newversion': dmxGo('Command=Core_Edit&NewVersion=True&EntryId=' + dmxId(first)); break;
        case 'mail': dmxGo('Command=Core_Mail&CollectionId=' + dmxId(dmxView.node) + '&EntryList=' + targets.join(',')); break;
        case 'subscriptions': dmxGo('Command=Core_SubscriptionMgr&EntryId=' + dmxId(first)); break;
        case 'attributes': window.location.href = dmxAdminUrl('Attributes', 'CollectionId=' + dmxId(first)); break;
        case 'import': window.location.href = dmxAdminUrl('Import', 'CollectionId=' + dmxId(first)); break;
        case 'download': dmxDownload(first); break;
        case 'view': case 'properties': dmxShowEntry(first, command); break;
        case 'search': dmxObj(dmxView.searchDialog).show(); break;
        case 'refresh': dmxRefresh(); break;
        case 'paste': dmxCommand('paste', dmxId(dmxView.node)); break;
        case 'renameentry':
            var title = window.prompt(dmxText('RenamePrompt', 'New title:'), '');
            if (title) { dmxCommand('renameentry', first, title); }
            break;
        case 'delete':
            if (window.confirm(dmxText('ConfirmDelete', 'Move the selected entries to the recycle bin?'))) { dmxCommand('delete', targets.join(',')); }
            break;
        case 'harddelete':
            if (window.confirm(dmxText('ConfirmHardDelete', 'Delete the selected entries for good?'))) { dmxCommand('harddelete', targets.join(',')); }
            break;
        default: dmxCommand(command, targets.join(','));
    }
}

/* ViewCallBack renders a dialog (id dlgView) for the entry: width, height, entry, mode. */
function dmxShowEntry(entryId, mode) {
    var width = Math.min(window.innerWidth || 800, 1024) - 40, height = Math.min(window.innerHeight || 600, 800) - 40;
    dmxObj(dmxView.viewCallBack).callback(String(width), String(height), entryId, mode || 'view');
}

function dmxViewLoaded(sender, args) {
    var dialog = dmxObj('dlgView');
    if (dialog) { dialog.show(); }
}

function dglViewResize(sender, args) {
    var frame = sender.contentElement ? sender.contentElement.querySelector('.dmxDialogFrame') : null;
    if (frame && args) { frame.style.width = (args.width - 40) + 'px'; frame.style.height = (args.height - 80) + 'px'; }
}

function dmxCloseDialog(id) {
    var dialog = dmxObj(id);
    if (dialog) { dialog.close(); }
}

function dmxFeedback(message, isError) {
    var box = document.getElementById(dmxView.feedback);
    if (!box) { window.alert(message); return; }
    box.innerHTML = message;
    box.className = isError ? 'dmxFeedback NormalRed' : 'dmxFeedback Normal';
    dmxObj(dmxView.feedbackDialog).show();
}

/* The server's answer is the script "cbresult = {result: {…}}", run before this event. */
function dmxCommandDone(sender, args) {
    var result = cbresult && cbresult.result ? cbresult.result : null;
    cbresult = null;
    if (!result) { return; }
    if (result.message || dmxIsTrue(result.showpopup) || dmxIsTrue(result.isinerror)) {
        dmxFeedback(result.message || dmxText(dmxIsTrue(result.isinerror) ? 'Error' : 'Done', ''), dmxIsTrue(result.isinerror));
    }
    switch (String(result.command).toLowerCase()) {
        case 'quicksearch': case 'regularsearch': dmxOpenNode('searchresults'); break;
        case 'cuttocb': case 'copytocb': dmxRefreshMenu(); break;
        default: dmxRefresh();
    }
}

function dmxCheckedValue(listId) {
    var input = document.querySelector('#' + listId + ' input:checked');
    return input ? input.value : '';
}

function dmxSearch() {
    var tabs = dmxObj(dmxView.searchTabs), tab = tabs ? tabs.get_selectedTab() : null;
    var node = /^ent\d+$/.test(dmxView.node) ? dmxView.node : 'ent' + dmxView.rootId;
    if (!tab || tab.index === 0) {
        dmxCommand('quicksearch', document.getElementById(dmxView.quickText).value, dmxCheckedValue(dmxView.quickFields), dmxCheckedValue(dmxView.quickScope), node);
    } else {
        var p = ['regularsearch'];
        for (var i = 0; i < dmxView.rows.length; i++) {
            var row = dmxView.rows[i];
            p.push(document.getElementById(row.field).value, document.getElementById(row.selection).value,
                   document.getElementById(row.text).value, document.getElementById(row.exact).checked ? 'true' : 'false');
        }
        p.push(document.getElementById(dmxView.combination).value, document.getElementById(dmxView.allVersions).checked ? 'true' : 'false',
               dmxCheckedValue(dmxView.scope), node);
        dmxCommand.apply(null, p);
    }
    dmxCloseDialog(dmxView.searchDialog);
}

/* ---- tree ---- */
function dmxTreeNodeSelect(sender, args) {
    var node = args.node.get_id();
    dmxView.node = node;
    dmxView.selection = [];
    dmxStuff(node, '');
    dmxLoadGrid(node);
    dmxRefreshMenu();
    return true;
}

function dmxTreeNodeDrop(sender, args) {
    if (!args.target) { return false; }
    var sources = [];
    if (args.node) { sources.push(args.node.get_id()); }
    else if (args.data) { sources = String(args.data).split(',').map(function (k) { return /^\d+$/.test(k) ? 'ent' + k : k; }); }
    if (sources.length === 0) { return false; }
    dmxCommand('move', sources.concat([args.target.get_id()]).join(','));
    return false;
}

function dmxTreeContextMenu(sender, args) {
    var node = args.node, parent = node.get_parentNode();
    dmxShowContextMenu(parent ? parent.get_id() : node.get_id(), [node.get_id()], args.event);
}

/* ---- grid ---- */
function dmxGridItemSelect(sender, args) {
    dmxView.selection = (sender.getSelectedKeys ? sender.getSelectedKeys() : []).map(function (k) { return 'ent' + k; });
    dmxStuff(dmxView.node, dmxView.selection.length === 1 ? dmxId(dmxView.selection[0]) : '');
    dmxRefreshMenu();
    if (dmxViewHooks.itemSelected) { dmxViewHooks.itemSelected(args.item); }
    return true;
}

function dmxGridItemDoubleClick(sender, args) { dmxOpen(args.item.key); }

function dmxGridContextMenu(sender, args) {
    if (!args.item.selected) { sender.select(args.item, false); dmxGridItemSelect(sender, args); }
    dmxShowContextMenu(dmxView.node, dmxView.selection, args.event);
}

/* Title link and double click: folders open in the tree, documents download. */
function dmxOpen(entryId) {
    var grid = dmxObj(dmxView.grid), items = grid ? grid.get_items() : [], item = null;
    for (var i = 0; i < items.length; i++) { if (String(items[i].key) === String(entryId)) { item = items[i]; } }
    var isFolder = item && (dmxIsTrue(item.get('IsCollection')) || /^Collection/.test(item.get('EntryType') || ''));
    if (isFolder) { dmxOpenNode('ent' + entryId); }
    else { dmxDownload(entryId); }
}

/* ---- context menu ---- */
function dmxShowContextMenu(parent, selection, event) {
    if (event && event.preventDefault) { event.preventDefault(); }
    dmxView.contextAt = event ? { x: event.clientX, y: event.clientY } : { x: 100, y: 100 };
    dmxObj(dmxView.contextMenuCallBack).callback(parent, selection.join(','));
}

function dmxContextMenuLoaded(sender, args) {
    var menu = dmxObj(dmxView.contextMenu);
    if (menu && dmxView.contextAt) { menu.showContextMenu(dmxView.contextAt.x, dmxView.contextAt.y); }
}
