<?xml version="1.0" encoding="utf-8"?>
<!-- Stylesheet of Export to ICPR - Green and Ampt Excess Rain (part 004, GreenAmptCalculation/GWIS2ICPRXMLGAExcess): turns
     the exported subwatersheds into ICPR basins, each with the RAI file of its excess rain (RAI\<name>.rai). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" indent="yes" />
  <xsl:template match="/">
    <ICPR>
      <Basins>
        <xsl:for-each select="//FEATURECLASS[@Name='Subwatershed']/RECORD">
          <Basin Name="{NAME}" HydroID="{HYDROID}" RainfallFile="RAI\{NAME}.rai" />
        </xsl:for-each>
      </Basins>
    </ICPR>
  </xsl:template>
</xsl:stylesheet>
