<?xml version="1.0" encoding="utf-8"?>
<!-- The PDF of an OLAP report (Print_Analisys_Export, Action=Olap Mode=Pdf), in the document XML of the PDF writer
     (stubs/Aspose/Pdf.cs): the ReportName, the section Chart_1 whose image ChartImage_1 the page fills with the chart,
     and the grid of the Cellset that the page appended (MDal's cellset XML: xAxis and yAxis, Set/Member[@Name] nested,
     the cells under each row member): one header row of the column members (with their parents' names), then per row
     member its name (with its parents') and the formatted values (FV). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" encoding="utf-8"/>
  <xsl:template match="/">
    <Pdf>
      <Section ID="Chart_1">
        <Text FontSize="14" IsBold="true"><xsl:value-of select="/*/@ReportName"/></Text>
        <Image ID="ChartImage_1"/>
      </Section>
      <Section ID="Grid">
        <xsl:apply-templates select="/*/Cellset"/>
      </Section>
    </Pdf>
  </xsl:template>
  <xsl:template match="Cellset">
    <Table FontSize="8">
      <Row IsBold="true">
        <Cell/>
        <xsl:for-each select="xAxis//Member[not(Set)]"><Cell><xsl:apply-templates select="." mode="path"/></Cell></xsl:for-each>
      </Row>
      <xsl:for-each select="yAxis//Member[Cell]">
        <Row>
          <Cell><xsl:apply-templates select="." mode="path"/></Cell>
          <xsl:for-each select="Cell"><Cell><xsl:value-of select="@FV"/></Cell></xsl:for-each>
        </Row>
      </xsl:for-each>
    </Table>
  </xsl:template>
  <xsl:template match="Member" mode="path">
    <xsl:for-each select="ancestor-or-self::Member">
      <xsl:if test="position() != 1"> / </xsl:if>
      <xsl:value-of select="@Name"/>
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
