' Provides river-network and export helpers for the partial HMSFunctions class. The upstream and
' downstream searches take one end point of a river polyline, optionally buffer it, and collect
' every entry of the caller's Hashtable whose shape is not disjoint from that point or buffer. The
' results keep the caller's keys. Other helpers wrap zonal statistics, read meters-per-unit
' factors from a spatial reference, locate an Excel template, and dissolve a feature class into a
' new one in the same workspace. The export routine runs three Arc Hydro geoprocessing steps in a
' fixed order: dump XML, then XML, then ASCII, where each step reads the previous step's output.
' Most failures are swallowed, or returned as message strings rather than thrown.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Math

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class HMSFunctions
    Inherits ApFunctions

    ' Find all upstream rivers for a given input river.
    ' params: pFeature - input river.
    ' htRivers - Hashtable that holds the rivers to be searched.
    ' nbuffersize - search radius
    Public Function getUpstreamRivers(ByVal pFeature As IFeature, ByVal htRivers As Hashtable, ByVal nBufferSize As Double) As Hashtable
        Dim pPolyline As IPolyline
        ' The table is created outside the Try, so an exception partway through the loop still
        ' returns the neighbours found so far, or an empty table.
        Dim htUs As New Hashtable
        Try
            Dim pDownFeature As IFeature
            Dim pDownGeom As IGeometry
            Dim pInputGeom As IGeometry
            Dim inputOID As Integer
            Dim pTopoOper As ITopologicalOperator
            Dim pPoint As IPoint
            Dim pRelOper As IRelationalOperator

            ' If the shape is not a polyline, the cast throws and the caught exception yields an
            ' empty table.
            pPolyline = pFeature.Shape
            inputOID = pFeature.OID

            ' obtain the beginning point of the channel.
            pPoint = New ESRI.ArcGIS.Geometry.Point
            ' The from point is filled into the new point object, so a river counts as upstream
            ' when its geometry reaches the start of the input line.
            pPolyline.QueryFromPoint(pPoint)

            ' create a buffer for the to-point based on the pixel size
            If nBufferSize > 0 Then
                ' The buffer radius is in the units of the point's spatial reference. For example,
                ' a radius of 30 makes a circle of radius 30 around the start point, so a river
                ' ending 20 units away is still included. A zero or negative size keeps the bare
                ' point, which needs an exact touch.
                pTopoOper = pPoint
                pInputGeom = pTopoOper.Buffer(nBufferSize)
            Else
                pInputGeom = pPoint
            End If

            ' check disjoing
            pRelOper = pInputGeom

            ' go through the segments and identify the neighbours.
            For Each itemDE As DictionaryEntry In htRivers
                pDownFeature = itemDE.Value
                ' The input feature always touches its own from point, so it is skipped by OID.
                If pDownFeature.OID <> inputOID Then
                    pDownGeom = pDownFeature.Shape
                    ' make sure that the geometry is not disjoing
                    If Not pRelOper.Disjoint(pDownGeom) Then
                        ' Keys come straight from htRivers, where they are already unique, so Add
                        ' cannot hit a duplicate key here.
                        htUs.Add(itemDE.Key, pDownFeature)
                    End If
                End If
            Next itemDE
        Catch ex As Exception
        End Try
        Return htUs
    End Function

    ' find upstream rivers for a given polyline
    Public Function getUpstreamRivers(ByVal pPolyline As IPolyline, ByVal htRivers As Hashtable, ByVal nBufferSize As Double) As Hashtable
        Dim pDownFeature As IFeature
        Dim pDownGeom As IGeometry
        Dim pInputGeom As IGeometry
        Dim htUs As New Hashtable
        Dim pTopoOper As ITopologicalOperator
        Dim pPoint As IPoint
        Dim pRelOper As IRelationalOperator

        Try
            ' obtain the beginning point of the channel.
            pPoint = New ESRI.ArcGIS.Geometry.Point
            ' This overload has no OID to compare, so the input line is excluded by spatial
            ' equality further down instead.
            pPolyline.QueryFromPoint(pPoint)

            ' create a buffer for the to-point based on the pixel size
            If nBufferSize > 0 Then
                pTopoOper = pPoint
                pInputGeom = pTopoOper.Buffer(nBufferSize)
            Else
                pInputGeom = pPoint
            End If

            ' check disjoing
            pRelOper = pInputGeom

            ' go through the segments and identify the neighbours.
            pRelOper = pInputGeom
            For Each itemDE As DictionaryEntry In htRivers
                pDownFeature = itemDE.Value
                pDownGeom = pDownFeature.Shape
                ' make sure that the geometry is not disjoing
                If Not CType(pPolyline, IRelationalOperator).Equals(pDownGeom) Then
                    If Not pRelOper.Disjoint(pDownGeom) Then
                        htUs.Add(itemDE.Key, pDownFeature)
                    End If
                End If
            Next itemDE

        Catch ex As Exception
        End Try
        Return htUs
    End Function
    Public Function GetDownstreamRivers(ByVal pFeature As IFeature, ByVal htRivers As Hashtable, ByVal nBufferSize As Double) As Hashtable
        Dim pPolyline As IPolyline
        Dim htDS As New Hashtable
        Try
            Dim pDownFeature As IFeature
            Dim pDownGeom As IGeometry
            Dim pInputGeom As IGeometry
            Dim inputOID As Integer
            Dim pTopoOper As ITopologicalOperator
            Dim pPoint As IPoint
            Dim pRelOper As IRelationalOperator

            pPolyline = pFeature.Shape
            inputOID = pFeature.OID

            ' obtain the end point of the channel.
            pPoint = New ESRI.ArcGIS.Geometry.Point
            ' The to point is used here, so rivers touching the end of the line are collected.
            ' These include any other river that ends at the same node, because direction is not
            ' checked.
            pPolyline.QueryToPoint(pPoint)

            ' create a buffer for the to-point based on the pixel size
            If nBufferSize > 0 Then
                pTopoOper = pPoint
                pInputGeom = pTopoOper.Buffer(nBufferSize)
            Else
                pInputGeom = pPoint
            End If

            ' check disjoing
            pRelOper = pInputGeom

            ' go through the segments and identify the neighbours.
            For Each itemDE As DictionaryEntry In htRivers
                pDownFeature = itemDE.Value
                If pDownFeature.OID <> inputOID Then
                    pDownGeom = pDownFeature.Shape
                    ' make sure that the geometry is not disjoing
                    If Not pRelOper.Disjoint(pDownGeom) Then
                        htDS.Add(itemDE.Key, pDownFeature)
                    End If
                End If
            Next itemDE
        Catch ex As Exception
        End Try
        Return htDS
    End Function
    ''' <summary>
    ''' iErr is passed ByVal, so the 1 and -1 assignments stay local. Callers learn of a failure
    ''' only from a Nothing result.
    ''' </summary>
    Public Function GetZonalTable(ByVal pZonalOp As IZonalOp, ByVal pZonalRaster As IGeoDataset, ByVal pRaster As IGeoDataset, ByVal bIgnorNoData As Boolean, Optional ByVal iErr As Integer = 0) As ITable
        On Error GoTo hell
        ' Statistics of pRaster are summarised per zone of pZonalRaster, with the NoData flag
        ' passed through unchanged.
        GetZonalTable = pZonalOp.ZonalStatisticsAsTable(pZonalRaster, pRaster, bIgnorNoData)
        iErr = 1
        Exit Function
