<?xml version="1.0" encoding="utf-8"?>
<!-- Flattens an export configuration: one <element> per ROOT or ELEMENT node, in document order, holding the XPath
     that selects that node in the configuration (/ROOT, /ROOT/ELEMENT[1], /ROOT/ELEMENT[1]/ELEMENT[2], ...). -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
  <xsl:output method="xml" omit-xml-declaration="yes" indent="no" />
  <xsl:template match="/">
    <elements>
      <xsl:apply-templates select="ROOT" />
    </elements>
  </xsl:template>
  <xsl:template match="ROOT|ELEMENT">
    <xsl:param name="path" select="''" />
    <xsl:variable name="me">
      <xsl:value-of select="concat($path, '/', name())" />
      <xsl:if test="self::ELEMENT">[<xsl:value-of select="count(preceding-sibling::ELEMENT) + 1" />]</xsl:if>
    </xsl:variable>
    <element><xsl:value-of select="$me" /></element>
    <xsl:apply-templates select="ELEMENT">
      <xsl:with-param name="path" select="$me" />
    </xsl:apply-templates>
  </xsl:template>
</xsl:stylesheet>
