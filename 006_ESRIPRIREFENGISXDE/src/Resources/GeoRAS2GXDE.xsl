<?xml version="1.0" encoding="utf-8"?>
<!-- External flood-modelling format to the GIS data exchange document. Its mapping is not in the project; this
     plain form takes the parameters the importer passes and copies a document that is already in exchange form. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:param name="FeatureDatasetName" />
  <xsl:param name="XMin" />
  <xsl:param name="YMin" />
  <xsl:param name="XMax" />
  <xsl:param name="YMax" />
  <xsl:param name="WKID" />
  <xsl:param name="WKT" />
  <xsl:output method="xml" indent="yes" />
  <xsl:template match="@*|node()">
    <xsl:copy><xsl:apply-templates select="@*|node()" /></xsl:copy>
  </xsl:template>
</xsl:stylesheet>