hell:
        iErr = -1
        Return Nothing
    End Function

    ''' <summary>
    ''' Success returns either an empty string or an unassigned (Nothing) string, and both compare
    ''' equal to "" in VB. Any other text is an error or instruction to show the user.
    ''' linearUnitConversion is written only on the projected path.
    ''' </summary>
    Public Function ReturnMetersPerUnit(ByVal geoData As IGeoDataset, ByVal map As IMap, ByRef linearUnitConversion As Double, Optional ByRef zUnitConversion As Double = 1, Optional ByVal warning As Boolean = True) As String
        'Purpose: Return linear unit conversion and z unit conversion, gotten from the spatial reference of the input geodataset.
        'Input: a geodataset to test geographic coordinate, and a map to test geodataset for missing coordinate
        'Output: linear and z unit conversion in meters/unit and possible warning
        Try
            Dim msg As String
            Dim pSpatialRef As ISpatialReference
            Dim pPCoordinateSys As IProjectedCoordinateSystem
            Dim pZCoordUnit As ILinearUnit
            Dim pLinearUnit As ILinearUnit

            'Use the Map's projection if the input geodataset is not projected
            pSpatialRef = geoData.SpatialReference
            ' Or evaluates both sides, which works here because TypeOf on Nothing is False. A
            ' geographic or missing dataset reference falls back to the map's reference.
            If pSpatialRef Is Nothing Or Not TypeOf pSpatialRef Is IProjectedCoordinateSystem Then
                pSpatialRef = map.SpatialReference
                If pSpatialRef Is Nothing Then
                    msg = "Please specify the spatial reference for the Map or Datasets and try again!"
                    Return msg
                End If
            End If
            ' If the map's reference is also unprojected, neither factor is set and the message
            ' below is returned.
            If TypeOf pSpatialRef Is IProjectedCoordinateSystem Then
                pPCoordinateSys = pSpatialRef

                pLinearUnit = pPCoordinateSys.CoordinateUnit
                If pLinearUnit Is Nothing Then
                    msg = "Spatial reference does not have linear unit,"
                    Return msg
                End If
                ' MetersPerUnit gives the factor to metres. For example, a foot-based system gives
                ' 0.3048, so 100 map units equal 30.48 m.
                linearUnitConversion = pLinearUnit.MetersPerUnit    ' conver ArcUnit to meter (conversion factor)
                pZCoordUnit = pPCoordinateSys.ZCoordinateUnit       ' get z unit to convert elev

                If pZCoordUnit Is Nothing Then
                    If warning = True Then
                        msg = "Spatial reference does not have a unit for Z coordinate,"
                        msg = msg & vbCrLf & "using the linear unit instead!"
                        MsgBox(msg, MsgBoxStyle.OkOnly, "Unit Conversion")
                    End If
                    ' With no Z unit, elevations are assumed to use the horizontal unit. Passing
                    ' warning False suppresses the message box but keeps this fallback.
                    zUnitConversion = linearUnitConversion
                    msg = ""
                Else
                    zUnitConversion = pZCoordUnit.MetersPerUnit
                End If
            Else
                msg = "Please specify the spatial reference in projected coordinate system for the Map or Datasets and try again!"
            End If
            Return msg
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Public Function ExportFromGDBNew(ByVal dumpXML As String, ByVal outFileXML As String, ByVal outFileASCII As String, ByVal controlFile As String, ByVal stylesheetToXMLFile As String, ByVal stylesheetToASCIIFile As String, ByVal outputDir As String, ByVal functionName As String) As String
        Dim msg, sTmpPath As String
        Dim pGPTool As IGPTool
        Dim pMap As IMap
        Dim pCursor As IMouseCursor
        Dim MsgTitle As String = "Export GIS Data"
        Try
            Dim sDumpPath As String
            Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim pResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
            Dim hmsConfig As New HMSConfig

            ' The control file and both stylesheets are resolved against the application path.
            ' outFileXML and outFileASCII are used exactly as the caller passes them.
            sTmpPath = IIf(Right(ApConfig.AppPath, 1) = "\", ApConfig.AppPath, ApConfig.AppPath & "\")

            controlFile = sTmpPath & controlFile

            If Not File.Exists(controlFile) Then
                msg = "Control file " & controlFile & " not found!"
                Return msg
            End If

            ' A trailing backslash is ensured, because file names are appended to the directory by
            ' plain concatenation below.
            outputDir = IIf(Right(outputDir, 1) = "\", outputDir, outputDir & "\")
            If Not Directory.Exists(outputDir) Then
                msg = "Output directory " & outputDir & " does not exist!"
                Return msg
            End If

            ' The intermediate dump and XML files are deleted without asking. Only the final ASCII
            ' file needs the user's consent to be overwritten.
            If File.Exists(outputDir & dumpXML) Then
                File.Delete(outputDir & dumpXML)
            End If

            If File.Exists(outFileXML) Then
                File.Delete(outFileXML)
            End If

            If File.Exists(outFileASCII) Then
                If MsgBox("Overwrite existing file" & outFileASCII & "?", MsgBoxStyle.YesNo, MsgTitle) = MsgBoxResult.No Then
                    msg = "Operation cancelled!"
                    Return msg
                End If
                File.Delete(outFileASCII)
            End If

            pMap = ApConfig.pMap
            pCursor = New MouseCursor

            Dim parameters As IVariantArray
            Dim pArcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
            Dim ArcGIS As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
            Dim pUID As UID = New UIDClass With {
                .Value = "esriGeoprocessingUI.ArcToolboxExtension"
            }
            ' The ArcToolbox extension is fetched only to confirm that the Arc Hydro export tool
            ' is installed. The steps themselves run through the GeoProcessor by tool name.
            ArcGIS = ApConfigWork.apProgMgr.pApp.FindExtensionByCLSID(pUID)
            pArcToolbox = ArcGIS.ArcToolbox
            Try
                ' A lookup failure is swallowed, so both a throw and a missing tool end in the
                ' Nothing check below.
                pGPTool = pArcToolbox.GetToolbyNameString("ExportToXML_archydro")
            Catch ex As Exception
            End Try
            If pGPTool Is Nothing Then
                MsgBox("ExportToXML_archydro tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                ' msg has not been assigned at this point, so the caller receives Nothing after
                ' the message box.
                Return msg
            End If
            'Export MapIDs from GDB to dumpXML
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            parameters = New VarArray
            ' The tool arguments are, in order: the literal "GeoHMS", the control file, and the
            ' dump path.
            parameters.Add("GeoHMS")
            parameters.Add(controlFile)
            parameters.Add(outputDir & dumpXML)
            pCursor.SetCursor(2)
            ' The result object is not inspected. A failing tool surfaces only if Execute throws,
            ' which reaches the outer Catch.
            pResult = gp.Execute("ExportToXML_archydro", parameters, Nothing)

            stylesheetToXMLFile = sTmpPath & stylesheetToXMLFile
            ' Returning here leaves the dump XML in place, as the message tells the user.
            If Not File.Exists(stylesheetToXMLFile) Then
                msg = "XML stylesheet file " & stylesheetToXMLFile & " not found!"
                msg = msg & vbCrLf & "However, a dump XML is created in  " & outputDir
                Return msg
            End If

            'Transform to outFileXML by stylesheetToXMLFile
            sDumpPath = outputDir & dumpXML
            parameters = New VarArray
            parameters.Add(sDumpPath)
            parameters.Add(stylesheetToXMLFile)
            parameters.Add(outFileXML)
            pCursor.SetCursor(2)
            ' This transform writes outFileXML, which the next transform reads as its input. The
            ' two steps must therefore run in this order.
            pResult = gp.Execute("TransformXML_archydro", parameters, Nothing)

            stylesheetToASCIIFile = sTmpPath & stylesheetToASCIIFile
            If Not File.Exists(stylesheetToASCIIFile) Then
                msg = "XML stylesheet file " & stylesheetToASCIIFile & " not found!"
                Return msg
            End If

            'Transform to outFileASCII by stylesheetToASCIIFile
            parameters = New VarArray
            parameters.Add(outFileXML)
            parameters.Add(stylesheetToASCIIFile)
            parameters.Add(outFileASCII)
            pCursor.SetCursor(2)
            pResult = gp.Execute("TransformXML_archydro", parameters, Nothing)

            ' Reaching this line means all three Execute calls returned without throwing. Their
            ' outputs are not otherwise checked.
            msg = "GIS data exported successfully for " & functionName & " function!"
        Catch ex As Exception
            msg = ex.Message
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' Returns the configured TR55ExportTt XLS file name when it is set and passes fileExist.
    ''' Otherwise it returns TcV3.xls in the application path.
    ''' </summary>
    Public Function GetXLSTemplateLocation() As String
        Dim sTemplate As String
        Dim hmsMenu As New HMSConfig
        ' With Resume Next, a failed configuration read leaves sTemplate Nothing. Trim then gives
        ' "", which leads to the default template.
        On Error Resume Next
        sTemplate = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "XLSFileName", "", "")
        If Trim(sTemplate) <> "" Then
            If Not ApConfigBasic.fileExist(sTemplate, 0) Then
                sTemplate = ApConfig.AppPath & "TcV3.xls"
            End If
        Else
            sTemplate = ApConfig.AppPath & "TcV3.xls"
        End If
        GetXLSTemplateLocation = sTemplate
    End Function

    ''' <summary>
    ''' The dissolved output is written to pWS as a new simple feature class named sOutputName, with
    ''' the input's shape field name and shape type. Any exception results in Nothing.
    ''' </summary>
    Public Function dissolveFeaturesFC(ByVal pInputFC As IFeatureClass, ByVal pWS As IWorkspace, ByVal dissolveField As String, ByVal SummaryFields As String, ByVal sOutputName As String, Optional ByVal bSelectedOnly As Boolean = False) As IFeatureClass
        Try
            Dim aBasicGeoproc As IBasicGeoprocessor
            Dim pOutFCName As IFeatureClassName
            Dim pInputTable As ITable
            Dim pOutputTable As ITable
            Dim pOutputDatasetName As IDatasetName
            Dim pOutputWSName As IWorkspaceName

            ' A feature class also implements ITable, which is the input type Dissolve expects.
            pInputTable = pInputFC
            If pInputTable Is Nothing Then Return Nothing
            pOutFCName = New FeatureClassName
            With pOutFCName
                .FeatureType = esriFeatureType.esriFTSimple
                .ShapeFieldName = pInputFC.ShapeFieldName
                .ShapeType = pInputFC.ShapeType
            End With

            pOutputWSName = New WorkspaceName
            ' The workspace type (and a .gdb path) picks the factory ProgID. Any other type leaves it unset.
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriLocalDatabaseWorkspace Then
                ' A local database workspace whose path ends in .gdb (compared case-insensitively)
                ' is treated as a file geodatabase. Any other local database path is treated as
                ' Access.
                pOutputWSName.WorkspaceFactoryProgID = If(LCase(pWS.PathName).EndsWith(".gdb"), "esriDataSourcesGDB.FileGDBWorkspaceFactory", "esriCore.AccessWorkspaceFactory")
            End If
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriFileSystemWorkspace Then
                pOutputWSName.WorkspaceFactoryProgID = "esriCore.ShapefileWorkspaceFactory"
            End If
            If pWS.WorkspaceFactory.WorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                pOutputWSName.WorkspaceFactoryProgID = "esriCore.SdeWorkspaceFactory"
            End If
            ' The output goes to the same path as the input workspace, so sOutputName must not
            ' already exist there.
            pOutputWSName.PathName = pWS.PathName

            pOutputDatasetName = pOutFCName
            pOutputDatasetName.Name = sOutputName
            pOutputDatasetName.WorkspaceName = pOutputWSName

            aBasicGeoproc = New BasicGeoprocessor
            ' dissolveField and SummaryFields are passed through as given. bSelectedOnly limits
            ' the dissolve to the input's current selection.
            pOutputTable = aBasicGeoproc.Dissolve(pInputTable, bSelectedOnly, dissolveField, SummaryFields, pOutputDatasetName)
            ' The returned ITable is cast to IFeatureClass through the function's return value. If
            ' it is Nothing, the function simply returns Nothing.
            dissolveFeaturesFC = pOutputTable
            If dissolveFeaturesFC Is Nothing Then
                Exit Function
            End If
        Catch ex As Exception
        End Try
    End Function

End Class
