<?xml version="1.0" encoding="utf-8"?>
<!-- The PDF of a dashboard (Print_Analisys_Export, Action=Dashboard Mode=Pdf), in the document XML of the PDF writer
     (stubs/Aspose/Pdf.cs): the ReportName, then per dashboard item one section Chart_<Id> with the item's Name, the
     image ChartImage_<Id> that the page fills with the chart (PrintChart="1") and the item's grid (PrintGrid="1"):
     for a Set item the table of its Columns over the rows of DataCache/*[@Id=DataSourceId]/*/Rows, for a Matrix item
     the grid of DataCache/*[@Id=DataSourceId]/Cellset (column members, then per row member its values FV). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" encoding="utf-8"/>
  <xsl:template match="/">
    <Pdf>
      <Section ID="Title">
        <Text FontSize="16" IsBold="true"><xsl:value-of select="/*/@ReportName"/></Text>
      </Section>
      <xsl:for-each select="/*/DashboardItems/*">
        <xsl:variable name="data" select="/*/DataCache/*[@Id=current()/@DataSourceId]"/>
        <Section ID="Chart_{@Id}">
          <Text FontSize="12" IsBold="true"><xsl:value-of select="@Name"/></Text>
          <xsl:if test="@PrintChart='1'"><Image ID="ChartImage_{@Id}"/></xsl:if>
          <xsl:if test="@PrintGrid='1' and @Type='Set'">
            <xsl:variable name="cols" select="Columns/*[not(@Hidden='1')]"/>
            <Table FontSize="8">
              <Row IsBold="true">
                <xsl:for-each select="$cols"><Cell><xsl:value-of select="@Name"/></Cell></xsl:for-each>
              </Row>
              <xsl:for-each select="$data/*/Rows/*[not(@Hidden='1')]">
                <xsl:variable name="row" select="."/>
                <Row>
                  <xsl:for-each select="$cols"><Cell><xsl:value-of select="$row/@*[name()=current()/@FieldName]"/></Cell></xsl:for-each>
                </Row>
              </xsl:for-each>
            </Table>
          </xsl:if>
          <xsl:if test="@PrintGrid='1' and @Type='Matrix'">
            <xsl:apply-templates select="$data/Cellset"/>
          </xsl:if>
        </Section>
      </xsl:for-each>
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
