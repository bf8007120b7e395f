// The OLAP viewer (Default.aspx): the report's criteria run (ExecCriteria) and its cell set shown, a new report built
// first (Analysis.builder); a cell shows its facts (DrillThrough); print and export through the export page.
addEventListener('DOMContentLoaded', function () {
  var A = Analysis, grid = A.el('div'), facts = A.el('div'), ds = () => A.attr(A.data, 'DataSourceId');
  A.load('OlapData');
  function run() {
    grid.textContent = A.L('LoadingData');
    facts.textContent = '';
    A.post('ExecCriteria', A.xmdxl(A.data, ds(), 'Criteria')).then(cs => grid.replaceChildren(A.cellset(cs, drill)), e => grid.textContent = e.message);
  }
  // a cell's facts: the criteria with the tuples of the cell's row and column (a member per hierarchy) on the axes
  function drill(row, col) {
    var tuple = m => { var t = {}; A.all(m, 'ancestor-or-self::Member').forEach(p => t[A.attr(p, 'depth')] = A.tag('Member', { UniqueName: A.attr(p, 'UniqueName') })); return '<Tuple>' + Object.values(t).join('') + '</Tuple>'; };
    A.post('DrillThrough', A.xmdxl(A.data, ds(), 'Criteria', '<xAxis>' + tuple(col) + '</xAxis><yAxis>' + tuple(row) + '</yAxis>'))
      .then(t => facts.replaceChildren(A.rows(t), A.el('button', { textContent: A.L('Export') + ' Excel', onclick: () => A.export(t, 'Action=DrillThroughExcel') })), A.fail);
  }
  A.exportButtons('Olap', ['Pdf', 'PowerPoint', 'Excel'], () => A.tag('Olap', { ReportName: A.attr(A.root, 'Title'), DataSourceId: ds() },
    A.all(A.data, 'xAxis|yAxis').map(A.xml).join('') + A.xmdxl(A.data, ds(), 'xmlCriteria') + A.xml(A.one(A.data, 'ChartParams') || '<ChartParams ChartTemplate="Column"/>')));
  if (A.rid == '0') A.builder(A.main, function (source, cube, axes) {
    A.data.setAttribute('DataSourceId', source);
    A.data.setAttribute('CubeName', cube);
    A.data.innerHTML = axes;
    run();
  }, ds(), A.attr(A.data, 'CubeName'));
  else run();
  A.main.append(grid, facts);
});
