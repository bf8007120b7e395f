<?xml version="1.0" encoding="utf-8"?>
<!-- The print view of a list screen: the legend (ScreenEntity.getLegendMultiExtended) with its records under Data,
     as an HTML table of the visible columns of the first template, in the order of Seq and the widths of DW. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="html" encoding="utf-8"/>
  <xsl:param name="EntityType"/>
  <xsl:variable name="cols" select="/*/Legend/Sections/Section/Templates/Template[1]/Attribute[not(@Hidden='1')]"/>
  <xsl:template match="/">
    <html dir="{/*/Fixed/*/@Dir}">
      <head><title><xsl:value-of select="$EntityType"/></title></head>
      <body onload="window.print()">
        <h3><xsl:value-of select="$EntityType"/></h3>
        <table border="1" cellspacing="0" cellpadding="2">
          <tr>
            <xsl:for-each select="$cols">
              <xsl:sort select="@Seq" data-type="number"/>
              <th width="{@DW}"><xsl:value-of select="@Caption"/></th>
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
