<?xml version="1.0" encoding="utf-8"?>
<!-- The Excel file of an OLAP report (Print_Analisys_Export, Action=Olap or OlapMDX, Mode=Excel): a plain HTML table,
     which Excel opens, of the report's Cellset (appended by the page for Olap, sent with the report for OlapMDX; MDal's
     cellset XML: xAxis and yAxis, Set/Member[@Name] nested, the cells under each row member). A header row per column
     level, each column member spanning its leaf columns; then per row member the names of its row levels and the
     formatted values (FV). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/">
    <html>
      <head><title><xsl:value-of select="/*/@ReportName"/></title></head>
      <body>
        <xsl:apply-templates select="/*/Cellset"/>
      </body>
    </html>
  </xsl:template>
  <xsl:template match="Cellset">
    <xsl:variable name="rowLevels" select="count((yAxis//Member[Cell])[1]/ancestor-or-self::Member)"/>
    <table border="1">
      <xsl:for-each select="(xAxis//Member[not(Set)])[1]/ancestor-or-self::Member">
        <xsl:variable name="depth" select="position()"/>
        <tr>
          <td colspan="{$rowLevels}"/>
          <xsl:for-each select="ancestor::xAxis//Member[count(ancestor-or-self::Member) = $depth]">
            <th colspan="{count(.//Member[not(Set)]) + count(self::Member[not(Set)])}"><xsl:value-of select="@Name"/></th>
          </xsl:for-each>
        </tr>
      </xsl:for-each>
      <xsl:for-each select="yAxis//Member[Cell]">
        <tr>
          <xsl:for-each select="ancestor-or-self::Member"><th><xsl:value-of select="@Name"/></th></xsl:for-each>
          <xsl:for-each select="Cell"><td><xsl:value-of select="@FV"/></td></xsl:for-each>
        </tr>
      </xsl:for-each>
    </table>
  </xsl:template>
</xsl:stylesheet>
