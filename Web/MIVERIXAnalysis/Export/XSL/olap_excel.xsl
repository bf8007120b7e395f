<?xml version="1.0" encoding="utf-8"?>
<!-- The Excel export of an OLAP report (OlapExport.ExportOlapExcel, HTTP_Interfaces ExportOlapExcel): a plain HTML table,
     which Excel opens, of the Cellset the viewer posts with the report (MDal's cellset XML: xAxis and yAxis, Set/Member
     nested, the cells under each row member). A header row with one column per column position (a member without a Set
     below it), named by its members' Names joined with " / "; then one row per row member holding cells, its path of
     Names and the formatted values (FV). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:template match="/">
    <html>
      <head><title><xsl:value-of select="/*/@Name"/></title></head>
      <body>
        <xsl:for-each select="//Cellset">
          <table border="1">
            <tr>
              <td/>
              <xsl:for-each select="xAxis//Member[not(Set)]"><th><xsl:call-template name="path"/></th></xsl:for-each>
            </tr>
            <xsl:for-each select="yAxis//Member[Cell]">
              <tr>
                <th><xsl:call-template name="path"/></th>
                <xsl:for-each select="Cell"><td><xsl:value-of select="@FV"/></td></xsl:for-each>
              </tr>
            </xsl:for-each>
          </table>
        </xsl:for-each>
      </body>
    </html>
  </xsl:template>
  <xsl:template name="path">
    <xsl:for-each select="ancestor-or-self::Member">
      <xsl:if test="position() &gt; 1"> / </xsl:if>
      <xsl:value-of select="@Name"/>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
