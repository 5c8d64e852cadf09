<?xml version="1.0" encoding="utf-8"?>
<!-- Stylesheet of Export to ICPR - Green and Ampt Parameters (part 004, GreenAmptCalculation/GWIS2ICPRXMLGAParams): turns
     the exported subwatersheds, soil/land use polygons and lookup tables into ICPR basins with their Green-Ampt soil and
     land use zones. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" />
  <xsl:template match="/">
    <ICPR>
      <Basins>
        <xsl:for-each select="//FEATURECLASS[@Name='Subwatershed']/RECORD">
          <Basin Name="{NAME}" HydroID="{HYDROID}" RainfallFile="RAI\{NAME}.rai">
            <xsl:variable name="id" select="HYDROID" />
            <xsl:for-each select="//FEATURECLASS[@Name='SoilLUPrecipPoly']/RECORD[KEYFROM=$id]">
              <Area SoilZone="{SOILCODE}" LandUseZone="{LANDUSECODE}" />
            </xsl:for-each>
          </Basin>
        </xsl:for-each>
      </Basins>
      <SoilZones>
        <xsl:for-each select="//TABLE[@Name='SoilLookup']/RECORD">
          <SoilZone Name="{SOILCODE}" KSat="{KSAT}" SoilStorage="{SOILSTORAGE}" SoilSuction="{SOILSUCTION}" Porosity="{POROSITY}" />
        </xsl:for-each>
      </SoilZones>
      <LandUseZones>
        <xsl:for-each select="//TABLE[@Name='LandUseLookup']/RECORD">
          <LandUseZone Name="{LANDUSECODE}" PctImpervious="{PCTIMP}" DCIA="{DCIA}" />
        </xsl:for-each>
      </LandUseZones>
    </ICPR>
  </xsl:template>
</xsl:stylesheet>
