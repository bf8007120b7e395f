// The dashboard viewer's admin part (Dashboard.aspx, IA="1"): adds an item, a data source with its SQL (a set, its
// columns those of the query's answer) or a cube's criteria (a matrix), and saves the dashboard without its data.
addEventListener('DOMContentLoaded', function () {
  var A = Analysis, d = A.data, form = A.el('div', { hidden: true }), name = A.el('input'), sql = A.el('textarea', { cols: 80, rows: 3 });
  var sources = A.select(A.all(A.root, 'Legend/DataSources/DataSource[@Provider!="102"]').map(s => [A.attr(s, 'Id'), A.attr(s, 'Name')]));
  var next = path => String(Math.max(0, ...A.all(d, path).map(n => +A.attr(n, 'Id'))) + 1);
  function add(ds, type, source, itemType, item) {
    var id = next('DashboardDataSources/*');
    A.child(d, 'DashboardDataSources').insertAdjacentHTML('beforeend', A.tag('DashboardDataSource', { Id: id, DataSourceId: ds, DataSourceType: type }, source));
    A.child(d, 'DashboardItems').insertAdjacentHTML('beforeend', A.tag('DashboardItem', { Id: next('DashboardItems/*'), Name: name.value, Type: itemType, DataSourceId: id, PrintGrid: 1 }, item));
    Dashboard.show();
  }
  form.append(A.el('div', {}, A.L('Name') + ' ', name), A.el('div', {}, A.L('DataSource') + ' ', sources), sql, A.el('button', { textContent: A.L('OK'), onclick: () =>
    A.post('ExecSQL', A.tag('Q', { DataSource: sources.value, Source: sql.value })).then(t => add(sources.value, 'SQL', A.tag('Query', {}, A.esc(sql.value)), 'Set',
      '<Columns>' + A.all(t, 'Columns/Column').map(c => A.tag('Column', { FieldName: A.attr(c, 'Id'), Name: A.attr(c, 'Name') })).join('') + '</Columns>'), A.fail) }));
  A.builder(form, (ds, cube, axes) => add(ds, 'Olap', A.tag('Criteria', { CubeName: cube }, axes), 'Matrix', ''));
  A.main.prepend(form);
  A.button(A.L('New'), () => form.hidden = !form.hidden);
  A.saveButton(function () { var c = d.cloneNode(true); A.all(c, 'DataCache').forEach(n => n.remove()); return c; });
});
