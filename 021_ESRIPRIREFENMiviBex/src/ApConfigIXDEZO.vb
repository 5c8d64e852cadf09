' Shared helpers for an ArcMap extension. They join tables to layers, copy symbology from layer
' files, build class-break renderers with color ramps, and look up SQL text by tag from a table in
' an Access schema database. The constant block supplies key strings, layer and table names, field
' names and query tags that callers pass in. Rendering runs in two steps: GetIntervalBreaks
' classifies a field's histogram into break values, then SetClassBreaksRendererWithClassification
' turns those values and a color ramp into symbols and labels. SetLayerClassBreaksRenderer drives
' both steps, assigns the renderer and refreshes the document. SQLQueryTable opens the query table
' once and caches it in a shared field, and GetSQLQuery reads one query string from whichever
' table it is given.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports System.IO

Public Class ApConfigIXDEZO
    Inherits ApConfig

    ''' <summary>
    ''' Both configuration-file constants hold the same file name; XML_CONFIG is the one
    ''' SQLQueryTable passes to configNodeName when it asks for the schema database location.
    ''' </summary>
    Public Const XML_CONFIG As String = "ArcHydroTools.xml"
    Public Const K_CONFIGFILENAME As String = "ArcHydroTools.xml"
    Public Const K_CHMHelpTopicPrefix As String = "::/ARCHYDRO_rtf/"
    
    Public Const K_ApCatName As String = "MiviBex"
    Public Const K_EPAXMLFUNCTIONNAME As String = "MiviBex"
    Public Const K_EPAXMLCONNECTIONSTRING As String = "ConnectionString"
    Public Const K_EPAXMLHEADER As String = "Header"
    Public Const K_EPAXMLUNIT As String = "Unit"
    Public Const K_EPAXMLCELLAREAKM2 As String = "CellAreaKm2"
    Public Const K_EPAXMLVISUALIZEMAP As String = "VisualizeMap"
    Public Const K_EPAXMLPLOTCHART As String = "PlotChart"
    Public Const K_EPAXMLSTARTCOLOR As String = "StartColor"
    Public Const K_EPAXMLMIDDLECOLOR As String = "MiddleColor"
    Public Const K_EPAXMLENDCOLOR As String = "EndColor"
    Public Const K_EPAXMLCLASSIFICATIONMETHOD As String = "ClassificationMethod"
    Public Const K_EPAXMLBREAKCOUNT As String = "BreakCount"
    Public Const K_EPAXMLUPDATELEGEND As String = "UpdateLegend"
    Public Const K_EPAXMLDISPLAYBACKGROUNDRANGE As String = "DisplayBackgroundRange"
    Public Const K_EPAXMLDISPLAYVALUEAS As String = "DisplayValueAs"
    Public Const K_EPAEXPORTLOCATION As String = "ExportLocation"
    Public Const K_EPAEXPORTFORMAT As String = "ExportFormat"
    Public Const K_EPAMAPRESOLUTION As String = "MapResolution"
    Public Const K_EPAPIECHARTHEIGHT As String = "PieChartHeight"
    Public Const K_EPAPIECHARTWIDTH As String = "PieChartWidth"
    Public Const K_EPAZOOMTOFEATURE As String = "ZoomToFeature"
    Public Const K_EPAINSERTPIECHART As String = "InsertPieChart"
    Public Const K_EPACREATERESULTTABLEONLY As String = "CreateResultTableOnly"
    Public Const K_EPASHOWPIECHARTHEADERS As String = "ShowPieChartHeaders"
    Public Const K_EPAPIECHARTXMIN As String = "PieChartXMin"
    Public Const K_EPAPIECHARTYMIN As String = "PieChartYMin"
    Public Const K_EPAPIECHARTXMAX As String = "PieChartXMax"
    Public Const K_EPAPIECHARTYMAX As String = "PieChartYMax"
    Public Const K_EPAEXTENTEXPANSIONFACTOR As String = "ExtentExpansionFactor"
    Public Const K_EPAIDFIELDNAME As String = "IDFieldName"
    Public Const K_EPAEXTENTIDFIELDNAME As String = "ExtentIDFieldName"
    Public Const K_EPASHOWSELECTED As String = "ShowSelected"
    Public Const K_EPAFILTERFEATURE As String = "FilterFeature"
    Public Const K_EPAZOOMTORELATEDFEATURE As String = "ZoomToRelatedFeature"
    Public Const K_EPAPIECHARTLEGENDMINWIDTH As String = "PieChartLegendMinWidth"
    Public Const K_EPAPIECHARTLEGENDMAXWIDTH As String = "PieChartLegendMaxWidth"
    Public Const K_EPAPIECHARTMAXOVERLAYCHECKPERCENT As String = "PieChartMaxOverlayCheckPercent"
    ''' <summary>
    ''' Registry key path under the Excel.Application ProgID whose CurVer entry names the current
    ''' Excel version.
    ''' </summary>
    Public Const K_REGEXCELKEY As String = "Excel.Application\CurVer"

    Public Const LN_AREA As String = "StudyArea"
    Public Const LN_EXTENTLAYER As String ="ExtentLayer"
    Public Const LN_MODELGRID As String = "ModelGrid"
    Public Const LN_MODELRESULT As String = "ModelResult"
    Public Const LN_SOURCECROSSREF As String = "SourceCrossRef"

    Public Const LN_DEPOSITIONTOTAL As String = "TotalDeposition"
    Public Const LN_DEPOSITIONFRACTION As String = "DepositionFraction"
    Public Const LN_PLOTVALUES As String = "GraphValues"
    Public Const LN_BATCHPLOTVALUES As String = "BatchGraphValues"
    Public Const LN_AREAINTERSECT As String = "AreaInt"

    Public Const FN_CELLID As String = "CELL_ID"
    Public Const FN_DEPOSITION As String = "CELL_VALUE"
    Public Const FN_SOURCEID As String = "SOURCE_ID"
    Public Const FN_SOURCETYPE As String = "SOURCE_TYPE"
    Public Const FN_SOURCEDESC As String = "SOURCE_NAME"
    Public Const FN_FRACTION As String = "FRACTION"
    Public Const FN_AREAFRACTION As String = "AREAFRACTION"
    Public Const FN_AREAID As String = "AREA_ID"
    ''' <summary>
    ''' These two field names are the columns of the SQL query table: GetSQLQuery filters rows on
    ''' the QueryTag column and returns the text held in the QueryString column.
    ''' </summary>
    Public Const FN_QUERYTAG As String = "QueryTag"
    Public Const FN_QUERYSTRING As String = "QueryString"
    Public Const LN_BATCHRESULTTABLE As String = "BatchResultTable"
    Public Const FN_STUDYAREAID As String = "STUDYAREAID"
    Public Const FN_STUDYAREASQKM As String = "STUDYAREASQKM"
    Public Const FN_EXTENTAREAID As String = "EXTENTAREAID"
    Public Const FN_EXTENTAREASQKM As String = "EXTENTAREASQKM"
    Public Const FN_REPORTID As String = "REPORTID"
    ''' <summary>
    ''' Report fields come in name and value pairs, for the first through seventh sources, then for
    ''' the remaining sources and the background figures.
    ''' </summary>
    Public Const FN_TOTALDEPOSITION As String = "TOTALDEPOSITION"
    Public Const FN_FIRSTSOURCENAME As String = "FIRSTSOURCENAME"
    Public Const FN_FIRSTSOURCEDEP As String = "FIRSTSOURCEDEP"
    Public Const FN_SECONDSOURCENAME As String = "SECONDSOURCENAME"
    Public Const FN_SECONDSOURCEDEP As String = "SECONDSOURCEDEP"
    Public Const FN_THIRDSOURCENAME As String = "THIRDSOURCENAME"
    Public Const FN_THIRDSOURCEDEP As String = "THIRDSOURCEDEP"
    Public Const FN_FOURTHSOURCENAME As String = "FOURTHSOURCENAME"
    Public Const FN_FOURTHSOURCEDEP As String = "FOURTHSOURCEDEP"
    Public Const FN_FIFTHSOURCENAME As String = "FIFTHSOURCENAME"
    Public Const FN_FIFTHSOURCEDEP As String = "FIFTHSOURCEDEP"
    Public Const FN_SIXTHSOURCENAME As String = "SIXTHSOURCENAME"
    Public Const FN_SIXTHSOURCEDEP As String = "SIXTHSOURCEDEP"
    Public Const FN_SEVENTHSOURCENAME As String = "SEVENTHSOURCENAME"
    Public Const FN_SEVENTHSOURCEDEP As String = "SEVENTHSOURCEDEP"
    Public Const FN_OTHERSOURCENAME As String = "OTHERSOURCESNAME"
    Public Const FN_OTHERSOURCEDEP As String = "OTHERSOURCEDEP"
    Public Const FN_BACKGROUNDNAME As String = "BACKGROUNDNAME"
    Public Const FN_BACKGROUNDVALUE As String = "BACKGROUNDVALUE"
    Public Const FN_BACKGROUNDRANGEMINNAME As String = "BACKGROUNDRANGEMINNAME"
    Public Const FN_BACKGROUNDRANGEMINVALUE As String = "BACKGROUNDRANGEMINVALUE"
    Public Const FN_BACKGROUNDRANGEMAXNAME As String = "BACKGROUNDRANGEMAXNAME"
    Public Const FN_BACKGROUNDRANGEMAXVALUE As String = "BACKGROUNDRANGEMAXVALUE"

    Public Const K_NODATA As Long = -999

    Public Const K_MODELGRIDLAYERFILE As String = "ModelGrid.lyr"
    Public Const K_EPASQLSTRINGTABLE As String = "EPASQLString"

    'Query Tags
    Public Const K_QUERY_DROP_DEPOSITIONTOTAL As String = "DropTotal"
    ''' <summary>
    ''' Each K_QUERY_ value is a tag that GetSQLQuery matches against the QueryTag column to fetch
    ''' the stored SQL text; a tag with no matching row yields Nothing.
    ''' </summary>
    Public Const K_QUERY_DROP_DEPOSITIONFRACTION As String = "DropFraction"
    Public Const K_QUERY_COMPUTETOTAL As String = "ComputeTotal"
    Public Const K_QUERY_COMPUTEFRACTION1 As String = "ComputeFraction1"
    Public Const K_QUERY_COMPUTEFRACTION2 As String = "ComputeFraction2"

    Public Const K_QUERY_SOURCE As String = "SelectSources"
    Public Const K_QUERY_BOUNDARY As String = "SelectBoundaries"
    Public Const K_QUERY_MODELBOUNDARY As String = "SelectModelBoundaries"
    Public Const K_QUERY_DEPOSITIONSET1 As String = "DepositionSet1"
    Public Const K_QUERY_DEPOSITIONSET2 As String = "DepositionSet2"
    Public Const K_QUERY_DEPOSITIONSUM1 As String = "DepositionSum1"
    Public Const K_QUERY_DEPOSITIONSUM2 As String = "DepositionSum2"
    Public Const K_QUERY_CELLIDSTRING As String = "SelectCellIDs"
    Public Const K_QUERY_DROP_AREAFRACTION As String = "DropAreaFraction"
    Public Const K_QUERY_COMPUTEAREAFRACTION As String = "ComputeAreaFraction"
    Public Const K_QUERY_COMPUTEDOMAINAREA As String = "ComputeDomainArea"

    Public Const K_QUERY_DROP_DEPOSITIONSET As String = "DropDepositionSet"
    Public Const K_QUERY_DROP_DEPOSITIONMAP As String = "DropDepositionMap"
    Public Const K_QUERY_DROP_DEPOSITIONCHART As String = "DropDepositionChart"
    Public Const K_QUERY_COMPUTEDEPOSITIONCHART As String = "ComputeDepositionChart"
    Public Const K_QUERY_COMPUTEDEPOSITIONDOMAIN As String = "ComputeDepositionDomain"
    Public Const K_QUERY_COMPUTEDEPOSITIONSOURCES As String = "ComputeDepositionSources"
    Public Const K_QUERY_SELBOUNDARY As String = "SelectedBoundary"
    Public Const K_QUERY_COMPUTEDEPOSITIONBG As String = "ComputeDepositionBackGround"
    Public Const K_QUERY_COMPUTEDEPOSITIONTOT1 As String = "ComputeDepositionTotal1"
    Public Const K_QUERY_COMPUTEDEPOSITIONTOT2 As String = "ComputeDepositionTotal2"
    Public Const K_QUERY_COMPUTEDEPOSITIONMAX As String = "ComputeDepositionMax"
    Public Const K_QUERY_COMPUTEDEPOSITIONMIN As String = "ComputeDepositionMin"
    Public Const K_QUERY_CREATEGROUPNAME As String = "CreateGroupName"
    Public Const K_QUERY_CREATEGROUPIDREF As String = "CreateGroupIDRef"
    Public Const K_QUERY_GROUPS As String = "SelectGroups"
    Public Const K_QUERY_COMPUTEGROUPIDMAX As String = "ComputeGroupIDMax"
    Public Const K_QUERY_CHECKGROUPNAME As String = "CheckGroupName"
    Public Const K_QUERY_INSERTGROUPNAME As String = "InsertGroupName"
    Public Const K_QUERY_INSERTGROUPIDREF As String = "InsertGroupIDRef"
    Public Const K_QUERY_UPDATEGROUPNAME As String = "UpdateGroupName"
    Public Const K_QUERY_DELETEGROUPNAME As String = "DeleteFromGroupName"
    Public Const K_QUERY_DELETEGROUPIDREF As String = "DeleteFromGroupIDRef"
    Public Const K_QUERY_CREATEAREAINT As String = "CreateAreaIntersect"
    Public Const K_QUERY_CHECKCELLIDAREAID As String = "CheckCellIDAreaID"
    Public Const K_QUERY_INSERTAREAINT As String = "InsertAreaInt"


    Public Const K_TABLENAME As String = "TableName"
    ''' <summary>
    ''' Cached handle to the EPASQLString table, filled the first time SQLQueryTable opens it and
    ''' shared by all callers; it stays Nothing while opening fails, so every later read tries
    ''' again.
    ''' </summary>
    Private Shared m_sqlQueryStringTable As ITable

    Public Shared frmSelectSources As frmSelectSources
    Public Shared frmGroupUnGroup As frmGroupUnGroup
    Public Shared frmConnection As frmConnection

  
    ''' <summary>
    ''' Builds an in-memory relationship between the layer's feature class (key originPK) and
    ''' foreignClass (key originFK) and shows it on the layer as a left outer join, so every feature
    ''' stays visible even where no foreign row matches.
    ''' </summary>
    Public Shared Function JoinLayerAndTable(ByVal primaryLayer As IFeatureLayer, ByVal foreignClass As IObjectClass, ByVal cardinality As esriRelCardinality, ByVal originPK As String, ByVal originFK As String) As IRelationshipClass
        Dim jc As IRelationshipClass
        Try
            Dim originClass As IObjectClass = primaryLayer.FeatureClass
            ' The relationship is named from both alias names, e.g. aliases Cells and Sources give
            ' CellsToSources; the forward and backward labels are fixed.
            jc = New MemoryRelationshipClassFactoryClass().Open(originClass.AliasName & "To" & foreignClass.AliasName, originClass, originPK, foreignClass, originFK, "forward", "backward", cardinality)
            CType(primaryLayer, IDisplayRelationshipClass).DisplayRelationshipClass(jc, esriJoinType.esriLeftOuterJoin)
            JoinLayerAndTable = jc
        Catch ex As Exception
            ' Any exception while building or displaying the join returns Nothing instead of
            ' raising, so callers must test the result before using it.
            JoinLayerAndTable = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same join as JoinLayerAndTable, but the origin is the table behind a standalone table in the
    ''' map rather than a feature layer's class; returns Nothing on any exception.
    ''' </summary>
    Public Shared Function JoinTableAndTable(ByVal primaryTable As IStandaloneTable, ByVal foreignClass As IObjectClass, ByVal cardinality As esriRelCardinality, ByVal originPK As String, ByVal originFK As String) As IRelationshipClass
        Dim jc As IRelationshipClass
        Try
            Dim originClass As IObjectClass = primaryTable.Table
            jc = New MemoryRelationshipClassFactoryClass().Open(originClass.AliasName & "To" & foreignClass.AliasName, originClass, originPK, foreignClass, originFK, "forward", "backward", cardinality)
            CType(primaryTable, IDisplayRelationshipClass).DisplayRelationshipClass(jc, esriJoinType.esriLeftOuterJoin)
            JoinTableAndTable = jc
        Catch ex As Exception
            JoinTableAndTable = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Scans the map's standalone tables and compares names case-insensitively through
    ''' CompareMethod.Text.
    ''' </summary>
    Public Shared Function ReturnStandAloneTable(ByVal map As IMap, ByVal tableName As String) As IStandaloneTable
        Dim pStandaloneTableColl As IStandaloneTableCollection
        Dim pStandaloneTable As IStandaloneTable

        pStandaloneTableColl = CType(map, IStandaloneTableCollection)
        Try
            Dim n As Integer
            ' The loop does not stop at a match, so when several tables share a name the last one
            ' is returned; with no match, or on an exception, the result is Nothing.
            For n = 0 To pStandaloneTableColl.StandaloneTableCount - 1
                pStandaloneTable = pStandaloneTableColl.StandaloneTable(n)
                If StrComp(tableName, pStandaloneTable.Name, CompareMethod.Text) = 0 Then
                    ReturnStandAloneTable = pStandaloneTable
                End If
            Next n
        Catch ex As Exception
            ReturnStandAloneTable = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passing Nothing as the relationship class clears whatever join the layer displays. Returns
    ''' False only when the cast or the call throws, for example when the layer does not implement
    ''' IDisplayRelationshipClass.
    ''' </summary>
    Public Shared Function RemoveAllJoinsLayer(ByVal featureLayer As IFeatureLayer) As Boolean
        Try
            CType(featureLayer, IDisplayRelationshipClass).DisplayRelationshipClass(Nothing, esriJoinType.esriLeftOuterJoin)
            RemoveAllJoinsLayer = True
        Catch ex As Exception
            RemoveAllJoinsLayer = False
        End Try
        Return RemoveAllJoinsLayer
    End Function

    ''' <summary>
    ''' Copies the renderer and first label class from a layer file onto pLayerIn. The layer file is
    ''' either passed in or located from fullFileName, with alternatePath as a second folder to
    ''' search.
    ''' </summary>
    Public Shared Function setLayerRenderer(ByVal pLayerIn As ILayer, ByVal fullFileName As String, Optional ByVal layerFile As IGxLayer = Nothing, Optional ByVal alternatePath As String = "") As Boolean
        Dim pTargetLayer As IGeoFeatureLayer
        Dim pSourceLayer As IGeoFeatureLayer
        Dim flyrName As String, pathName As String, baseName As String, Extension As String
        Dim exist As Boolean
        Try
            ' When no layer file object is passed, one is built from fullFileName. If that file is
            ' absent and alternatePath names an existing directory, the same file name is tried
            ' there instead.
            If layerFile Is Nothing Then
                exist = ApConfigBasic.fileExist(fullFileName)
                If exist = False AndAlso ApConfigBasic.DirExist(alternatePath, False) Then
                    ' Adds a trailing backslash only when one is missing, so fullFileName
                    ' C:\data\ModelGrid.lyr with alternatePath D:\styles is tried as
                    ' D:\styles\ModelGrid.lyr.
                    alternatePath = IIf(Right(alternatePath, 1) = "\", alternatePath, alternatePath & "\")
                    flyrName = ApConfigBasic.GetFileName(fullFileName, pathName, baseName, Extension)
                    exist = ApConfigBasic.fileExist(alternatePath & flyrName)
                    ' fullFileName switches to the alternate path even when the file is not there;
                    ' exist then stays False, so no layer file is created.
                    fullFileName = alternatePath & flyrName
                End If
                If exist Then
                    layerFile = New GxLayer
                    CType(layerFile, IGxFile).Path = fullFileName
                End If
            End If
            ' When no layer file was found, this block is skipped and the method still returns
            ' True, leaving the layer unchanged.
            If Not layerFile Is Nothing Then
                Try
                    If TypeOf pLayerIn Is FeatureLayer Then
                        pTargetLayer = CType(pLayerIn, IGeoFeatureLayer)
                        pSourceLayer = CType(layerFile.Layer, IGeoFeatureLayer)
                        ' Valid is checked so nothing is copied onto a layer whose data source
                        ' cannot be reached.
                        If pTargetLayer.Valid Then
                            ' A unique value renderer is copied only if the target's feature class
                            ' has the renderer's last value field (index FieldCount - 1). Other
                            ' renderer types are copied without any field check.
                            If TypeOf pSourceLayer.Renderer Is UniqueValueRenderer Then
                                Dim pUniqueValueRenderer As IUniqueValueRenderer = pSourceLayer.Renderer
                                Dim FieldCount As Integer = pUniqueValueRenderer.FieldCount
                                If FieldCount > 0 Then
                                    If pTargetLayer.FeatureClass.FindField(pUniqueValueRenderer.Field(FieldCount - 1)) >= 0 Then
                                        pTargetLayer.Renderer = pSourceLayer.Renderer
                                    End If
                                End If
                            Else
                                pTargetLayer.Renderer = pSourceLayer.Renderer
                            End If

                            ' Labeling is copied from the first annotation class (index 0) of each
                            ' layer. The target class is renamed Default and receives the source's
                            ' where clause, label expression and text symbol.
                            Dim pAnnoProps As IAnnotateLayerPropertiesCollection = pSourceLayer.AnnotationProperties
                            Dim targetAnnoProps As IAnnotateLayerPropertiesCollection = pTargetLayer.AnnotationProperties

                            Dim pAnnoPropsLabelEngine As IAnnotateLayerProperties
                            Dim pTargetAnnoPropsLabelEngine As IAnnotateLayerProperties
                            pAnnoProps.QueryItem(0, pAnnoPropsLabelEngine)
                            targetAnnoProps.QueryItem(0, pTargetAnnoPropsLabelEngine)
                            pTargetAnnoPropsLabelEngine.Class = "Default"
                            pTargetAnnoPropsLabelEngine.WhereClause = pAnnoPropsLabelEngine.WhereClause
                            Dim pAnnoLP As ILabelEngineLayerProperties, pTargetAnnoLP As ILabelEngineLayerProperties
                            ' These assignments need the annotation properties to also implement
                            ' ILabelEngineLayerProperties; if they do not, the cast throws and the
                            ' method returns False.
                            pAnnoLP = pAnnoPropsLabelEngine
                            pTargetAnnoLP = pTargetAnnoPropsLabelEngine
                            pTargetAnnoLP.Expression = pAnnoLP.Expression
                            pTargetAnnoLP.Symbol = pAnnoLP.Symbol

                            pTargetLayer.DisplayField = pSourceLayer.DisplayField
                            pTargetLayer.DisplayAnnotation = pSourceLayer.DisplayAnnotation
                        End If
                    Else
                        ' Layers that are not FeatureLayer objects are still cast to
                        ' IGeoFeatureLayer and receive only the renderer. A layer without that
                        ' interface throws into the inner catch.
                        pTargetLayer = CType(pLayerIn, IGeoFeatureLayer)
                        pSourceLayer = CType(layerFile.Layer, IGeoFeatureLayer)
                        pTargetLayer.Renderer = pSourceLayer.Renderer
                    End If
                Catch ex As Exception
                    ' Errors while copying are logged and end the method with False; the outer
                    ' catch covers failures while locating or opening the file.
                    Write2Log("ApConfig.setLayerRenderer: " & ex.ToString)
                    Return False
                End Try

            End If
            setLayerRenderer = True

        Catch ex As Exception
            Write2Log("ApConfig.setLayerRenderer: " & ex.ToString)
            setLayerRenderer = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a fixed six-class graduated color renderer on rendererField for values from 0 to 2.
    ''' If the layer already has a class-breaks renderer, it returns at once and keeps that
    ''' renderer. Colors run from green to red on an HSV ramp, and the ramp is registered in the
    ''' style gallery as MyCustomRamp so the renderer's UI properties can name it.
    ''' </summary>
    Public Shared Sub ClassBreaksRenderer(ByVal pMxDoc As IMxDocument, ByVal pFeatureLayer As IFeatureLayer, _
                                            ByVal rendererField As String)

        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pClassBreaksRenderer As IClassBreaksRenderer
        Dim dMinValue As Double, dMaxValue As Double, dBreakValue As Double
        Dim dRange As Double
        Dim i As Integer
        Dim pFromColor As IRgbColor, pToColor As IRgbColor
        Dim pColorRamp As IAlgorithmicColorRamp
        Dim pColor As ESRI.ArcGIS.Display.IColor
        Dim bOK As Boolean
        Dim colorRamps As IEnumColors
        Dim pSimpleFillSymbol As ISimpleFillSymbol
        Dim pStyleGallery As IStyleGallery
        Dim pStyleGalleryItem As IStyleGalleryItem
        Dim bColorFound As Boolean
        Dim penumStyleGalleryItem As IEnumStyleGalleryItem
        Dim psymbolID As Integer
        Dim classBreaksUIProperties As IClassBreaksUIProperties
        Dim pClassificationMethod As String
        Dim pRendValueFieldIndex As Integer
        Dim pGraduatedColorPropertyPage As ESRI.ArcGIS.CartoUI.IRendererPropertyPage

        Dim methodUID As UID

        Try
            dMinValue = 0.0
            dMaxValue = 2.0
            'set the range between the high and low value for the graded symbols
            dRange = dMaxValue - dMinValue
            pGeoFeatureLayer = CType(pFeatureLayer, IGeoFeatureLayer)
            pFeatureClass = pGeoFeatureLayer.FeatureClass

            pRendValueFieldIndex = pFeatureClass.FindField(rendererField)
            If TypeOf pGeoFeatureLayer.Renderer Is IClassBreaksRenderer Then Exit Sub

            pClassBreaksRenderer = New ClassBreaksRendererClass
            pClassBreaksRenderer.Field = rendererField
            pClassBreaksRenderer.BreakCount = 6

            pClassBreaksRenderer.MinimumBreak = dMinValue
            For i = 0 To 5
                ' Each step is dRange / 5 = 0.4, so with MinimumBreak 0 the six breaks are 0.4,
                ' 0.8, 1.2, 1.6, 2.0 and 2.4; the sixth class lies above the nominal maximum of 2.
                dBreakValue = dMinValue + ((dRange / 5) * (i + 1))
                pClassBreaksRenderer.Break(i) = dBreakValue
            Next i

            pFromColor = New RgbColor
            pFromColor.RGB = RGB(0, 255, 0)
            pToColor = New RgbColor
            pToColor.RGB = RGB(255, 0, 0)
            pColorRamp = New AlgorithmicColorRamp
            pColorRamp.Algorithm = esriColorRampAlgorithm.esriHSVAlgorithm
            ' Size 6 matches the six classes, so each symbol takes one ramp color in order from
            ' green to red.
            pColorRamp.Size = 6
            pColorRamp.FromColor = pFromColor
            pColorRamp.ToColor = pToColor
            pColorRamp.CreateRamp(bOK)
            colorRamps = pColorRamp.Colors

            ' Reset positions the enumerator before the first color, so each Next returns the
            ' colors from the start.
            colorRamps.Reset()
            For i = 0 To 5
                pSimpleFillSymbol = New SimpleFillSymbol
                pSimpleFillSymbol.Color = colorRamps.Next
                pClassBreaksRenderer.Symbol(i) = pSimpleFillSymbol
            Next

            pStyleGallery = New StyleGallery
            penumStyleGalleryItem = pStyleGallery.Items("Color Ramps", "", "")
            penumStyleGalleryItem.Reset()
            bColorFound = False
            pStyleGalleryItem = penumStyleGalleryItem.Next

            ' Searches the Color Ramps category for an existing MyCustomRamp, so repeated calls
            ' add it to the gallery only once.
            While Not bColorFound And Not pStyleGalleryItem Is Nothing
                bColorFound = (pStyleGalleryItem.Name = "MyCustomRamp")
                pStyleGalleryItem = penumStyleGalleryItem.Next
            End While

            If bColorFound = False Then
                pStyleGalleryItem = New StyleGalleryItem
                pStyleGalleryItem.Name = "MyCustomRamp"
                pStyleGalleryItem.Item = pColorRamp
                pStyleGallery.AddItem(pStyleGalleryItem)
            End If

            ' The UI properties refer to the gallery ramp by name and hide gaps between classes.
            classBreaksUIProperties = CType(pClassBreaksRenderer, IClassBreaksUIProperties)
            classBreaksUIProperties.ColorRamp = "MyCustomRamp"
            classBreaksUIProperties.ShowClassGaps = False


            pGeoFeatureLayer.Renderer = pClassBreaksRenderer

            'Update the TOC
            pGraduatedColorPropertyPage = New ESRI.ArcGIS.CartoUI.GraduatedColorPropertyPageClass
            ' Setting the graduated color property page ID makes the layer properties dialog open
            ' this renderer as graduated colors.
            pGeoFeatureLayer.RendererPropertyPageClassID = pGraduatedColorPropertyPage.ClassID

            ' UpdateContents refreshes the table of contents before the view is redrawn; any
            ' exception in this method ends it without a message.
            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.Refresh()

        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' Classifies DispFieldName on the layer with the chosen method and break count, colors the
    ''' classes with a three-color ramp (green, yellow, red by default) and assigns the renderer
    ''' with strMsg as the legend heading. nStep records the last stage reached and is shown in the
    ''' error box, so it tells which stage failed. Returns True only when the renderer was applied.
    ''' </summary>
    Public Shared Function SetLayerClassBreaksRenderer(ByVal pMxDoc As IMxDocument, ByVal pFeatureLayer As IFeatureLayer, _
                 ByVal DispFieldName As String, ByVal strMsg As String, _
                 ByVal nMaxValue As Double, ByVal nMinValue As Double, _
                 Optional ByVal classmethod As String = "Natural Breaks (Jenks)", _
                 Optional ByVal nBreaksCount As Integer = 10, _
                 Optional ByVal iShapeType As ESRI.ArcGIS.Geometry.esriShapeType = esriShapeType.esriShapePolygon, _
                 Optional ByVal pStartColor As ESRI.ArcGIS.Display.IRgbColor = Nothing, _
                 Optional ByVal pMiddleColor As ESRI.ArcGIS.Display.IRgbColor = Nothing, _
                 Optional ByVal pEndColor As ESRI.ArcGIS.Display.IRgbColor = Nothing) As Boolean
        Dim nStep As Integer
        Try
            nStep = 0
            'set the current value for the symbol
            Dim pGeoFeatureLayer As IGeoFeatureLayer = pFeatureLayer
            Dim pFeatureClass As IFeatureClass = pGeoFeatureLayer.FeatureClass
            Dim pClassBreaksRenderer As IClassBreaksRenderer

            nStep = 1
            Dim pCurrentRenderer As IFeatureRenderer = pGeoFeatureLayer.Renderer
            nStep = 10

            ' Missing colors are filled in before the ramp is built, so a caller may pass any
            ' subset of the three; the ramp gets one color per break.
            If pStartColor Is Nothing Then pStartColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(0, 255, 0)
            If pEndColor Is Nothing Then pEndColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0)
            If pMiddleColor Is Nothing Then pMiddleColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 255, 0)
            nStep = 20
            Dim pColorRamp As IColorRamp = ApConfigIXDEZO.CreateMultiPartColorRamp(nBreaksCount, pStartColor, pMiddleColor, pEndColor)

            If pFeatureLayer Is Nothing Then
                Return False
            End If
            nStep = 30
            If pFeatureLayer.FeatureClass Is Nothing Then
                Return False
            End If
            nStep = 40
            ' The lower limit is floored to four decimals, because Int is a floor and the fraction
            ' is truncated. For example, 1.23456 gives 1 + 2345 / 10000 = 1.2345, and -1.23456
            ' gives -2 + 0.7654 = -1.2346.
            Dim dMin As Double = (Int(nMinValue)) + (System.Math.Truncate(10000 * (nMinValue - Int(nMinValue))) / 10000)
            Dim dMax As Double
            ' The upper limit is kept when it already has at most four decimals; otherwise it is
            ' truncated and raised by 0.0001. For example, 3.14159 becomes 3.1415 + 0.0001 =
            ' 3.1416, so the rounded limits still enclose the data range.
            If nMaxValue = (Int(nMaxValue)) + (System.Math.Truncate(10000 * (nMaxValue - Int(nMaxValue))) / 10000) Then
                dMax = nMaxValue
            Else
                dMax = (Int(nMaxValue)) + (Math.Truncate(10000 * (nMaxValue - Int(nMaxValue))) / 10000) + 0.0001
            End If
            ' When both limits are exactly zero, the current renderer is left in place and the
            ' function returns False. The table of contents and the view are still refreshed
            ' below.
            If nMaxValue <> 0 Or nMinValue <> 0 Then
                ' A Nothing ramp means CreateMultiPartColorRamp failed and has already shown its
                ' message.
                If pColorRamp Is Nothing Then
                    Return False
                End If
                ' Break values come from the layer's field histogram, not from nMinValue and
                ' nMaxValue; dMin only supplies the lower bound in the first class label.
                Dim dBreaks() As Double = GetIntervalBreaks(pFeatureLayer, DispFieldName, nBreaksCount, classmethod)
                pClassBreaksRenderer = New ClassBreaksRendererClass
                ''call the function to calculate the values and set the renderer

                SetClassBreaksRendererWithClassification(pClassBreaksRenderer, DispFieldName, nBreaksCount, _
                dMax, dMin, classmethod, dBreaks, pColorRamp, "-", "0.00", 0, Nothing, _
                 iShapeType, nStep)
                ''end the function calling 

                pGeoFeatureLayer.Renderer = pClassBreaksRenderer
                'Update the TOC
                Dim pLegendInfo As ILegendInfo
                ' The renderer is read back through ILegendInfo so that the first legend group's
                ' heading shows strMsg in the table of contents.
                pLegendInfo = pGeoFeatureLayer.Renderer
                If Not pLegendInfo Is Nothing Then
                    pLegendInfo.LegendGroup(0).Heading = strMsg
                End If

                Dim pGraduatedColorPropertyPage As ESRI.ArcGIS.CartoUI.IRendererPropertyPage
                pGraduatedColorPropertyPage = New ESRI.ArcGIS.CartoUI.GraduatedColorPropertyPageClass
                pGeoFeatureLayer.RendererPropertyPageClassID = pGraduatedColorPropertyPage.ClassID
                SetLayerClassBreaksRenderer = True
            End If
            nStep = 50
            pMxDoc.UpdateContents()
            pMxDoc.ActiveView.Refresh()
        Catch ex As Exception
            SetLayerClassBreaksRenderer = False
            MsgBox("setlayerclassbreakrenderer " & ex.ToString & " linenumber " & nStep)
        End Try
    End Function

    ''' <summary>
    ''' Sets up equal-width classes between nMinValue and nMaxValue, plus a leading Missing Value
    ''' class below nMinValue. The On Error handler turns any runtime error into a False result.
    ''' </summary>
    Public Shared Function SetClassBreaksRendererWithMissingValue(ByVal pRenderer As IFeatureRenderer, ByVal sFieldName As String, _
                        ByVal nBreaksCount As Integer, ByVal nMaxValue As Double, ByVal nMinValue As Double, _
                        Optional ByVal pColorRamp As IAlgorithmicColorRamp = Nothing, _
                        Optional ByVal sSeperator As String = "-", Optional ByVal sFormat As String = "0.0000", _
                        Optional ByVal nMissingValue As Double = 0, Optional ByVal pMissingSymbol As ISymbol = Nothing, _
                        Optional ByVal iShapeType As ESRI.ArcGIS.Geometry.esriShapeType = esriShapeType.esriShapePolygon, _
                        Optional ByVal iSize As Integer = 8, _
                        Optional ByVal upRatio As Double = 0.1) As Boolean
        'This function of create Class_Breaks_Renderer for a given columns in ITable
        '/////////////////////////////////////////////////////////////////////////////////////
        'nBreaksCount: Number of breaks in the renderer EXCLUDE MissingValue. nBreaksCount+1=RendereSteps
        'nMaxValue:    Max value of the break range
        'nMinValue:    Min value of the break range
        'pColorRamp:   Default is nothing, it's up to user if they call the function to create color ramp
        'sSeperator:   "-" "To" etc..... that combined with the classified value
        'sFormat:      "0.0000" Format for the value before seperator
        'nMissingValue:It has value pass in, but for as long as Missing value is the very first and nonclassified value,
        'therefore, it will always be shown in Table of content as an Index Zero Category (nMin- range+interval*(upRatio=0)/4 ) to nMin
        'pMissingSymbol: Default value is Nothing, if user want to pass a specail pre-defined Missing_Symbol for classbreaks renderer,
        'they can do it here.
        'iShapeType: Type of features(Polygon, Polyline, Point)
        'iSize: Size use around esriShapeType.esriShapePoint object
        'upRatio: Control where the top class(Current nMax) should be( if 0.1, that means current nMax will be 1/10 of Itterval length
        ' if 1.0 means the current nMax will be 2nd Interval of last step)
        '//////////////////////////////////////////////////////////////////////////////////////////
        On Error GoTo L0
        SetClassBreaksRendererWithMissingValue = True
        ' A break count below one is raised to two, so the interval division below never divides
        ' by zero.
        If nBreaksCount < 1 Then nBreaksCount = 2
        If pColorRamp Is Nothing Then
            ' The default ramp has exactly nBreaksCount colors, matching the indexes nStep - 1
            ' used for the real classes.
            pColorRamp = ApConfigIXDEZO.CreateColorRamp(nBreaksCount)
        End If
        ' Zero is treated as "not given" and replaced by one full range below the minimum; for
        ' example, min 0 and max 10 give a missing value of -10.
        If nMissingValue = 0 Then
            nMissingValue = nMinValue - (nMaxValue - nMinValue)
        End If
        Dim pBreakValue As Double, pClassBreaksRenderer As IClassBreaksRenderer
        Dim pFillSymbol As IFillSymbol, nStep As Integer, pSimpSymbol As ISimpleMarkerSymbol
        ' The default missing symbol is a red marker of size iSize for point types, and a hollow
        ' fill with a red outline for every other shape type.
        If pMissingSymbol Is Nothing Then
            If iShapeType = esriShapeType.esriShapePoint Or iShapeType = esriShapeType.esriShapePointM Or _
                iShapeType = esriShapeType.esriShapePointZ Or iShapeType = esriShapeType.esriShapePointZM Then
                Dim pSimplePointSymbol As New SimpleMarkerSymbolClass
                pSimplePointSymbol.Color = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0)
                pSimplePointSymbol.Size = iSize
                pMissingSymbol = pSimplePointSymbol
            Else
                Dim pLineSymbol As ISimpleLineSymbol
                pLineSymbol = New SimpleLineSymbolClass
                pLineSymbol.Color = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0)
                Dim pSimplePolygonSymbol As New SimpleFillSymbolClass
                pSimplePolygonSymbol.Style = esriSimpleFillStyle.esriSFSHollow
                pSimplePolygonSymbol.Outline = pLineSymbol
                pMissingSymbol = pSimplePolygonSymbol
            End If
        End If
        pClassBreaksRenderer = pRenderer
        pClassBreaksRenderer.MinimumBreak = nMissingValue
        pClassBreaksRenderer.Field = sFieldName
        ' One extra class holds missing values, so with nBreaksCount 5 the renderer has six
        ' classes, indexes 0 to 5.
        pClassBreaksRenderer.BreakCount = nBreaksCount + 1

        For nStep = 0 To nBreaksCount
            If nStep = 0 Then
                pClassBreaksRenderer.Symbol(nStep) = pMissingSymbol
                ' The missing class ends just below nMinValue, one hundredth of the gap to
                ' nMissingValue; with min 0 and missing -10 this break is -0.1.
                pClassBreaksRenderer.Break(nStep) = nMinValue - (nMinValue - nMissingValue) / 100
                pClassBreaksRenderer.Label(nStep) = "Missing Value"
            Else
                If iShapeType = esriShapeType.esriShapePoint Or iShapeType = esriShapeType.esriShapePointM Or _
                    iShapeType = esriShapeType.esriShapePointZ Or iShapeType = esriShapeType.esriShapePointZM Then
                    pSimpSymbol = New SimpleMarkerSymbolClass
                    pSimpSymbol.Color = pColorRamp.Color(nStep - 1)
                    pSimpSymbol.Size = iSize
                    pClassBreaksRenderer.Symbol(nStep) = pSimpSymbol
                Else
                    pFillSymbol = New SimpleFillSymbolClass
                    pFillSymbol.Color = pColorRamp.Color(nStep - 1)
                    pClassBreaksRenderer.Symbol(nStep) = pFillSymbol
                End If
                ' Equal-width breaks: with min 0, max 10 and 5 breaks, steps 1 to 5 give 2, 4, 6,
                ' 8 and 10. The last is then raised by upRatio of one interval, 10 + 2 * 0.1 =
                ' 10.2, so values equal to the maximum fall inside the top class.
                pBreakValue = nMinValue + (nStep * (nMaxValue - nMinValue)) / nBreaksCount
                If nStep = nBreaksCount Then
                    pBreakValue = pBreakValue + (nMaxValue - nMinValue) / nBreaksCount * upRatio
                End If
                pClassBreaksRenderer.Break(nStep) = pBreakValue

                ' The first real class is labeled from nMinValue rather than from the
                ' missing-class break. With the numbers above, the labels are 0.0000-2.0000, then
                ' 2.0000-4.0000, up to 8.0000-10.2000.
                If nStep = 1 Then
                    pClassBreaksRenderer.Label(nStep) = Format(nMinValue, sFormat) & sSeperator & Format(pClassBreaksRenderer.Break(nStep), sFormat)
                Else
                    pClassBreaksRenderer.Label(nStep) = Format(pClassBreaksRenderer.Break(nStep - 1), sFormat) & sSeperator & Format(pClassBreaksRenderer.Break(nStep), sFormat)
                End If
            End If
        Next
        Exit Function
