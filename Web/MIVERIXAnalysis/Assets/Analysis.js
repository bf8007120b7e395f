// The analysis viewers' shared client code (Olap/Default.aspx, Dashboard/Dashboard.aspx, Presentation/Presentation.aspx):
// the page's XML island, the calls to HTTP_Interfaces.aspx, tables of cell sets and row sets, print and export through
// the export page, saving the report, and the criteria builder of a cube.
var Analysis = (function () {
  var A = {};
  A.all = function (n, path) {
    var r = (n.ownerDocument || n).evaluate(path, n, null, XPathResult.ORDERED_NODE_SNAPSHOT_TYPE, null), a = [];
    for (var i = 0; i < r.snapshotLength; i++) a.push(r.snapshotItem(i));
    return a;
  };
  A.one = (n, path) => A.all(n, path)[0] || null;
  A.child = (n, name) => A.one(n, name) || n.appendChild(n.ownerDocument.createElement(name));
  A.attr = (n, name) => (n && n.getAttribute(name)) || '';
  A.xml = n => typeof n == 'string' ? n : new XMLSerializer().serializeToString(n);
  A.parse = s => new DOMParser().parseFromString(s.trim(), 'text/xml');
  A.esc = v => String(v).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/"/g, '&quot;');
  A.tag = (name, attrs, inner) => '<' + name + Object.keys(attrs).map(k => ' ' + k + '="' + A.esc(attrs[k]) + '"').join('') + '>' + (inner || '') + '</' + name + '>';
  A.el = function (tag, props, ...kids) { var e = Object.assign(document.createElement(tag), props); e.append(...kids); return e; };
  A.select = options => A.el('select', {}, ...options.map(o => A.el('option', { value: o[0], textContent: o[1] })));
  A.button = (text, onclick) => A.bar.appendChild(A.el('button', { textContent: text, onclick: onclick }));
  A.fail = e => alert(e.message);
  document.head.append(A.el('style', { textContent: '.grid{border-collapse:collapse;margin:4px 0}.grid th,.grid td{border:1px solid #aaa;padding:2px 6px}'
    + '.grid td{text-align:right}.bar{margin-bottom:6px}button.on{font-weight:bold}fieldset{display:inline-block;vertical-align:top}' }));

  // The page's XML island (a script element of type text/xml, taken whole): its document, its report (*/Data/*), its
  // report id and mode; the page gets a toolbar and a main part.
  A.load = function (id) {
    A.root = A.parse(document.getElementById(id).textContent).documentElement;
    A.data = A.one(A.root, 'Data/*');
    A.rid = A.attr(A.root, 'RID');
    A.rmd = A.attr(A.root, 'RMD');
    var loading = document.getElementById('Loading');
    if (loading) loading.remove();
    A.bar = document.body.appendChild(A.el('div', { className: 'bar' }));
    A.main = document.body.appendChild(A.el('div'));
  };
  A.L = (key, def) => A.attr(A.one(A.root, 'Fixed/Language'), key) || def || key;

  // An action of HTTP_Interfaces.aspx, the body posted as XML; its answer's root element (null when empty), an Error
  // answer thrown.
  A.post = function (action, body) {
    return fetch('../../HTTP_Interfaces.aspx?Action=' + action, body == null ? {} : { method: 'POST', headers: { 'Content-Type': 'text/xml' }, body: A.xml(body) })
      .then(r => r.text()).then(function (text) {
        if (!text.trim()) return null;
        var doc = A.parse(text);
        if (doc.getElementsByTagName('parsererror').length) throw new Error(text);
        if (doc.documentElement.nodeName == 'Error') throw new Error(A.attr(doc.documentElement, 'Description'));
        return doc.documentElement;
      });
  };

  // A cell set (ExecCriteria): a column per last member of the xAxis, a row per yAxis member with cells, the captions
  // of nested members joined; onCell(rowMember, columnMember) when a cell is clicked.
  A.cellset = function (cs, onCell) {
    var path = m => A.all(m, 'ancestor-or-self::Member').map(p => A.attr(p, 'Name')).join(' / ');
    var cols = A.all(cs, 'xAxis//Member[not(Set)]'), t = A.el('table', { className: 'grid' });
    t.insertRow().append(A.el('th'), ...cols.map(c => A.el('th', { textContent: path(c) })));
    A.all(cs, 'yAxis//Member[Cell]').forEach(function (r) {
      t.insertRow().append(A.el('th', { textContent: path(r) }), ...A.all(r, 'Cell').map((c, i) =>
        A.el('td', { textContent: A.attr(c, 'FV') == 'NaN' ? '' : A.attr(c, 'FV'), onclick: onCell && (() => onCell(r, cols[i])) })));
    });
    return t;
  };

  // A row set (<Table><Columns/><Rows/></Table> of ExecSQL and DrillThrough): its columns, or the given report columns
  // (FieldName, Name).
  A.rows = function (table, columns) {
    var cols = columns && columns.length ? columns.map(c => [A.attr(c, 'FieldName'), A.attr(c, 'Name')])
      : A.all(table, 'Columns/Column').map(c => [A.attr(c, 'Id'), A.attr(c, 'Name')]);
    var t = A.el('table', { className: 'grid' });
    t.insertRow().append(...cols.map(c => A.el('th', { textContent: c[1] })));
    A.all(table, 'Rows/Row').forEach(r => t.insertRow().append(...cols.map(c => A.el('td', { textContent: A.attr(r, c[0]) }))));
    return t;
  };

  // Print and export: the document goes to the cache (ChacheData), the export page makes the file of it by its key.
  A.export = (doc, query) => A.post('ChacheData', doc)
    .then(k => window.open('../Export/Print_Analisys_Export.aspx?' + query + '&Key=' + A.attr(k, 'Key')), A.fail);
  A.exportButtons = (action, modes, doc) => modes.forEach(m =>
    A.button(m == 'Pdf' ? A.L('Print') : A.L('Export') + ' ' + m, () => A.export(doc(), 'Action=' + action + '&Mode=' + m)));

  // The admins' Save: a saved report in place (SaveReport), a new one as a new public or private report (the report
  // entity's save, GGAction SaveReport), then opened by its id.
  A.saveButton = function (report) {
    var kind = A.rid == '0' && A.bar.appendChild(A.select([['PublicReport', A.L('PublicReport')], ['PrivateReport', A.L('PrivateReport')]]));
    A.button(A.L('Save'), function () {
      var r = report().cloneNode(true), name;
      r.removeAttribute('RMD');
      r.removeAttribute('ReportName');
      if (!kind) return A.post('SaveReport&mode=' + A.rmd + '&UID=' + A.rid, r).then(() => alert(A.L('SavedSuccessfully')), A.fail);
      if ((name = prompt(A.L('Name'))))
        A.post('GGAction&UID=SaveReport|' + kind.value + '|Single|0', '<Action>' + A.tag(kind.value, { Status: 4, Name: name }, A.xml(r)) + '</Action>')
          .then(m => location.search = '?UID=' + A.attr(m, 'Id') + '&mode=' + (kind.value == 'PublicReport' ? 'public' : 'private'), A.fail);
    });
  };

  // The executable criteria (ExecCriteria, DrillThrough, the export's xmlCriteria) of a report's criteria
  // (<Criteria CubeName><xAxis|yAxis|Slicers><Dimension UniqueName Name><Selection><Member/>): per axis its dimensions'
  // selections as nested (cross joined) sets, or the given axes; each slicer dimension a slicer.
  A.xmdxl = function (c, ds, name, axes) {
    var members = d => A.all(d, 'Selection/Member').map(m => A.tag('Member', { UniqueName: A.attr(m, 'UniqueName') })).join('');
    var nest = dims => dims.length ? '<Set>' + members(dims[0]) + nest(dims.slice(1)) + '</Set>' : '';
    var axis = a => '<' + a + '>' + nest(A.all(c, a + '/Dimension[Selection/Member]')) + '</' + a + '>';
    return A.tag(name, { DataSource: ds, Cube: A.attr(c, 'CubeName') }, (axes || axis('xAxis') + axis('yAxis')) + '<Slicers>'
      + A.all(c, 'Slicers/Dimension[Selection/Member]').map(d => A.tag('Slicer', { Dimension: A.attr(d, 'UniqueName'), Name: A.attr(d, 'Name') }, members(d))).join('')
      + '</Slicers>');
  };

  // Check boxes of the members of one of a cube's hierarchies (chosen, or the only one given), a member's children
  // loaded when it is opened (GetMemberChildren); value() is the report's Dimension of the checked members, or ''.
  A.picker = function (title, ds, cube, hierarchies) {
    var box = A.el('fieldset', {}, A.el('legend', { textContent: title })), tree = A.el('div');
    var sel = hierarchies.length > 1 && box.appendChild(A.select([['', '']].concat(hierarchies.map(h => [A.attr(h, 'UniqueName'), A.attr(h, 'UniqueName')]))));
    var hier = () => sel ? hierarchies.find(h => A.attr(h, 'UniqueName') == sel.value) : hierarchies[0];
    function add(parent, m) {
      var check = A.el('input', { type: 'checkbox', value: A.attr(m, 'UniqueName'), title: A.attr(m, 'Name') }), kids = A.el('div', { style: 'margin-left:1.5em' });
      var open = A.el('span', { textContent: A.attr(m, 'Leaf') == '1' ? '' : '+ ' });
      if (A.attr(m, 'Leaf') != '1') open.onclick = function () {
        open.onclick = null;
        A.post('GetMemberChildren', A.tag('C', { DataSource: ds, Cube: cube, UID: check.value })).then(p => A.all(p, 'Member').forEach(c => add(kids, c)), A.fail);
      };
      parent.append(A.el('div', {}, open, A.el('label', {}, check, A.attr(m, 'Name')), kids));
    }
    var fill = () => { tree.textContent = ''; if (hier()) A.all(hier(), 'Members/Member').forEach(m => add(tree, m)); };
    if (sel) sel.onchange = fill;
    fill();
    box.append(tree);
    box.value = function () {
      var h = hier(), checked = [...tree.querySelectorAll('input:checked')];
      return h && checked.length ? A.tag('Dimension', { UniqueName: A.attr(h, 'UniqueName'), Name: A.attr(h, 'Name') },
        '<Selection>' + checked.map(c => A.tag('Member', { UniqueName: c.value, Name: c.title })).join('') + '</Selection>') : '';
    };
    return box;
  };

  // The criteria builder: an OLAP data source of the page's list, its cube (GetDSCubes), the members of a hierarchy for
  // the rows and for the columns, the measures (on the columns) and a slicer (GetCubeDef); done(dataSource, cube, axes)
  // gets the report's xAxis, yAxis and Slicers.
  A.builder = function (parent, done, ds, cube) {
    var sources = A.select([['', '']].concat(A.all(A.root, 'Legend/DataSources/DataSource[@Provider="102"]').map(d => [A.attr(d, 'Id'), A.attr(d, 'Name')])));
    var cubes = A.select([]), pickers = A.el('div');
    parent.append(A.el('div', {}, A.L('DataSource') + ' ', sources, ' ' + A.L('Cubes') + ' ', cubes), pickers);
    sources.onchange = () => A.post('GetDSCubes&UID=' + sources.value).then(function (c) {
      cubes.replaceChildren(...A.all(c, 'Cube').map(k => A.el('option', { value: A.attr(k, 'Name'), textContent: A.attr(k, 'Caption') })));
      cubes.value = cube || cubes.value;
      cubes.onchange();
    }, A.fail);
    cubes.onchange = () => A.post('GetCubeDef', A.tag('C', { DataSource: sources.value, Cube: cubes.value })).then(function (def) {
      var hs = A.all(def, 'Dimension/Hierarchy[@UniqueName!="[Measures]"]'), p = (t, h) => A.picker(t, sources.value, cubes.value, h);
      var rows = p(A.L('Rows'), hs), cols = p(A.L('Columns'), hs), measures = p(A.L('Measures'), A.all(def, 'Dimension/Hierarchy[@UniqueName="[Measures]"]')), slicer = p(A.L('Filter'), hs);
      pickers.replaceChildren(rows, cols, measures, slicer, A.el('button', { textContent: A.L('OK'), onclick: () => done(sources.value, cubes.value,
        '<xAxis>' + cols.value() + measures.value() + '</xAxis><yAxis>' + rows.value() + '</yAxis><Slicers>' + slicer.value() + '</Slicers>') }));
    }, A.fail);
    if (ds) { sources.value = ds; sources.onchange(); }
  };
  return A;
})();
