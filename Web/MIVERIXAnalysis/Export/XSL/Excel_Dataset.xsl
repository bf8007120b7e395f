<?xml version="1.0" encoding="utf-8"?>
<!-- The Excel export of a data set (OlapWebServer.ExportDataset): a plain HTML table, which Excel opens. Header: the Name
     of each column that is not Hidden; one row per Rows/Row that the server's filter left shown (no UI_Hidden="1"),
     holding the row's attribute named by each column's FieldName (by its Id in a drillthrough table, MDal
     generateXMLDatasetFromDrillThrough, whose columns have no FieldName; Print_Analisys_Export Action=DrillThroughExcel). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:variable name="cols" select="/*/Columns/*[not(@Hidden='1')]"/>
  <xsl:template match="/">
    <html>
      <head><title><xsl:value-of select="/*/@Name"/></title></head>
      <body>
        <table border="1">
          <tr>
            <xsl:for-each select="$cols"><th><xsl:value-of select="@Name"/></th></xsl:for-each>
          </tr>
          <xsl:for-each select="/*/Rows/Row[not(@UI_Hidden='1')]">
            <xsl:variable name="row" select="."/>
            <tr>
              <xsl:for-each select="$cols"><td><xsl:value-of select="$row/@*[name()=current()/@FieldName or (not(current()/@FieldName) and name()=current()/@Id)]"/></td></xsl:for-each>
            </tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
