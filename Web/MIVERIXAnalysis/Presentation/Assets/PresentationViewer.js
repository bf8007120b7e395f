// The presentation viewer (Presentation.aspx): a tab per part of its structure, showing the report (in its viewer) or
// the link that the part holds, or each one of the modules it holds.
var Presentation = {};
addEventListener('DOMContentLoaded', function () {
  var A = Analysis, tabs = A.el('div', { className: 'bar' }), view = A.el('div');
  var pages = { Olap: '../Olap/Default.aspx', Criteria: '../Olap/Default.aspx', Dashboard: '../Dashboard/Dashboard.aspx', Presentation: 'Presentation.aspx' };
  var url = m => A.attr(m, 'Type') == 'Link' ? A.attr(m, 'URL') : pages[A.attr(m, 'Type')] + '?UID=' + A.attr(m, 'ReportId');
  A.load('PresentationData');
  A.main.append(tabs, view);
  Presentation.show = function (i) {
    var parts = A.all(A.data, 'Structure/*'), part = parts[i];
    Presentation.selected = i;
    tabs.replaceChildren(...parts.map((m, j) => A.el('button', { textContent: A.attr(m, 'Name'), className: j == i ? 'on' : '', onclick: () => Presentation.show(j) })));
    view.replaceChildren(...(!part ? [] : part.nodeName == 'Module' ? [part] : A.all(part, 'Module'))
      .map(m => A.el('iframe', { src: url(m), style: 'width:100%;height:80vh;border:1px solid #aaa' })));
  };
  Presentation.show(0);
});
