<?xml version="1.0" encoding="utf-8"?>
<!-- Stylesheet of the basin model exports (XSLForASCII): the basin's elements as the blocks of the basin file. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" />
  <xsl:template match="/">
    <xsl:for-each select="/Basin/Subbasin">
      <xsl:value-of select="concat('Subbasin: ', @Name, '&#10;     Area: ', @Area, '&#10;     LossRate: ', @LossRate, '&#10;     Transform: ', @Transform, '&#10;     Baseflow: ', @Baseflow, '&#10;End:&#10;&#10;')" />
    </xsl:for-each>
    <xsl:for-each select="/Basin/Reach">
      <xsl:value-of select="concat('Reach: ', @Name, '&#10;     Route: ', @Route, '&#10;End:&#10;&#10;')" />
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
