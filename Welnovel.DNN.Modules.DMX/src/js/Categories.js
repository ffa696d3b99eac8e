/* DMX: editing the category tree (Admin/Categories.ascx). Each node's value holds its names
   per language as {"category": {"CategoryId": "12", "en_US": "Name", …}}; the tree goes back to the server
   on Update, which adds, renames, moves and deletes categories to match it. */
var dmxCatCount = 0;

function dmxCatTree() { return window[dmxCatTreeId]; }
function dmxCatLanguage() { return document.getElementById(dmxCatLanguagesId).value; }

function dmxCatRead(value) {
    var cat = { id: '0', names: {} }, re = /"([^"]*)"\s*:\s*"([^"]*)"/g, m;
    while ((m = re.exec(value || '')) !== null) {
        if (m[1] === 'CategoryId') { cat.id = m[2]; } else { cat.names[m[1]] = m[2]; }
    }
    return cat;
}

function dmxCatWrite(cat) {
    var parts = ['"CategoryId": "' + cat.id + '"'];
    for (var lang in cat.names) { parts.push('"' + lang + '": "' + String(cat.names[lang]).replace(/"/g, "'") + '"'); }
    return '{"category": {' + parts.join(', ') + '}}';
}

function dmxCatEach(nodes, fn) {
    for (var i = 0; i < nodes.length; i++) { fn(nodes[i]); dmxCatEach(nodes[i].get_nodes(), fn); }
}

/* Shows every name in the chosen language; a name not yet translated keeps the text shown. */
function localeChanged() {
    var lang = dmxCatLanguage();
    dmxCatEach(dmxCatTree().get_nodes(), function (node) {
        var name = dmxCatRead(node.get_value()).names[lang];
        if (name) { node.set_text(name); }
    });
}

function dmxCatAdd(asChild) {
    var tree = dmxCatTree(), selected = tree.get_selectedNode(), parent = null;
    if (selected) { parent = asChild ? selected : selected.get_parentNode(); }
    var cat = dmxCatRead(dmxCatNewNode), lang = dmxCatLanguage();
    cat.id = '0';
    var text = cat.names[lang] || 'New category';
    cat.names[lang] = text;
    dmxCatCount += 1;
    var node = tree.addNode(parent, { id: 'catnew' + dmxCatCount, text: text, value: dmxCatWrite(cat), imageUrl: 'category.png', expanded: true });
    if (parent) { parent.expand(); }
    node.select();
}

function dmxCatRename() {
    var node = dmxCatTree().get_selectedNode();
    if (!node) { return; }
    var text = window.prompt('', node.get_text());
    if (!text) { return; }
    var cat = dmxCatRead(node.get_value());
    cat.names[dmxCatLanguage()] = text;
    node.set_value(dmxCatWrite(cat));
    node.set_text(text);
}

function dmxCatDelete() {
    var node = dmxCatTree().get_selectedNode();
    if (node) { node.remove(); }
}

function dmxCatMove(step) {
    var node = dmxCatTree().get_selectedNode();
    if (!node) { return; }
    var index = node.get_index() + step;
    if (index >= 0) { node.moveTo(node.get_parentNode(), index); }
}

function dmxCatOutdent() {
    var node = dmxCatTree().get_selectedNode(), parent = node ? node.get_parentNode() : null;
    if (parent) { node.moveTo(parent.get_parentNode(), parent.get_index() + 1); }
}
