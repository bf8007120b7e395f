<?xml version="1.0" encoding="utf-8"?>
<!-- The Excel export of a grouped data set (OlapWebServer.ExportGroupbySet): a plain HTML table. Header: the Name of
     each column that is not Hidden; then every Row under Rows, at any depth, in document order, holding its attribute
     named by each column's FieldName. A Row that holds Rows is a group: its line is bold and its rows follow it. -->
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
          <xsl:for-each select="/*/Rows//Row">
            <xsl:variable name="row" select="."/>
            <tr>
              <xsl:for-each select="$cols">
                <xsl:choose>
                  <xsl:when test="$row/Row"><th align="left"><xsl:value-of select="$row/@*[name()=current()/@FieldName]"/></th></xsl:when>
                  <xsl:otherwise><td><xsl:value-of select="$row/@*[name()=current()/@FieldName]"/></td></xsl:otherwise>
                </xsl:choose>
              </xsl:for-each>
            </tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
