<?xml version="1.0" encoding="utf-8"?>
<!-- Stylesheet of the basin model exports (XSLForXMLSMART): the exported subbasins and rivers as the basin's elements. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" />
  <xsl:template match="/">
    <Basin>
      <xsl:for-each select="//FEATURECLASS[@Name='Subbasin']/RECORD">
        <Subbasin Name="{NAME}" Area="{AREA}" LossRate="{LOSSMET}" Transform="{TRANSMET}" Baseflow="{BASEMET}" />
      </xsl:for-each>
      <xsl:for-each select="//FEATURECLASS[@Name='River']/RECORD">
        <Reach Name="{NAME}" Route="{ROUTEMET}" />
      </xsl:for-each>
    </Basin>
  </xsl:template>
</xsl:stylesheet>
