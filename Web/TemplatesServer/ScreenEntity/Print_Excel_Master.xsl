<?xml version="1.0" encoding="utf-8"?>
<!-- The Excel export of a list screen: the same legend and records as Print_HTML_Master.xsl, as a plain HTML table
     (which Excel opens), one header row and one row per record. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:param name="EntityType"/>
  <xsl:variable name="cols" select="/*/Legend/Sections/Section/Templates/Template[1]/Attribute[not(@Hidden='1')]"/>
  <xsl:template match="/">
    <html>
      <body>
        <table border="1">
          <tr>
            <xsl:for-each select="$cols">
              <xsl:sort select="@Seq" data-type="number"/>
              <th><xsl:value-of select="@Caption"/></th>
            </xsl:for-each>
          </tr>
          <xsl:for-each select="/*/Data/*/*">
            <xsl:variable name="rec" select="."/>
            <tr>
              <xsl:for-each select="$cols">
                <xsl:sort select="@Seq" data-type="number"/>
                <td><xsl:value-of select="$rec/@*[name()=current()/@Id]"/></td>
              </xsl:for-each>
            </tr>
          </xsl:for-each>
        </table>
      </body>
    </html>
  </xsl:template>
</xsl:stylesheet>
