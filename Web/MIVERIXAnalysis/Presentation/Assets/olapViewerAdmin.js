// The presentation viewer's admin part (Presentation.aspx, IA="1"): moves the shown tab left or right or removes it,
// adds a report of the navigation's lists or a link as a new tab, and saves the presentation.
addEventListener('DOMContentLoaded', function () {
  var A = Analysis, s = A.child(A.data, 'Structure'), reports = A.select([]), link = A.el('input', { placeholder: 'URL' });
  var part = () => A.all(s, '*')[Presentation.selected];
  var move = by => { var m = part(), to = A.all(s, '*')[Presentation.selected + by]; if (m && to) { by < 0 ? to.before(m) : to.after(m); Presentation.show(Presentation.selected + by); } };
  var add = attrs => { s.insertAdjacentHTML('beforeend', A.tag('Module', Object.assign({ Id: 1 + Math.max(0, ...A.all(s, '//Module').map(m => +A.attr(m, 'Id'))) }, attrs))); Presentation.show(A.all(s, '*').length - 1); };
  A.button('<', () => move(-1));
  A.button('>', () => move(1));
  A.button(A.L('Delete'), () => { if (part()) { part().remove(); Presentation.show(0); } });
  A.post('GetNavigationData').then(n => reports.append(...A.all(n, 'PublicReports/*|PrivateReports/*').map(r =>
    A.el('option', { value: A.attr(r, 'Id'), textContent: A.attr(r, 'Name'), title: A.attr(r, 'Type') == 'Criteria' ? 'Olap' : A.attr(r, 'Type') }))), A.fail);
  A.bar.append(reports);
  A.button(A.L('New'), () => reports.value && add({ Name: reports.selectedOptions[0].textContent, Type: reports.selectedOptions[0].title, ReportId: reports.value }));
  A.bar.append(link);
  A.button(A.L('New'), () => link.value && add({ Name: link.value, Type: 'Link', URL: link.value }));
  A.saveButton(() => A.data);
});