L0:
        SetClassBreaksRendererWithMissingValue = False
    End Function

    ''' <summary>
    ''' Applies precomputed breaks: arrBreaks(0) is the lower bound and each later element closes
    ''' one class, so n + 1 values give n classes. Each class takes the ramp color at its own index.
    ''' The UI properties record the method and each class's low break, so the layer dialog shows
    ''' the same classification.
    ''' </summary>
    Public Shared Function SetClassBreaksRendererWithClassification(ByVal pRenderer As IFeatureRenderer, _
                    ByVal sFieldName As String, ByVal nBreaksCount As Integer, _
                    ByVal nMaxValue As Double, ByVal nMinValue As Double, ByVal classmethod As String, _
                    ByVal arrBreaks() As Double, _
                    Optional ByVal pColorRamp As IColorRamp = Nothing, _
                    Optional ByVal sSeperator As String = "-", _
                    Optional ByVal sFormat As String = "0.0000", _
                    Optional ByVal nMissingValue As Double = 0, _
                    Optional ByVal pMissingSymbol As ISymbol = Nothing, _
                    Optional ByVal iShapeType As ESRI.ArcGIS.Geometry.esriShapeType = esriShapeType.esriShapePolygon, _
                    Optional ByVal iSize As Integer = 8, Optional ByVal upRatio As Double = 0.1) As Boolean
        '/////////////////////////////////////////////////////////////////////////////////////
        'pColorRamp:   Default is nothing, it's up to user if they call the function to create color ramp
        'sSeperator:   "-" "To" etc..... that combined with the classified value
        'sFormat:      "0.0000" Format for the value before seperator
        'iShapeType: Type of features(Polygon, Polyline, Point)
        'iSize: Size use around esriShapeType.esriShapePoint object
        '//////////////////////////////////////////////////////////////////////////////////////////
        Try
            SetClassBreaksRendererWithClassification = True
            Dim nStep As Integer

            ' A break count below one becomes two. The renderer's BreakCount comes from
            ' nBreaksCount while the loop length follows arrBreaks, so the two must agree.
            If nBreaksCount < 1 Then nBreaksCount = 2
            If pColorRamp Is Nothing Then
                pColorRamp = ApConfigIXDEZO.CreateColorRamp(nBreaksCount)
            End If
            Dim pBreakValue As Double
            Dim pClassBreaksRenderer As IClassBreaksRenderer
            pClassBreaksRenderer = pRenderer
            pClassBreaksRenderer.MinimumBreak = arrBreaks(0)
            pClassBreaksRenderer.Field = sFieldName
            pClassBreaksRenderer.BreakCount = nBreaksCount

            Dim pFillSymbol As IFillSymbol
            Dim pSimpSymbol As ISimpleMarkerSymbol
            Dim pCBUIProp As IClassBreaksUIProperties
            pCBUIProp = pClassBreaksRenderer
            ' The ramp is recorded under the name Custom, because the colors are set symbol by
            ' symbol rather than taken from a gallery ramp.
            pCBUIProp.ColorRamp = "Custom"
            Dim sMethod As String

            ' The four display names map to esriSystem classification ProgIDs; any other string
            ' leaves sMethod unset.
            Select Case classmethod
                Case "Natural Breaks (Jenks)"
                    sMethod = "esriSystem.NaturalBreaks"
                Case "Equal Interval"
                    sMethod = "esriSystem.EqualInterval"
                Case "Quantile"
                    sMethod = "esriSystem.Quantile"
                Case "Geometrical Interval"
                    sMethod = "esriSystem.GeometricalInterval"
            End Select

            Dim methodUID As UID
            methodUID = New UIDClass()
            methodUID.Value = sMethod
            pCBUIProp.Method = methodUID

            For nStep = 0 To arrBreaks.Length - 2
                If iShapeType = esriShapeType.esriShapePoint Or iShapeType = esriShapeType.esriShapePointM Or _
                    iShapeType = esriShapeType.esriShapePointZ Or iShapeType = esriShapeType.esriShapePointZM Then
                    pSimpSymbol = New SimpleMarkerSymbolClass
                    pSimpSymbol.Color = pColorRamp.Color(nStep)
                    pSimpSymbol.Size = iSize
                    pClassBreaksRenderer.Symbol(nStep) = pSimpSymbol
                Else
                    pFillSymbol = New SimpleFillSymbolClass
                    pFillSymbol.Color = pColorRamp.Color(nStep)
                    pFillSymbol.Outline = Nothing
                    pClassBreaksRenderer.Symbol(nStep) = pFillSymbol
                End If

                ' For example, arrBreaks 0, 1.5, 3, 6 gives upper breaks 1.5, 3 and 6 and low
                ' breaks 0, 1.5 and 3. With format 0.00 and nMinValue 0, the labels are 0.00-1.50,
                ' 1.50-3.00 and 3.00-6.00.
                pBreakValue = arrBreaks(nStep + 1)
                pClassBreaksRenderer.Break(nStep) = pBreakValue
                pCBUIProp.LowBreak(nStep) = arrBreaks(nStep)
                If nStep = 0 Then
                    pClassBreaksRenderer.Label(nStep) = Format(nMinValue, sFormat) & sSeperator & Format(pClassBreaksRenderer.Break(nStep), sFormat)
                Else
                    pClassBreaksRenderer.Label(nStep) = Format(pClassBreaksRenderer.Break(nStep - 1), sFormat) & sSeperator & Format(pClassBreaksRenderer.Break(nStep), sFormat)
                End If
            Next
            Exit Function
        Catch ex As Exception
            SetClassBreaksRendererWithClassification = False
            MsgBox("SetBreaksRenderer: " + ex.Message)
        Finally
            ' Finally also runs after Exit Function, so the ramp is released on every path,
            ' including a ramp passed in by the caller.
            If Not pColorRamp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pColorRamp)
                pColorRamp = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Builds a two-color algorithmic ramp of nSize colors, green to red in Lab LCh by default. The
    ''' default replaces both ends whenever pFromColor is Nothing, so a pToColor given alone is
    ''' discarded. An nSize of zero becomes 25.
    ''' </summary>
    Public Shared Function CreateColorRamp(ByVal nSize As Integer, Optional ByVal pFromColor As IRgbColor = Nothing, _
                Optional ByVal pToColor As RgbColor = Nothing, _
                Optional ByVal sName As String = "", _
                Optional ByVal enuAlgor As esriColorRampAlgorithm = esriColorRampAlgorithm.esriLabLChAlgorithm) As IAlgorithmicColorRamp
        Dim pColorRamp As New AlgorithmicColorRampClass, bSuccess As Boolean
        If pFromColor Is Nothing Then
            pFromColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(0, 255, 0)
            pToColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0)
        End If
        If nSize = 0 Then nSize = 25
        With pColorRamp
            .FromColor = pFromColor
            .ToColor = pToColor
            .Size = nSize
            .Algorithm = enuAlgor
            If sName <> "" Then .Name = sName
            .CreateRamp(bSuccess)
        End With
        Return pColorRamp
    End Function
    ''' <summary>
    ''' Joins two algorithmic ramps, start to middle and middle to end, into one ramp of nSize
    ''' colors; the middle color is the shared end of both parts.
    ''' </summary>
    Public Shared Function CreateMultiPartColorRamp(ByVal nSize As Integer, _
            Optional ByVal pFromColor As IRgbColor = Nothing, _
            Optional ByVal pMiddleColor As ESRI.ArcGIS.Display.RgbColor = Nothing, _
            Optional ByVal pToColor As ESRI.ArcGIS.Display.RgbColor = Nothing, _
            Optional ByVal sName As String = "", _
            Optional ByVal enuAlgor As esriColorRampAlgorithm = esriColorRampAlgorithm.esriLabLChAlgorithm) As IMultiPartColorRamp
        Try
            Dim pMultipartColorRamp As New MultiPartColorRampClass
            Dim pAlgColorRamp1 As IAlgorithmicColorRamp = New AlgorithmicColorRampClass
            Dim pAlgColorRamp2 As IAlgorithmicColorRamp = New AlgorithmicColorRampClass
            pAlgColorRamp1.FromColor = pFromColor
            ' An end color whose RGB value is 255, which is what RGB(255, 0, 0) produces for pure
            ' red, is swapped for RGB(252, 0, 0) before the ramp is built. The middle color is
            ' replaced before the second part copies it, so both parts share the same middle.
            If pAlgColorRamp1.FromColor.RGB = 255 Then
                pFromColor = New RgbColorClass
                pFromColor.RGB = CInt(RGB(252, 0, 0))
                pAlgColorRamp1.FromColor = pFromColor

            End If
            pAlgColorRamp1.ToColor = pMiddleColor
            If pAlgColorRamp1.ToColor.RGB = 255 Then
                pMiddleColor = New RgbColorClass
                pMiddleColor.RGB = CInt(RGB(252, 0, 0))
                pAlgColorRamp1.ToColor = pMiddleColor
            End If
            pAlgColorRamp2.FromColor = pMiddleColor
            pAlgColorRamp2.ToColor = pToColor
            If pAlgColorRamp2.ToColor.RGB = 255 Then
                pToColor = New RgbColorClass
                pToColor.RGB = CInt(RGB(252, 0, 0))
                pAlgColorRamp2.ToColor = pToColor
            End If
            pMultipartColorRamp.Ramp(0) = pAlgColorRamp1
            pMultipartColorRamp.Ramp(1) = pAlgColorRamp2
            pMultipartColorRamp.Size = nSize
            Dim bSuccess As Boolean = True
            pMultipartColorRamp.CreateRamp(bSuccess)
            Return pMultipartColorRamp

        Catch ex As Exception
            ' On error a message box is shown and the function returns Nothing, which
            ' SetLayerClassBreaksRenderer treats as failure whenever it needs a renderer.
            MsgBox("CreateMultiPartColorRamp: " + ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Opens the EPASQLString table lazily. The database name comes from the configuration through
    ''' the program manager, and the file is looked for in the application folder. The result is
    ''' cached in m_sqlQueryStringTable for later reads.
    ''' </summary>
    Public Shared ReadOnly Property SQLQueryTable() As ITable
        Get
            Try
                If m_sqlQueryStringTable Is Nothing Then
                    Dim utilsgen As New ApUtilsGen
                    Dim dbname As String = ApConfigWork.apProgMgr.GetSchemaDatabaseLocation(ApConfig.configNodeName(ApConfigIXDEZO.XML_CONFIG))
                    ' An empty location falls back to ArcHydroSchema.mdb; the name is appended
                    ' directly to ApConfig.AppPath, so it is relative to that folder.
                    If dbname = "" Then
                        MsgBox("dbname not set in XML. Using default.", MsgBoxStyle.OkOnly, "IXDEZO Aggregrator")
                        dbname = "ArcHydroSchema.mdb"
                    End If
                    Dim workspacename As String = ApConfig.AppPath + dbname
                    Dim pWorkspace As IWorkspace = utilsgen.OpenAccessWorkSpace(workspacename, 0)

                    ' If the helper cannot open the file, an Access workspace factory is created
                    ' from its ProgID and tried once more. That factory is released in Finally
                    ' whether or not the open worked.
                    If pWorkspace Is Nothing Then
                        Dim workspace2 As IWorkspace2 = Nothing
                        Dim workspaceFactory As IWorkspaceFactory2
                        Try
                            workspaceFactory = System.Activator.CreateInstance(System.Type.GetTypeFromProgID( _
                                    "esriDataSourcesGDB.AccessWorkspaceFactory"))
                            workspace2 = workspaceFactory.OpenFromFile(workspacename, 0)
                        Catch ex As Exception
                            MsgBox("alternate open " & ex.ToString)
                        Finally
                            If Not workspaceFactory Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(workspaceFactory)
                                workspaceFactory = Nothing
                            End If
                        End Try
                        pWorkspace = workspace2
                    End If

                    If pWorkspace Is Nothing Then
                        MsgBox("Workspace " + workspacename + " does not exist.", MsgBoxStyle.OkOnly, "IXDEZO Aggregrator")
                    Else
                        m_sqlQueryStringTable = utilsgen.OpenTable(pWorkspace, ApConfigIXDEZO.K_EPASQLSTRINGTABLE)
                    End If

                    ' The table stays Nothing after any failure, so the next read repeats the
                    ' whole lookup and shows its messages again.
                    If m_sqlQueryStringTable Is Nothing Then
                        MsgBox("Cannot open table EPASQLString in workspace " + workspacename + ".", MsgBoxStyle.OkOnly, "IXDEZO Aggregator")
                    End If
                End If
                SQLQueryTable = m_sqlQueryStringTable
            Catch ex As Exception
                MsgBox("Error SQLQueryTable: " + ex.ToString, MsgBoxStyle.OkOnly, "IXDEZO Aggregator")
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the QueryString text stored for queryTag in the given table, or Nothing when there
    ''' is no such row, the value is null, or an error occurs.
    ''' </summary>
    Public Shared Function GetSQLQuery(ByVal sqlQueryTable As ITable, ByVal queryTag As String) As String
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pQFilter As IQueryFilter
        Try
            ' If the table has no QueryString column, FindField gives -1; reading that index
            ' throws, and the error is reported in a message box.
            Dim queryStringIndex As Long = sqlQueryTable.FindField(FN_QUERYSTRING)
            Dim pField As String
            pQFilter = New QueryFilterClass
            ' Single quotes in the tag are doubled so it stays inside the SQL string literal; for
            ' example, a'b becomes 'a''b'.
            pQFilter.WhereClause = "QueryTag = '" & Replace(queryTag, "'", "''") & "'"
            pCursor = sqlQueryTable.Search(pQFilter, False)
            ' Only the first matching row is read, so when tags repeat, the first row the cursor
            ' returns wins.
            pRow = pCursor.NextRow
            If Not pRow Is Nothing Then
                Dim obj As Object = pRow.Value(queryStringIndex)
                If Not IsDBNull(obj) Then
                    pField = obj
                    GetSQLQuery = pField
                End If
            End If
            Exit Function

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, "GetSQLQuery")
        Finally
            ' The cursor is released in Finally, which also runs after Exit Function.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads the distinct values of FieldName and their counts through a table histogram,
    ''' classifies them into NumClasses with the named method, and returns the resulting ClassBreaks
    ''' array.
    ''' </summary>
    Public Shared Function GetIntervalBreaks(ByVal ClassifyLayer As ITable, ByVal FieldName As String, _
        ByVal NumClasses As Long, ByVal classmethod As String) As Double()
        Try
            Dim iClassifyGEN As IClassifyGEN

            Dim pTableHistogram As ITableHistogram
            Dim pHistogram As ESRI.ArcGIS.CartoUI.IHistogram
            pTableHistogram = New ESRI.ArcGIS.CartoUI.TableHistogramClass
            pHistogram = pTableHistogram

            pTableHistogram.Table = ClassifyLayer
            pTableHistogram.Field = FieldName

            Dim vSampleData As Object
            Dim vFrequency As Object

            pHistogram.GetHistogram(vSampleData, vFrequency)

            ' Only the four names listed are recognized. Any other name leaves iClassifyGEN
            ' Nothing, so the Classify call throws and the function returns Nothing after a
            ' message box.
            Select Case classmethod
                Case "Natural Breaks (Jenks)"
                    iClassifyGEN = New NaturalBreaks
                Case "Equal Interval"
                    iClassifyGEN = New EqualInterval
                Case "Quantile"
                    iClassifyGEN = New Quantile
                Case "Geometrical Interval"
                    iClassifyGEN = New GeometricalInterval
            End Select

            iClassifyGEN.Classify(vSampleData, vFrequency, NumClasses)
            Return iClassifyGEN.ClassBreaks


        Catch ex As Exception
            MsgBox("GetIntervalBreaks: " + ex.Message)
        End Try
    End Function

End Class
