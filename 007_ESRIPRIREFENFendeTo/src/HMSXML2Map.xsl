<?xml version="1.0" encoding="utf-8"?>
<!-- Stylesheet of Background Map File (BackgroundMapFile/XSLForASCII): the map's elements as the lines of the map file. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="text" />
  <xsl:template match="/">
    <xsl:for-each select="/Map/Element">
      <xsl:value-of select="concat('MapGeo: ', @Layer, ': ', @Name, '&#10;')" />
    </xsl:for-each>
  </xsl:template>
</xsl:stylesheet>
