<?xml version="1.0" encoding="utf-8"?>
<!-- Stylesheet of Grid Cell File (GridCellParameterFile/XSLForASCII): the grid cells as the lines of the grid cell file. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" />
  <xsl:template match="/">
    <xsl:text>Parameter Order: Xcoord Ycoord Area&#10;End:&#10;&#10;</xsl:text>
    <xsl:for-each select="/GridCells/GridCell">
      <xsl:value-of select="concat('     Grid Cell: ', @X, ' ', @Y, ' ', @Area, '&#10;')" />
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
