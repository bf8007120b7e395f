<?xml version="1.0" encoding="utf-8"?>
<!-- The CSV export of a data set (OlapWebServer.ExportDataset, ExportFormat="CSV" or 5000 rows and more): the same
     columns and rows as Excel_Dataset.xsl, comma-separated, each value in double quotes (a quote inside doubled). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" encoding="utf-8"/>
  <xsl:variable name="cols" select="/*/Columns/*[not(@Hidden='1')]"/>
  <xsl:template match="/">
    <xsl:for-each select="$cols">
      <xsl:call-template name="value"><xsl:with-param name="v" select="@Name"/></xsl:call-template>
      <xsl:if test="position() != last()">,</xsl:if>
    </xsl:for-each>
    <xsl:text>&#13;&#10;</xsl:text>
    <xsl:for-each select="/*/Rows/Row[not(@UI_Hidden='1')]">
      <xsl:variable name="row" select="."/>
      <xsl:for-each select="$cols">
        <xsl:call-template name="value"><xsl:with-param name="v" select="$row/@*[name()=current()/@FieldName]"/></xsl:call-template>
        <xsl:if test="position() != last()">,</xsl:if>
      </xsl:for-each>
      <xsl:text>&#13;&#10;</xsl:text>
    </xsl:for-each>
  </xsl:template>
  <xsl:template name="value">
    <xsl:param name="v"/>
    <xsl:text>"</xsl:text>
    <xsl:call-template name="quotes"><xsl:with-param name="s" select="string($v)"/></xsl:call-template>
    <xsl:text>"</xsl:text>
  </xsl:template>
  <xsl:template name="quotes">
    <xsl:param name="s"/>
    <xsl:choose>
      <xsl:when test="contains($s, '&quot;')">
        <xsl:value-of select="substring-before($s, '&quot;')"/><xsl:text>""</xsl:text>
        <xsl:call-template name="quotes"><xsl:with-param name="s" select="substring-after($s, '&quot;')"/></xsl:call-template>
      </xsl:when>
      <xsl:otherwise><xsl:value-of select="$s"/></xsl:otherwise>
    </xsl:choose>
  </xsl:template>
</xsl:stylesheet>
