<?xml version="1.0" encoding="utf-8"?>
<!-- GIS data exchange document to the geodatabase's XML workspace document: each FEATURECLASS becomes a data
     element (a feature class when it has a ShapeType, else a table) whose fields are the SHAPE and the text fields
     named by the children of its first RECORD, with one record per RECORD. Elements are matched by local name, so a
     document with or without the exchange namespace is read alike. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform"
                xmlns:esri="http://www.esri.com/schemas/ArcGIS/9.3" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance"
                xmlns:xs="http://www.w3.org/2001/XMLSchema">
  <xsl:output method="xml" indent="yes" />
  <xsl:template match="/">
    <esri:Workspace>
      <WorkspaceDefinition xsi:type="esri:WorkspaceDefinition">
        <WorkspaceType>esriLocalDatabaseWorkspace</WorkspaceType>
        <DatasetDefinitions xsi:type="esri:ArrayOfDataElement">
          <xsl:for-each select="/*[local-name()='GXDEDATA']/*[local-name()='FEATURECLASS']">
            <DataElement>
              <xsl:attribute name="xsi:type">
                <xsl:choose>
                  <xsl:when test="@ShapeType">esri:DEFeatureClass</xsl:when>
                  <xsl:otherwise>esri:DETable</xsl:otherwise>
                </xsl:choose>
              </xsl:attribute>
              <Name><xsl:value-of select="@Name" /></Name>
              <DatasetType>
                <xsl:choose>
                  <xsl:when test="@ShapeType">esriDTFeatureClass</xsl:when>
                  <xsl:otherwise>esriDTTable</xsl:otherwise>
                </xsl:choose>
              </DatasetType>
              <xsl:call-template name="fields" />
              <xsl:if test="@ShapeType">
                <ShapeType><xsl:value-of select="@ShapeType" /></ShapeType>
                <ShapeFieldName>Shape</ShapeFieldName>
              </xsl:if>
            </DataElement>
          </xsl:for-each>
        </DatasetDefinitions>
      </WorkspaceDefinition>
      <WorkspaceData xsi:type="esri:WorkspaceData">
        <xsl:for-each select="/*[local-name()='GXDEDATA']/*[local-name()='FEATURECLASS']">
          <xsl:variable name="fc" select="." />
          <DatasetData xsi:type="esri:TableData">
            <DatasetName><xsl:value-of select="@Name" /></DatasetName>
            <Data xsi:type="esri:RecordSet">
              <xsl:call-template name="fields" />
              <Records xsi:type="esri:ArrayOfRecord">
                <xsl:for-each select="*[local-name()='RECORD']">
                  <xsl:variable name="rec" select="." />
                  <Record xsi:type="esri:Record">
                    <Values xsi:type="esri:ArrayOfValue">
                      <xsl:if test="$fc/@ShapeType">
                        <xsl:call-template name="shape">
                          <xsl:with-param name="type" select="$fc/@ShapeType" />
                          <xsl:with-param name="points" select="*[local-name()='SHAPE']/*[local-name()='Point']" />
                        </xsl:call-template>
                      </xsl:if>
                      <xsl:for-each select="$fc/*[local-name()='RECORD'][1]/*[local-name()!='SHAPE']">
                        <Value xsi:type="xs:string"><xsl:value-of select="$rec/*[local-name()=local-name(current())]" /></Value>
                      </xsl:for-each>
                    </Values>
                  </Record>
                </xsl:for-each>
              </Records>
            </Data>
          </DatasetData>
        </xsl:for-each>
      </WorkspaceData>
    </esri:Workspace>
  </xsl:template>

  <xsl:template name="fields">
    <Fields xsi:type="esri:Fields">
      <FieldArray xsi:type="esri:ArrayOfField">
        <xsl:if test="@ShapeType">
          <Field xsi:type="esri:Field"><Name>Shape</Name><Type>esriFieldTypeGeometry</Type><Length>0</Length></Field>
        </xsl:if>
        <xsl:for-each select="*[local-name()='RECORD'][1]/*[local-name()!='SHAPE']">
          <Field xsi:type="esri:Field"><Name><xsl:value-of select="local-name()" /></Name><Type>esriFieldTypeString</Type><Length>254</Length></Field>
        </xsl:for-each>
      </FieldArray>
    </Fields>
  </xsl:template>

  <xsl:template name="shape">
    <xsl:param name="type" />
    <xsl:param name="points" />
    <xsl:choose>
      <xsl:when test="not($points)">
        <Value xsi:nil="true" />
      </xsl:when>
      <xsl:when test="$type='esriGeometryPoint'">
        <Value xsi:type="esri:PointN"><xsl:call-template name="xy"><xsl:with-param name="p" select="$points[1]" /></xsl:call-template></Value>
      </xsl:when>
      <xsl:when test="$type='esriGeometryPolyline'">
        <Value xsi:type="esri:PolylineN">
          <PathArray xsi:type="esri:ArrayOfPath"><Path xsi:type="esri:Path"><xsl:call-template name="pointarray"><xsl:with-param name="points" select="$points" /></xsl:call-template></Path></PathArray>
        </Value>
      </xsl:when>
      <xsl:otherwise>
        <Value xsi:type="esri:PolygonN">
          <RingArray xsi:type="esri:ArrayOfRing"><Ring xsi:type="esri:Ring"><xsl:call-template name="pointarray"><xsl:with-param name="points" select="$points" /></xsl:call-template></Ring></RingArray>
        </Value>
      </xsl:otherwise>
    </xsl:choose>
  </xsl:template>

  <xsl:template name="pointarray">
    <xsl:param name="points" />
    <PointArray xsi:type="esri:ArrayOfPoint">
      <xsl:for-each select="$points">
        <Point xsi:type="esri:PointN"><xsl:call-template name="xy"><xsl:with-param name="p" select="." /></xsl:call-template></Point>
      </xsl:for-each>
    </PointArray>
  </xsl:template>

  <xsl:template name="xy">
    <xsl:param name="p" />
    <X><xsl:value-of select="$p/*[local-name()='X']" /></X>
    <Y><xsl:value-of select="$p/*[local-name()='Y']" /></Y>
    <xsl:if test="$p/*[local-name()='Z']"><Z><xsl:value-of select="$p/*[local-name()='Z']" /></Z></xsl:if>
  </xsl:template>
</xsl:stylesheet>
