<?xml version="1.0" encoding="utf-8"?>
<!-- Stylesheet of Background Map File (BackgroundMapFile/XSLForXMLSMART): the exported subbasins and rivers as the map's
     elements. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" />
  <xsl:template match="/">
    <Map>
      <xsl:for-each select="//FEATURECLASS/RECORD">
        <Element Layer="{../@Name}" Name="{NAME}" HydroID="{HYDROID}" />
      </xsl:for-each>
    </Map>
  </xsl:template>
</xsl:stylesheet>
