/* Stand-in for the ComponentArt.Web.UI client script (commercial, not to be had): the client objects of the
   stand-in controls. Each control's markup ends with CA.init(type, clientId, options). */
(function () {
  if (window.CA) return;
  var CA = window.CA = { objects: {}, seq: {} };

  function each(list, fn) { for (var i = 0; i < (list ? list.length : 0); i++) fn(list[i], i); }
  function closest(el, cls, stop) {
    for (; el && el !== stop && el.nodeType === 1; el = el.parentNode) if (el.classList.contains(cls)) return el;
    return null;
  }
  function kids(el, cls) { var r = []; each(el ? el.children : null, function (c) { if (c.classList.contains(cls)) r.push(c); }); return r; }
  function kid(el, tag) { var r = null; each(el ? el.children : null, function (c) { if (!r && c.tagName === tag) r = c; }); return r; }
  function esc(s) { var d = document.createElement('div'); d.textContent = s == null ? '' : String(s); return d.innerHTML; }
  function pad(n) { return (n < 10 ? '0' : '') + n; }

  var css = '.ca-tree ul{list-style:none;margin:0;padding-left:16px}.ca-tree>ul{padding-left:0}' +
    '.ca-collapsed>ul{display:none}.ca-row{cursor:pointer;white-space:nowrap}.ca-toggle{display:inline-block;width:12px}' +
    '.ca-collapsed>.ca-row>.ca-toggle:before{content:"+"}.ca-expanded>.ca-row>.ca-toggle:before{content:"-"}' +
    '.ca-selected>.ca-row>.ca-text,.ca-grid tr.ca-selected{background:#cde}.ca-disabled>.ca-row{cursor:default}' +
    '.ca-grid table{border-collapse:collapse;width:100%}.ca-grid tbody tr{cursor:pointer}' +
    '.ca-menu ul{list-style:none;margin:0;padding:0}.ca-menu li{position:relative}.ca-menu-h>ul>li{display:inline-block}' +
    '.ca-menu a{display:block;padding:2px 8px;white-space:nowrap;text-decoration:none}' +
    '.ca-menu li ul{display:none;position:absolute;z-index:1000;background:#fff;border:1px solid #ccc;min-width:150px;top:0;left:100%}' +
    '.ca-menu-h>ul>li>ul{top:100%;left:0}.ca-menu li:hover>ul,.ca-menu li.ca-open>ul{display:block}' +
    '.ca-menu-context{background:#fff;border:1px solid #ccc}.ca-menu .ca-disabled>a{color:#999;cursor:default}' +
    '.ca-popup{position:absolute;z-index:1002;background:#fff}' +
    '.ca-tab{display:inline-block;padding:3px 10px;cursor:pointer}.ca-tab.ca-selected{font-weight:bold;border-bottom:2px solid #369}' +
    '.ca-dialog{position:fixed;left:50%;top:50%;transform:translate(-50%,-50%);z-index:1001;background:#fff;border:1px solid #888;overflow:auto}' +
    '.ca-dialog-mask{position:fixed;left:0;top:0;right:0;bottom:0;z-index:1000;background:rgba(0,0,0,.3)}' +
    '.ca-combobox{position:relative;display:inline-block}.ca-combobox-text{width:100%;box-sizing:border-box;cursor:pointer}' +
    '.ca-combobox-dropdown{border:1px solid #ccc;max-height:300px;overflow:auto}' +
    '.ca-splitter-layout{display:flex}.ca-splitter-pane{overflow:auto;box-sizing:border-box}';
  var style = document.createElement('style');
  style.appendChild(document.createTextNode(css));
  (document.head || document.documentElement).appendChild(style);

  /* Calls the handler the markup named for the event (ClientEvents-OnX); false when it returns false. */
  CA.fire = function (o, ev, args) {
    var h = o.events[ev];
    return !(h && typeof window[h] === 'function' && window[h](o, args || {}) === false);
  };
  CA.find = function (name) {
    if (CA.objects[name]) return CA.objects[name];
    for (var k in CA.objects) if (CA.objects[k].sid === name) return CA.objects[k];
    return null;
  };
  CA.init = function (type, id, opts) {
    var o = new CA[type]();
    o.id = id; o.sid = opts.sid; o.events = opts.events || {}; o.element = document.getElementById(id);
    if (o.setup) o.setup(opts);
    CA.objects[id] = window[id] = o;
    return o;
  };
  /* Runs the scripts of markup inserted with innerHTML, in order. */
  CA.runScripts = function (el) {
    each(el.querySelectorAll('script'), function (s) {
      var n = document.createElement('script');
      n.text = s.text;
      s.parentNode.replaceChild(n, s);
    });
  };
  CA.get = function (url, done) {
    var x = new XMLHttpRequest();
    x.open('GET', url, true);
    x.onreadystatechange = function () { if (x.readyState === 4 && x.status >= 200 && x.status < 300) done(x.responseText); };
    x.send();
  };

  /* Popups (context menus, drop-downs, popup calendars) close on a click outside them and their opener. */
  CA.openPopup = function (el, opener) { el._opener = opener || null; el.style.display = 'block'; el.classList.add('ca-popup-open'); };
  CA.closePopup = function (el) { el.style.display = 'none'; el.classList.remove('ca-popup-open'); };
  document.addEventListener('mousedown', function (e) {
    each(document.querySelectorAll('.ca-popup-open'), function (p) {
      if (!p.contains(e.target) && !(p._opener && p._opener.contains(e.target))) CA.closePopup(p);
    });
  });

  /* ---- CallBack ---- */
  CA.CallBack = function () {};
  CA.CallBack.prototype = {
    setup: function (o) { this.url = o.url; this.loading = o.loading; },
    callback: function () {
      var self = this, ps = arguments.length === 1 && arguments[0] instanceof Array ? arguments[0] : Array.prototype.slice.call(arguments);
      var body = '__CACALLBACK=' + encodeURIComponent(this.id);
      each(ps, function (p) { body += '&__CAPARAM=' + encodeURIComponent(p == null ? '' : String(p)); });
      var seq = CA.seq[this.id] = (CA.seq[this.id] || 0) + 1, el = document.getElementById(this.id);
      if (el && this.loading) el.innerHTML = this.loading;
      var x = new XMLHttpRequest();
      x.open('POST', this.url, true);
      x.setRequestHeader('Content-Type', 'application/x-www-form-urlencoded; charset=UTF-8');
      x.onreadystatechange = function () {
        if (x.readyState !== 4 || seq !== CA.seq[self.id]) return;
        if (x.status >= 200 && x.status < 300) {
          var t = document.getElementById(self.id);
          if (t) { t.innerHTML = x.responseText; CA.runScripts(t); }
          CA.fire(self, 'CallbackComplete', { response: x.responseText });
        }
      };
      x.send(body);
    }
  };

  /* ---- TreeView ---- */
  function TNode(tree, li) { this.tree = tree; this.element = li; this.id = li.getAttribute('data-id'); }
  function row(li) { return kid(li, 'DIV'); }
  function box(li) { var r = row(li).querySelector('input[type=checkbox]'); return r; }
  function setState(li) {
    var ul = kid(li, 'UL'), has = (ul && ul.children.length) || li.getAttribute('data-url');
    var open = li.classList.contains('ca-expanded');
    li.classList.remove('ca-leaf', 'ca-expanded', 'ca-collapsed');
    li.classList.add(!has ? 'ca-leaf' : open ? 'ca-expanded' : 'ca-collapsed');
  }
  TNode.prototype = {
    get_id: function () { return this.id; },
    get_text: function () { return row(this.element).querySelector('.ca-text').textContent; },
    set_text: function (t) { row(this.element).querySelector('.ca-text').textContent = t; this.tree.sync(); },
    get_value: function () { return this.element.getAttribute('data-value'); },
    set_value: function (v) { this.element.setAttribute('data-value', v == null ? '' : v); this.tree.sync(); },
    get_checked: function () { var b = box(this.element); return !!(b && b.checked); },
    set_checked: function (c) { var b = box(this.element); if (b) b.checked = !!c; this.tree.sync(); },
    get_parentNode: function () {
      var p = this.element.parentNode.parentNode;
      return p.classList.contains('ca-node') ? new TNode(this.tree, p) : null;
    },
    get_nodes: function () { var t = this.tree; return kids(kid(this.element, 'UL'), 'ca-node').map(function (li) { return new TNode(t, li); }); },
    get_index: function () { return kids(this.element.parentNode, 'ca-node').indexOf(this.element); },
    expand: function () {
      var li = this.element, t = this.tree, url = li.getAttribute('data-url');
      li.classList.remove('ca-collapsed', 'ca-leaf');
      li.classList.add('ca-expanded');
      if (url && !li.getAttribute('data-loaded')) {
        li.setAttribute('data-loaded', '1');
        CA.get(url, function (html) {
          var tmp = document.createElement('template'), ul = kid(li, 'UL');
          tmp.innerHTML = html;
          var src = tmp.content.querySelector('ul');
          if (!ul) { ul = document.createElement('ul'); li.appendChild(ul); }
          each(src ? src.querySelectorAll('li.ca-selected') : null, function (n) { n.classList.remove('ca-selected'); });
          /* the loaded nodes' images take this tree's ImagesBaseUrl */
          each(src ? src.querySelectorAll('li.ca-node') : null, function (n) { var img = row(n).querySelector('img'); if (img) img.src = t.base + n.getAttribute('data-img'); });
          each(src ? kids(src, 'ca-node') : [], function (n) { ul.appendChild(n); });
          setState(li);
          t.sync();
        });
      }
      setState(li);
      t.sync();
    },
    collapse: function () { var li = this.element; li.classList.remove('ca-expanded'); li.classList.add('ca-collapsed'); setState(li); this.tree.sync(); },
    toggle: function () { if (this.element.classList.contains('ca-expanded')) this.collapse(); else this.expand(); },
    select: function () {
      if (CA.fire(this.tree, 'NodeSelect', { node: this }) === false) return;
      each(this.tree.element.querySelectorAll('li.ca-selected'), function (li) { li.classList.remove('ca-selected'); });
      this.element.classList.add('ca-selected');
      this.tree.sync();
    },
    remove: function () { var ul = this.element.parentNode, p = ul.parentNode; ul.removeChild(this.element); if (p.classList.contains('ca-node')) setState(p); this.tree.sync(); },
    moveTo: function (parent, index) { this.tree.insert(parent, this.element, index); }
  };

  CA.TreeView = function () {};
  CA.TreeView.prototype = {
    setup: function (o) {
      var t = this, el = this.element;
      this.base = o.imagesBaseUrl; this.dnd = o.dragAndDrop; this.data = document.getElementById(this.id + '_data');
      function node(e) { var li = closest(e.target, 'ca-node', el); return li ? new TNode(t, li) : null; }
      el.addEventListener('click', function (e) {
        var n = node(e);
        if (!n) return;
        if (e.target.classList.contains('ca-toggle')) n.toggle();
        else if (e.target.type === 'checkbox') { t.sync(); CA.fire(t, 'NodeCheckChange', { node: n }); }
        else if (!n.element.classList.contains('ca-disabled')) n.select();
      });
      el.addEventListener('dblclick', function (e) { var n = node(e); if (n && e.target.type !== 'checkbox') n.toggle(); });
      el.addEventListener('contextmenu', function (e) { var n = node(e); if (n && CA.fire(t, 'ContextMenu', { node: n, event: e }) === false) e.preventDefault(); });
      el.addEventListener('dragstart', function (e) {
        var n = node(e);
        if (!n) return;
        CA.drag = n;
        e.dataTransfer.setData('text', n.id);
      });
      el.addEventListener('dragover', function (e) { var n = node(e); if (n && n.element.getAttribute('data-drop') === '1') e.preventDefault(); });
      el.addEventListener('drop', function (e) {
        var n = node(e), d = CA.drag;
        if (!n) return;
        e.preventDefault();
        CA.drag = null;
        CA.fire(t, 'NodeDrop', { node: d, target: n, data: e.dataTransfer.getData('text'), event: e });
      });
      this.sync();
    },
    list: function () { return kid(this.element, 'UL'); },
    get_nodes: function () { var t = this; return kids(this.list(), 'ca-node').map(function (li) { return new TNode(t, li); }); },
    findNodeById: function (id) {
      var r = null, t = this;
      each(this.element.querySelectorAll('li.ca-node'), function (li) { if (!r && li.getAttribute('data-id') === String(id)) r = new TNode(t, li); });
      return r;
    },
    get_selectedNode: function () { var li = this.element.querySelector('li.ca-selected'); return li ? new TNode(this, li) : null; },
    selectNodeById: function (id) { var n = this.findNodeById(id); if (n) n.select(); return n; },
    addNode: function (parent, p, index) {
      var li = document.createElement('li'), drag = p.draggingEnabled !== false, drop = p.droppingEnabled !== false;
      li.className = 'ca-node ' + (p.expanded ? 'ca-expanded' : 'ca-collapsed') + (p.cssClass ? ' ' + p.cssClass : '');
      li.setAttribute('data-id', p.id || '');
      li.setAttribute('data-value', p.value || '');
      li.setAttribute('data-img', p.imageUrl || '');
      li.setAttribute('data-row', p.rowCssClass || '');
      li.setAttribute('data-css', p.cssClass || '');
      li.setAttribute('data-drag', drag ? '1' : '0');
      li.setAttribute('data-drop', drop ? '1' : '0');
      if (p.contentCallbackUrl) li.setAttribute('data-url', p.contentCallbackUrl);
      li.innerHTML = '<div class="ca-row ' + esc(p.rowCssClass || '') + '"' + (p.toolTip ? ' title="' + esc(p.toolTip) + '"' : '') +
        (this.dnd && drag ? ' draggable="true"' : '') + '><span class="ca-toggle"></span>' +
        (p.showCheckBox ? '<input type="checkbox" name="checker_p_' + esc(p.id) + '"' + (p.checked ? ' checked' : '') + '>' : '') +
        (p.imageUrl ? '<img src="' + esc(this.base + p.imageUrl) + '" alt="">' : '') + '<span class="ca-text">' + esc(p.text) + '</span></div>';
      this.insert(parent, li, index);
      return new TNode(this, li);
    },
    insert: function (parent, li, index) {
      var old = li.parentNode && li.parentNode.parentNode, host = parent ? parent.element : this.element, ul = kid(host, 'UL');
      if (!ul) { ul = document.createElement('ul'); host.appendChild(ul); }
      var before = kids(ul, 'ca-node')[index == null ? -1 : index];
      ul.insertBefore(li, before || null);
      if (old && old.classList && old.classList.contains('ca-node')) setState(old);
      if (parent) setState(parent.element);
      setState(li);
      this.sync();
    },
    sync: function () {
      function ser(ul) {
        return kids(ul, 'ca-node').map(function (li) {
          var r = row(li), b = box(li);
          return {
            id: li.getAttribute('data-id'), text: r.querySelector('.ca-text').textContent, value: li.getAttribute('data-value'),
            imageUrl: li.getAttribute('data-img'), rowCssClass: li.getAttribute('data-row'), cssClass: li.getAttribute('data-css'),
            toolTip: r.getAttribute('title') || '', contentCallbackUrl: li.getAttribute('data-url') || '',
            showCheckBox: !!b, checked: !!(b && b.checked), expanded: li.classList.contains('ca-expanded'),
            enabled: !li.classList.contains('ca-disabled'), draggingEnabled: li.getAttribute('data-drag') === '1',
            droppingEnabled: li.getAttribute('data-drop') === '1', nodes: ser(kid(li, 'UL'))
          };
        });
      }
      var sel = this.get_selectedNode();
      if (this.data) this.data.value = JSON.stringify({ selected: sel ? sel.id : null, nodes: ser(this.list()) });
    }
  };

  /* ---- Grid ---- */
  CA.Grid = function () {};
  CA.Grid.prototype = {
    setup: function (o) {
      var g = this, el = this.element, body = el.querySelector('tbody'), search = el.querySelector('.ca-grid-search');
      this.multi = o.multi;
      this.items = [];
      each(body ? body.rows : null, function (tr, i) {
        var data = o.rows[i] || {};
        g.items.push({ index: i, key: o.keyField ? data[o.keyField] : String(i), data: data, element: tr,
          selected: tr.classList.contains('ca-selected'), get: function (f) { return this.data[f]; } });
      });
      function item(e) { var tr = e.target; while (tr && tr.parentNode !== body) tr = tr.parentNode; return tr ? g.items[tr.sectionRowIndex] : null; }
      if (!body) return;
      body.addEventListener('click', function (e) {
        var it = item(e);
        if (!it) return;
        g.select(it, g.multi && (e.ctrlKey || e.metaKey));
        CA.fire(g, 'ItemSelect', { item: it, event: e });
      });
      body.addEventListener('dblclick', function (e) { var it = item(e); if (it) CA.fire(g, 'ItemDoubleClick', { item: it, event: e }); });
      body.addEventListener('contextmenu', function (e) {
        var it = item(e);
        if (!it) return;
        if (CA.fire(g, 'ContextMenu', { item: it, event: e }) === false) e.preventDefault();
      });
      body.addEventListener('dragstart', function (e) {
        var it = item(e);
        if (!it) return;
        if (!it.selected) g.select(it, false);
        CA.drag = null;
        e.dataTransfer.setData('text', g.getSelectedKeys().join(','));
      });
      if (search) search.addEventListener('input', function () { g.filter(search.value); });
    },
    get_items: function () { return this.items; },
    getSelectedItems: function () { return this.items.filter(function (i) { return i.selected; }); },
    getSelectedKeys: function () { return this.getSelectedItems().map(function (i) { return i.key; }); },
    select: function (it, add) {
      if (typeof it === 'number') it = this.items[it];
      if (!add) this.unSelectAll();
      it.selected = !(add && it.selected);
      it.element.classList.toggle('ca-selected', it.selected);
    },
    unSelectAll: function () { each(this.items, function (i) { i.selected = false; i.element.classList.remove('ca-selected'); }); },
    filter: function (text) {
      text = (text || '').toLowerCase();
      each(this.items, function (i) { i.element.style.display = !text || i.element.textContent.toLowerCase().indexOf(text) >= 0 ? '' : 'none'; });
    }
  };

  /* ---- Menu ---- */
  function mitem(li) { return { id: li.getAttribute('data-id'), value: li.getAttribute('data-value'), text: li.querySelector('span').textContent, element: li }; }
  CA.Menu = function () {};
  CA.Menu.prototype = {
    setup: function (o) {
      var m = this, el = this.element;
      this.context = o.contextMenu;
      el.addEventListener('click', function (e) {
        var li = closest(e.target, 'ca-item', el);
        if (!li) return;
        var a = kid(li, 'A'), cmd = li.getAttribute('data-cmd'), sub = kid(li, 'UL');
        if (li.classList.contains('ca-disabled')) { e.preventDefault(); return; }
        if (sub && !cmd) { li.classList.toggle('ca-open'); return; }
        if (CA.fire(m, 'ItemSelect', { item: mitem(li), event: e }) === false) { e.preventDefault(); return; }
        if (m.context) m.hide();
        if (cmd) { e.preventDefault(); (new Function(cmd)).call(a); }
      });
    },
    showContextMenu: function (x, y) { var el = this.element; el.style.position = 'fixed'; el.style.left = x + 'px'; el.style.top = y + 'px'; CA.openPopup(el); },
    hide: function () { CA.closePopup(this.element); }
  };

  /* ---- Dialog ---- */
  CA.Dialog = function () {};
  CA.Dialog.prototype = {
    setup: function (o) {
      var d = this, el = this.element;
      this.mask = document.getElementById(this.id + '_mask');
      this.contentElement = el.querySelector('.ca-dialog-content');
      if (o.allowResize) el.addEventListener('mouseup', function () {
        if (d.w !== el.offsetWidth || d.h !== el.offsetHeight) {
          d.w = el.offsetWidth; d.h = el.offsetHeight;
          CA.fire(d, 'ResizeComplete', { width: d.w, height: d.h });
        }
      });
    },
    show: function () {
      if (this.mask) this.mask.style.display = 'block';
      this.element.style.display = 'block';
      this.w = this.element.offsetWidth; this.h = this.element.offsetHeight;
    },
    close: function () {
      if (this.mask) this.mask.style.display = 'none';
      this.element.style.display = 'none';
    }
  };

  /* ---- TabStrip / MultiPage ---- */
  function tab(a) { return { id: a.getAttribute('data-id'), value: a.getAttribute('data-value'), text: a.textContent, index: +a.getAttribute('data-index'), element: a }; }
  CA.TabStrip = function () {};
  CA.TabStrip.prototype = {
    setup: function (o) {
      var s = this;
      this.multiPage = o.multiPage;
      this.field = document.getElementById(this.id + '_SelectedNode');
      this.element.addEventListener('click', function (e) { var a = closest(e.target, 'ca-tab', s.element); if (a) s.selectTab(a); });
    },
    tabs: function () { return kids(this.element, 'ca-tab'); },
    selectTab: function (a) {
      each(this.tabs(), function (t) { t.classList.toggle('ca-selected', t === a); });
      this.field.value = 'p_' + a.getAttribute('data-id');
      var mp = this.multiPage && CA.objects[this.multiPage];
      if (mp) { if (a.getAttribute('data-pv')) mp.setPageById(a.getAttribute('data-pv')); else mp.setPageIndex(+a.getAttribute('data-index')); }
    },
    get_selectedTab: function () { var a = this.element.querySelector('.ca-tab.ca-selected'); return a ? tab(a) : null; }
  };
  CA.MultiPage = function () {};
  CA.MultiPage.prototype = {
    setup: function () { this.field = document.getElementById(this.id + '_SelectedIndex'); },
    pages: function () { return kids(this.element, 'ca-pageview'); },
    setPageIndex: function (i) {
      each(this.pages(), function (p, n) { p.style.display = n === i ? '' : 'none'; });
      this.field.value = i;
    },
    setPageById: function (id) {
      var s = this;
      each(this.pages(), function (p, n) { if (p.getAttribute('data-sid') === id || p.id === id) s.setPageIndex(n); });
    }
  };

  /* ---- Calendar ---- */
  CA.Calendar = function () {};
  CA.Calendar.prototype = {
    setup: function (o) {
      var c = this;
      this.popup = o.popup;
      this.expander = o.expander;
      this.input = this.element.querySelector('input[type=date]');
      this.field = document.getElementById(this.id + '_selecteddates');
      this.PopUpObjectShowing = false;
      this.input.addEventListener('change', function () {
        c.store();
        CA.fire(c, 'SelectionChanged');
        if (c.popup) c.Hide();
      });
      var other = o.associated && CA.objects[o.associated];
      if (other) { this.AssociatedCalendar = other; other.AssociatedPicker = this; }
      for (var k in CA.objects) if (CA.objects[k].associatedId === this.id) { CA.objects[k].AssociatedCalendar = this; this.AssociatedPicker = CA.objects[k]; }
      this.associatedId = o.associated;
    },
    store: function () {
      var d = this.GetSelectedDate();
      this.field.value = d ? d.getFullYear() + '.' + (d.getMonth() + 1) + '.' + d.getDate() + '.0.0.0' : '';
    },
    GetSelectedDate: function () {
      var m = /^(\d+)-(\d+)-(\d+)$/.exec(this.input.value);
      return m ? new Date(+m[1], m[2] - 1, +m[3]) : null;
    },
    SetSelectedDate: function (d) {
      this.input.value = d ? d.getFullYear() + '-' + pad(d.getMonth() + 1) + '-' + pad(d.getDate()) : '';
      this.store();
    },
    ClearSelectedDate: function () { this.SetSelectedDate(null); },
    Show: function (align) {
      if (!this.popup) return;
      align = align || (this.expander && document.getElementById(this.expander));
      if (align) {
        var r = align.getBoundingClientRect();
        this.element.style.position = 'fixed';
        this.element.style.left = r.left + 'px';
        this.element.style.top = r.bottom + 'px';
      }
      CA.openPopup(this.element, align);
      this.PopUpObjectShowing = true;
    },
    Hide: function () { CA.closePopup(this.element); this.PopUpObjectShowing = false; }
  };

  /* ---- ComboBox ---- */
  CA.ComboBox = function () {};
  CA.ComboBox.prototype = {
    setup: function () {
      var c = this;
      this.textElement = this.element.querySelector('.ca-combobox-text');
      this.dropDownElement = this.element.querySelector('.ca-combobox-dropdown');
      this.textElement.addEventListener('click', function () { if (c.dropDownElement.style.display === 'none') c.expand(); else c.collapse(); });
    },
    expand: function () { CA.openPopup(this.dropDownElement, this.textElement); },
    collapse: function () { CA.closePopup(this.dropDownElement); },
    get_text: function () { return this.textElement.value; },
    set_text: function (t) { this.textElement.value = t; }
  };

  /* ---- Upload ---- */
  CA.Upload = function () {};
  CA.Upload.prototype = {
    setup: function (o) {
      var input = this.element.querySelector('input[type=file]'), names = this.element.querySelector('.ca-upload-names');
      input.addEventListener('change', function () {
        var list = [];
        each(input.files, function (f, i) { if (i < o.max) list.push(f.name); });
        names.textContent = list.join(', ');
      });
    }
  };
})();
