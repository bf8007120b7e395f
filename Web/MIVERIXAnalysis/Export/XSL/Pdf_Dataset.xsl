<?xml version="1.0" encoding="utf-8"?>
<!-- The PDF of a data set (Print_Analisys_Export, Action=DataSetPDF), in the document XML of the PDF writer
     (stubs/Aspose/Pdf.cs): the set's Name, a table of the columns that are not Hidden (header: Name; cells: the row's
     attribute named by the column's FieldName) and, when EnableCharting is set, the section Chart_1 whose image
     ChartImage_1 the page fills with the chart. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" encoding="utf-8"/>
  <xsl:variable name="cols" select="/*/Columns/*[not(@Hidden='1')]"/>
  <xsl:template match="/">
    <Pdf>
      <Section ID="Data">
        <Text FontSize="14" IsBold="true"><xsl:value-of select="/*/@Name"/></Text>
        <Table FontSize="8">
          <Row IsBold="true">
            <xsl:for-each select="$cols"><Cell><xsl:value-of select="@Name"/></Cell></xsl:for-each>
          </Row>
          <xsl:for-each select="/*/Rows/*[not(@Hidden='1')]">
            <xsl:variable name="row" select="."/>
            <Row>
              <xsl:for-each select="$cols"><Cell><xsl:value-of select="$row/@*[name()=current()/@FieldName]"/></Cell></xsl:for-each>
            </Row>
          </xsl:for-each>
        </Table>
      </Section>
      <xsl:if test="string(/*/@EnableCharting) != ''">
        <Section ID="Chart_1"><Image ID="ChartImage_1"/></Section>
      </xsl:if>
    </Pdf>
  </xsl:template>
</xsl:stylesheet>
