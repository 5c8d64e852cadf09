' Computes, for one watershed polygon, the area that falls inside each region polygon it
' intersects, and gathers each region's parameter values. Both results go into caller-supplied
' collections keyed by region ID. GetXMLString turns those collections into an XML project string
' with one region element per area key. CalculatePeakFlow passes that string to an nssProject,
' loaded first through TryToLoadNSSDB, and reads flow statistics from its first rural scenario.
' GetUBound returns -1 where UBound would fail, and E_Const holds numeric codes for fields, layers
' and settings.
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.IO
Imports System.Collections.ObjectModel
Imports ESRI.ArcGIS.DataSourcesFile

Partial Public Class ExtractParams

  ''' <summary>
  ''' Calculate Area and parameter data for a selected watershed. Both are stored in the collections passed by the caller.
  ''' </summary>
  ''' <param name="pWshFeature">Selected Watershed feature.</param>
  ''' <param name="cApFields">ApField object.</param>
  ''' <param name="pIdRegionFC">State or Hydrologic Regions Polygon Feature class. REGIONID field is used to extract pGISParamTable values.</param>
  ''' <param name="pGISParamTable">GISParameters table.</param>
  ''' <param name="dParams">ApFields collection.</param>
  ''' <param name="dAreas">Areas collection.</param>
  ''' <param name="sRegionID4State">Formatted REGIONID. Can be a list of regions separated by ";".</param>
  ''' <param name="MapUnit2MileSQ">Feature class Linear Unit to Miles Square Unit Conversion Factor.</param>
  ''' <param name="exMessage"> </param>
  ''' <returns>Integer. 0 if success. -1 otherwise with exMessage containing an error message.</returns>
  ''' <remarks>IDs of the region polygons are expected to be unique.</remarks>
  Public Overloads Shared Function GetAreaAndParams(ByVal pWshFeature As IFeature,
                                 ByVal cApFields As ApFields,
                                 ByVal pIdRegionFC As IFeatureClass,
                                 ByVal pGISParamTable As ITable,
                                 ByVal dParams As ApFramework.dCollection,
                                 ByVal dAreas As ApFramework.dCollection,
                                 ByVal sRegionID4State As String,
                                 Optional ByVal MapUnit2MileSQ As Double = -1,
                                 Optional ByRef exMessage As String = "") As Integer
    ' n is the return code. It stays 0 unless a region has no parameter rows or an exception
    ' occurs. The cursors are declared outside Try so that Finally can release them.
    Dim n As Integer = 0
    Dim pFCursor As IFeatureCursor = Nothing
    Dim pCursor As ICursor = Nothing
    Try
      Dim pPolygon As IPolygon
      Dim pSpFilter As ISpatialFilter
      Dim pFeature As IFeature
      Dim pIngRegionIDIdx, pIngParamIdx, pIngGISParamIdx As Long
      Dim pApFields As ApFields
      Dim pApField, pApField2 As ApField
      Dim pClipPolygon As IPolygon
      Dim pTopoOp As ITopologicalOperator
      Dim pRow As IRow
      Dim sGisParam As String
      Dim pQryFilter As IQueryFilter
      Dim sRegionid As String
      Dim dArea As Double
      Dim sParam As String
      Dim pFdArea As ApField
      Dim pArea As IArea
      Dim pParamName As String
      Dim pGISParamIdx As Long

      ' Parameter-table column positions: Parameter becomes each field's Desc, GISParameter is the
      ' tag matched against cApFields, and ID becomes the AliasName.
      pIngParamIdx = pGISParamTable.Fields.FindField("Parameter")
      pIngGISParamIdx = pGISParamTable.Fields.FindField("GISParameter")
      pIngRegionIDIdx = pGISParamTable.Fields.FindField("ID")
      ' Loads this watershed feature's attribute values into cApFields, so the tag lookups below
      ' return this feature's values.
      cApFields.GetValues(pWshFeature)
      ' ShapeCopy returns a copy, so the Simplify below does not alter the stored feature
      ' geometry.
      pPolygon = pWshFeature.ShapeCopy
      If Not pPolygon Is Nothing Then
        pArea = pPolygon
        ' With no factor supplied, the factor is derived as the Area2MI attribute divided by the
        ' polygon area in map units. For example, 10 square miles over 25,900,000 square units
        ' gives about 3.861e-7.
        If MapUnit2MileSQ = -1 Then
          pFdArea = cApFields.GetApFieldByTagName("Area2MI")
          If Not pFdArea Is Nothing Then
            If IsNumeric(pFdArea.Value) Then MapUnit2MileSQ = CDbl(pFdArea.Value) / pArea.Area
          End If
        End If
        ' A factor that is still negative, because Area2MI was missing or not numeric, falls back
        ' to 1, so areas stay in map units.
        If MapUnit2MileSQ < 0 Then MapUnit2MileSQ = 1
        pTopoOp = pPolygon
        ' The polygon is simplified before it is used for the spatial query and the repeated
        ' Intersect calls below.
        pTopoOp.Simplify()
        pSpFilter = New SpatialFilter
        pSpFilter.GeometryField = pIdRegionFC.ShapeFieldName
        pSpFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
        pSpFilter.Geometry = pPolygon

        pFCursor = pIdRegionFC.Search(pSpFilter, False)
        pFeature = pFCursor.NextFeature
        pGISParamIdx = pIdRegionFC.Fields.FindField("REGIONID")
        If pGISParamIdx <= 0 Then pGISParamIdx = pIdRegionFC.Fields.FindField("REGIONID")
        ' Without a REGIONID field no region is processed, and the method returns 0 with the
        ' collections unchanged.
        If pGISParamIdx >= 0 Then
          pQryFilter = New QueryFilter
          Do While Not pFeature Is Nothing
            ' Concatenating with "" turns a null field value into an empty string.
            sRegionid = "" & pFeature.Value(pGISParamIdx)
            sRegionID4State = sRegionid
            'Compute Area
            pClipPolygon = pFeature.ShapeCopy
            ' Clips the watershed to this region and stores the clipped area, converted by the
            ' factor, under the region ID. For example, 5,000,000 square units times 3.861e-7
            ' gives about 1.93.
            pArea = pTopoOp.Intersect(pClipPolygon, esriGeometryDimension.esriGeometry2Dimension)
            dArea = pArea.Area
            dAreas.Add(dArea * MapUnit2MileSQ, sRegionid)
            ' The ID is inserted without quotes, so the clause is a bare comparison such as
            ' REGIONID=12.
            pQryFilter.WhereClause = "REGIONID=" & sRegionid

            'Get Parameters for the Region ID
            pCursor = pGISParamTable.Search(pQryFilter, False)
            pRow = pCursor.NextRow
            pApFields = New ApFields
            ' A region with no parameter rows sets the result to -1 and appends its ID to the
            ' message. It still receives an empty ApFields entry in dParams below, and the loop
            ' goes on to the next region.
            If pRow Is Nothing Then
              n = -1
              If exMessage = "" Then
                exMessage = "No parameters found in GISParameters table for RegionID(s): " & sRegionid
              Else
                exMessage = exMessage & ", " & sRegionid
              End If
            End If
            ' Only rows whose GISParameter tag exists in cApFields are copied into this region's
            ' new ApFields collection.
            Do While Not pRow Is Nothing
              sGisParam = "" & pRow.Value(pIngGISParamIdx)
              If sGisParam <> "" Then
                pApField = cApFields.GetApFieldByTagName(sGisParam)
                If Not pApField Is Nothing Then
                  pApField2 = pApFields.Create(sGisParam, ApField.ApFieldMustExist.E_NOT)
                  ' The watershed-area tag takes this region's clipped area from dAreas rather
                  ' than the whole-watershed attribute value.
                  If UCase(pApField.TagName) = WSHAREAFLD Then
                    pApField2.Value = CStr(dAreas.GetValueString(sRegionid, ""))
                  Else
                    pApField2.Value = pApField.Value
                  End If
                  sParam = "" & pRow.Value(pIngParamIdx)
                  pApField2.Desc = sParam
                  pParamName = "" & pRow.Value(pIngRegionIDIdx)
                  pApField2.AliasName = pParamName
                  pApFields.Add(pApField2, pApField2.TagName)
                End If
              End If
              pRow = pCursor.NextRow
            Loop
            ' Each region's cursor is released inside the loop, while Finally handles only the one
            ' still open after an exception.
            If Not pCursor Is Nothing Then
              Marshal.ReleaseComObject(pCursor)
              pCursor = Nothing
            End If

            dParams.Add(pApFields, sRegionid)
            pFeature = pFCursor.NextFeature
          Loop
        End If
      End If
      ' Closes the accumulated list of regions that had no parameters with a period.
      If Not exMessage = "" Then exMessage = exMessage & "."
    Catch ex As Exception
      ' Any exception returns -1, and the message, prefixed with the method name, replaces any
      ' region list built so far.
      n = -1
      exMessage = "GetAreaAndParams: " & ex.Message
    Finally
      If Not pFCursor Is Nothing Then
        Marshal.ReleaseComObject(pFCursor)
        pFCursor = Nothing
      End If
      If Not pCursor Is Nothing Then
        Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing
      End If
    End Try
    Return n
  End Function


  'Generate XML string using dParams and dAreas collection values
  Public Shared Function GetXMLString(ByVal dParams As ApFramework.dCollection,
                                 ByVal dAreas As ApFramework.dCollection,
                                 ByVal dRegions As ApFramework.dCollection,
                                 ByVal dAreaTotal As Double,
                                 ByVal sStateID As String,
                                 Optional ByVal sFormat As String = "") As String
    Dim s As String = ""
    Dim pParams As ApFields
    Dim sRegion As String
    Dim strRegionName As String
    Dim strRegionArea As String

    ' The default format keeps three decimals, so 12.34567 is written as "12.346".
    If sFormat = "" Then sFormat = "0.000"

    ' Any failing statement is skipped and execution continues, so a string is always returned
    ' even when a lookup fails.
    On Error Resume Next

    Const PLACEHOLDER As String = "Unnamed"
    ' Text values pass through SecurityElement.Escape, which replaces XML special characters. The
    ' project name and analysis type are fixed.
    s = "<NSSproject name=""" & PLACEHOLDER & """ state=""" & System.Security.SecurityElement.Escape("" & sStateID) & """ analysistype=""0"" currentrural=""1"">"

    s = s & vbCrLf + "<NSSScenario name=""Rural 1"" urban=""False"" area=""" & Format(dAreaTotal, sFormat) & """>"

    Dim pField, pField2 As ApField
    ' One NSSRegion element is written per key in dAreas. Its name comes from dRegions and its
    ' parameters from dParams under the same key.
    For Each vKey As Object In dAreas.ReturnKeys
      strRegionArea = CStr(dAreas.GetValueString(vKey, ""))
      strRegionName = CStr(dRegions.GetValueString(vKey, ""))
      pParams = dParams.GetValue(vKey)
      sRegion = "<NSSRegion name=""" & System.Security.SecurityElement.Escape("" & strRegionName) & """"
      ' The area attribute is written first and named by that field's Desc, which is the Parameter
      ' column set in GetAreaAndParams. If the field is absent, the attribute is named
      ' Drainage_Area instead.
      pField2 = pParams.GetApFieldByTagName(WSHAREAFLD)
      If Not pField2 Is Nothing Then
        'Region Area in the first position and use the field desc
        If IsNumeric(strRegionArea) Then
          sRegion = sRegion & " " & pField2.Desc & "=""" & Format(CDbl(strRegionArea), sFormat) & """"
        Else
          sRegion = sRegion & " " & pField2.Desc & "=""" & System.Security.SecurityElement.Escape("" & strRegionArea) & """"
        End If
      Else
        sRegion = sRegion & " " & "Drainage_Area=""" & System.Security.SecurityElement.Escape("" & strRegionArea) & """"
      End If
      ' The remaining fields become attributes named by their Desc. Numeric values are formatted
      ' with sFormat, and other values are escaped.
      For Each pField In pParams.Values
        If UCase(pField.TagName) <> WSHAREAFLD Then 'Region Area already put in the first position.
          'Region parameters 
          If IsNumeric(pField.Value) Then
            sRegion = sRegion & " " & pField.Desc & "=""" & Format(CDbl(pField.Value), sFormat) & """"
          Else
            sRegion = sRegion & " " & pField.Desc & "=""" & System.Security.SecurityElement.Escape("" & pField.Value) & """"
          End If
        End If
      Next
      sRegion = sRegion & "/>"
      s = s & vbCrLf & sRegion
    Next
    s = s & vbCrLf + "</NSSScenario>"

    s = s & vbCrLf + "</NSSproject>"

    Return s
  End Function


  ''' <summary>
  ''' UBound throws for Nothing or for a non-array, and the catch turns that into -1, the same value
  ''' UBound gives for an empty zero-based array.
  ''' </summary>
  Public Shared Function GetUBound(ByVal dArr As Object) As Long
    Try
      Return UBound(dArr)
    Catch ex As Exception
      Return -1
    End Try
  End Function

  ''' <summary>
  ''' Returns False if loading the database throws and True otherwise.
  ''' </summary>
  Public Shared Function TryToLoadNSSDB(ByVal pNSSProject As libStreamstatsDB.nssProject, ByVal strDatabasePath As String) As Boolean

    Try
      TryToLoadNSSDB = True
      pNSSProject.LoadNSSdatabase(strDatabasePath)
    Catch
      TryToLoadNSSDB = False
    End Try

  End Function

  ''' <summary>
  ''' Reads only the first rural scenario, which matches the single NSSScenario that GetXMLString
  ''' writes. All four arrays are taken from the same dependent-variable collection, so the same
  ''' index refers to the same statistic. Any failure returns False, and arrays assigned before the
  ''' failure keep their new values.
  ''' </summary>
  Public Shared Function CalculatePeakFlow(ByVal sXMLString As String, ByVal pNSSProject As libStreamstatsDB.nssProject, ByRef sYears() As Double, ByRef dFlows() As Double, ByRef dErrors() As Double, ByRef dEquivYears() As Double) As Boolean

    Dim pDepVars As atcUtility.atcCollection
    Dim pScenario As libStreamstatsDB.nssScenario
    Dim pMe As Boolean

    Try
      pMe = True
      pNSSProject.XML = sXMLString

      pScenario = pNSSProject.RuralScenarios(0)
      pDepVars = pScenario.AllDepVars
      dFlows = pScenario.Discharges(pDepVars)
      sYears = pScenario.Intervals(pDepVars)
      dErrors = pScenario.StdError(pDepVars)
      dEquivYears = pScenario.EquivalentYears(pDepVars)

      CalculatePeakFlow = pMe

    Catch
      Return False
    End Try

    CalculatePeakFlow = pMe
  End Function

  ''' <summary>
  ''' Numeric codes for field names, layers and settings, running consecutively from 0 to 26.
  ''' </summary>
  Public Enum E_Const As Integer
    AREAFLD = 0
    RELIEFFLD = 1
    SLOPEFLD = 2
    ELEVATIONFLD = 3
    ELEVMAXFLD = 4
    ELEVMINFLD = 5
    SLOPEGE30FLD = 6
    SLOPEGE30NFLD = 7
    PARAMLYR = 8
    DEMLYR = 9
    SLPLYR = 10
    ASPLYR = 11
    SLP30LYR = 12
    SLP30NLYR = 13
    RELATEDOIDS = 14
    LESSTHAN = 15
    GREATERTHAN = 16
    SLOPEVALUE = 17
    LANDCOVER = 18
    RAINFALL = 19
    LANDCOVERFLD = 20
    RAINFALLFLD = 21
    IGNORENODATA = 22
    PARAMDELIMITER = 23
    e_SLOPETYPE = 24
    e_ZFACTOR = 25
    e_UNIT2MILES = 26
  End Enum
End Class
