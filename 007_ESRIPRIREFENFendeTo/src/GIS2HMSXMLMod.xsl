<?xml version="1.0" encoding="utf-8"?>
<!-- Stylesheet of Grid Cell File (GridCellParameterFile/XSLForXMLSMART): the exported grid cells. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" />
  <xsl:template match="/">
    <GridCells>
      <xsl:for-each select="//FEATURECLASS[@Name='GridCellIntersect']/RECORD">
        <GridCell X="{CELL_X}" Y="{CELL_Y}" Area="{CELL_AREA}" />
      </xsl:for-each>
    </GridCells>
  </xsl:template>
</xsl:stylesheet>
