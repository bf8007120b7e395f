// The dashboard viewer (Dashboard.aspx): each item shows the data of its dashboard data source, a set (its SQL, ExecSQL)
// as a table of its columns, a matrix (its criteria, ExecCriteria) as a cell set, or the data the page brought
// (DataCache); with the dashboard's filters: its parameters, edited here, go into the SQL, its selections of a cube's
// dimensions into the criteria. Print and export through the export page.
var Dashboard = {};
addEventListener('DOMContentLoaded', function () {
  var A = Analysis, items = A.el('div'), results = {};
  A.load('DashboardData');
  var d = A.data, params = A.all(d, 'Filters/Filter[@FilterType="Parameters"]/Parameters/Parameter');
  var value = p => p.hasAttribute('Value') ? A.attr(p, 'Value') : A.attr(p, 'DefaultValue');
  params.forEach(p => A.main.append(A.el('label', {}, A.attr(p, 'Name') + ' ', A.el('input', { value: value(p), onchange: e => p.setAttribute('Value', e.target.value) }), ' ')));
  A.all(d, 'Filters/Filter[@FilterType="Analisys"]//Dimension[Selection/Member]').forEach(f => A.main.append(A.el('div', {
    textContent: A.attr(f, 'Name') + ': ' + A.all(f, 'Selection/Member').map(m => A.attr(m, 'Name') || A.attr(m, 'UniqueName')).join(', ') })));
  A.main.append(items);

  // the criteria with the filters' selections of its cube's dimensions: on an axis in place of its selection, else a slicer
  function filtered(c, ds) {
    c = c.cloneNode(true);
    A.all(d, 'Filters/Filter[@FilterType="Analisys"]/Cubes[@DataSource="' + ds + '"]/Cube[@Name="' + A.attr(c, 'CubeName') + '"]/Dimension[Selection/Member]').forEach(function (f) {
      var dim = A.one(c, '*/Dimension[@UniqueName="' + A.attr(f, 'UniqueName') + '"]') || A.child(c, 'Slicers').appendChild(f.cloneNode(false));
      A.all(dim, 'Selection').forEach(s => s.remove());
      dim.appendChild(A.one(f, 'Selection').cloneNode(true));
    });
    return c;
  }
  function fetchData(s) {
    var cached = A.one(d, 'DataCache/DashData[@Id="' + A.attr(s, 'Id') + '"]'), ds = A.attr(s, 'DataSourceId'), q = A.one(s, 'Query');
    if (cached) return A.attr(cached, 'Error') == '1' ? Promise.reject(new Error(A.attr(cached, 'ErrorDescription'))) : Promise.resolve(cached.firstElementChild);
    if (A.attr(s, 'DataSourceType') == 'Olap') return A.post('ExecCriteria', A.xmdxl(filtered(A.one(s, 'Criteria'), ds), ds, 'Criteria'));
    if (q.hasAttribute('KEY')) return A.post('ExecSQL', A.tag('Q', { DataSource: ds, KEY: A.attr(q, 'KEY'), R: A.attr(q, 'R'), D: A.attr(q, 'D') },
      '<Parameters>' + params.map(p => A.tag('P', { U: A.attr(p, 'UniqueId'), V: value(p) })).join('') + '</Parameters>'));
    return A.post('ExecSQL', A.tag('Q', { DataSource: ds, Source: params.reduce((sql, p) => sql.split('<%=' + A.attr(p, 'UniqueId') + '%>').join(value(p)), q.textContent) }));
  }
  Dashboard.show = function () {
    var data = {};
    results = {};
    items.textContent = '';
    A.all(d, 'DashboardItems/*').forEach(function (it) {
      var id = A.attr(it, 'DataSourceId'), out = A.el('div', { textContent: A.L('LoadingData') });
      items.append(A.el('div', {}, A.el('h3', { textContent: A.attr(it, 'Name') }), out));
      data[id] = data[id] || fetchData(A.one(d, 'DashboardDataSources/*[@Id="' + id + '"]'));
      data[id].then(r => out.replaceChildren((results[id] = r, A.attr(it, 'Type') == 'Matrix' ? A.cellset(r) : A.rows(r, A.all(it, 'Columns/*[not(@Hidden="1")]')))),
        e => out.textContent = e.message);
    });
  };
  A.button(A.L('Refresh'), Dashboard.show);
  A.exportButtons('Dashboard', ['Pdf', 'PowerPoint'], function () {
    var p = d.cloneNode(true);
    A.all(p, 'DataCache').forEach(n => n.remove());
    p.setAttribute('ReportName', A.attr(A.root, 'Title'));
    p.insertAdjacentHTML('beforeend', '<DataCache>' + Object.keys(results).map(id => A.tag('DashData', { Id: id }, A.xml(results[id]))).join('') + '</DataCache>');
    return p;
  });
  Dashboard.show();
});
