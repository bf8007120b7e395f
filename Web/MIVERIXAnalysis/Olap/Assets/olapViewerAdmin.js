// The OLAP viewer's admin part (Default.aspx, IA="1"): saves the report.
addEventListener('DOMContentLoaded', () => Analysis.saveButton(() => Analysis.data));
