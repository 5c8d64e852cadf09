' Extends the base ApHydro configuration with shared constants, settings and static helpers for
' the hydrology commands. Several helpers read their settings through the program manager held by
' ApConfigWork: FindLayers, FindApLayersDataMgr, GetLPGageLayers and GetXLSLocation read the
' ArcHydroTools.xml configuration, and ApplySymbology applies .lyr files found under the
' application folder. The map helpers find layers by name or feature class alias, searching
' top-level layers and one level of group layers. The field helpers fill a numbered collection
' with field names, and ReturnCommonFields then trims it to the names every class in a set shares.
' Shared fields such as the help file name and the trace globals hold one copy per process,
' visible to every caller.
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Display
Imports System.Xml
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports ESRI.PRIREFEN.ApFramework
Imports System.Threading
Imports ESRI.PRIREFEN

Public Class ApConfigAHT
    Inherits ApHydro.ApConfig

    Public Const LN_MAINVIEWDEM As String = "MainViewDEM"

    Public Const LN_SOURCELAYER As String = "SOURCELAYER"
    Public Const LN_TARGETLAYER As String = "TARGETLAYER"
    Public Const LN_STREAMGAGES As String = "STREAMGAGES"
    Public Const LN_GSPOLY As String = "GSPOLY"

    Public Const TB_GISPARAMETERS As String = "GISParameters"
    Public Const LN_IDREGIONS As String = "NSSIDREGIONS"

    Public Const FN_SOURCETYPE As String = "SRCTYPE"
    Public Const FN_ISBNDDONE As String = "ISBNDDONE"

    Public Const FN_WISREGIONIDFIELD As String = "REGION"
    Public Const FN_HYDAREAFIELD As String = "HYD_AREA"
    Public Const FN_REGIONID As String = "REGIONID"

    Public Const FN_NSSPARAMIDFIELD As String = "ID"
    Public Const FN_NSSPARAMFIELD As String = "Parameter"
    Public Const FN_GEOPARAMFIELD As String = "GISParameter"
    Public Const K_IGNORENODATA As String = "IGNORENODATA"
    Public Const MSG_Cancel As String = "Operation cancelled by the user!"
    Public Const CATName As String = "Arc Hydro Tools"

    Public Const K_STEPSIZE As String = "StepSize"
    Public Const K_STARTELEVATION As String = "StartElevation"
    Public Const K_DROPELEVATION As String = "DropElevation"

    Public Const TMPNAME_LINE As String = "xxriv"
    Public Const TMPNAME_POLY As String = "xxply"
    Public Const TMPNAME_POINT As String = "xxpnt"

    Public Const C_Threshold As String = "Threshold"
    ''used to qualify it is a sub type threshold not original documentation for Arc Water
    Public Const UniqueIDMgrName As String = "ApUniqueIDMgrExt.UniqueIDMgr"
    Public Const ConfigFileName As String = "ArcHydroTools.xml"
    ' The configuration file of this part's commands, under the names they use.
    Public Shared sXMLFileName As String = ConfigFileName
    Public Shared strConfig As String = ConfigFileName
    Public Shared XMLFileName As String = ConfigFileName
    Public Const XMLFILE As String = ConfigFileName

    ' ApConfig.init, answering whether the configuration is loaded afterwards.
    Public Shared Shadows Function init(ByVal pAppIn As ESRI.ArcGIS.Framework.IApplication, ByVal configFileName As String,
                                        Optional ByVal bCreateLog As Boolean = True, Optional ByVal LogFileHd As String = "Ap",
                                        Optional ByVal LogFilePath As String = "") As Boolean
        ' The base init does the loading, so it must run before XMLLoaded is asked about the same
        ' file name.
        ApHydro.ApConfig.init(pAppIn, configFileName, bCreateLog, LogFileHd, LogFilePath)
        Return XMLLoaded(configFileName)
    End Function
    Public Enum ApFieldFindFlags
        ApFlag_LayerSort = 1
    End Enum
    Public Enum DebugLevels
        dlShowDiagnostics = 2
    End Enum
    ' The codes FindApLayers returns.
    Public Enum eApFindLayers
        ApFindLayersOK = 0
        ApFindLayersCancelled = 1
        ApFindLayersError = 2
    End Enum

    ''' <summary>
    ''' K_NSSPARAMS names the function section that GetLPGageLayers and GetXLSLocation read from the
    ''' configuration.
    ''' </summary>
    Public Const K_POINTDELINEATION As String = "PointDelineation"
    Public Const K_GPBURNSTREAMSLOPE_NAME As String = "BurnStreamSlope"
    Public Const K_GPASSIGNSTREAMSLOPE_NAME As String = "AssignStreamSlope"
    Public Const K_DELINEATEFROMMULTIPLEINLETSOUTLETS As String = "DelineatefromMultipleInletsOutlets"
    Public Const K_DRAINAGEAREACHARACTERIZATION As String = "DrainageAreaCharacterization"
    Public Const K_DRAINAGEBOUNDARYCHARACTERIZATION As String = "DrainageBoundaryCharacterization"
    Public Const K_NSSPARAMS As String = "NSSParams"
    Public Const K_GPCREATEDRAINAGELINESTRUCTURES_NAME As String = "CreateDrainageLineStructures"
    Public Const K_SNAPTOLERANCENUMCELLS As String = "SnapToleranceNumCells"
    Public Const K_APFIELDS As String = "ApFields"
    Public Const K_RELATEDPARAMS As String = "RelatedParams"

    Public Const K_DERIVEDPARAMS As String = "DerivedParams"


    Public Const K_ISDEFINEDBYSLICECOUNT As String = "IsDefinedBySliceCount"
    Public Const K_SLICECOUNT As String = "SliceCount"
    Public Const K_SLICEINCREMENT As String = "SliceIncrement"
    Public Const K_EXTRUSION As String = "Extrusion"
    Public Const K_ISDEFINEDBYSLICECOUNTBND As String = "IsDefinedBySliceCountBnd"
    Public Const K_SLICECOUNTBND As String = "SliceCountBnd"
    Public Const K_SLICEINCREMENTBND As String = "SliceIncrementBnd"
    Public Const K_EXTRUSIONBND As String = "ExtrusionBnd"
    Public Const K_CHARACTEXTBND As String = "CharactExtBnd"

    Public Const K_MAXPOLYGONTOLINEFEATURES As String = "MaxPolygonToLineFeatures"
    Public Const K_FISHNETDIVIDER As String = "FishnetDivider"
    Public Const K_DEFAULTRANGE As String = "DefaultRange"

    Public Enum ApSummarizeOperation
        ApSum = 1
        ApMin = 2
        ApMax = 3
        ApAverage = 4
        ApCount = 5
        ApMedian = 6
        ApMode = 7
        ApStandardDeviation = 8
        ApWeightedAverage = 9

    End Enum

    Private Shared mHelpFileName As String = "ARCHYDRO.chm"
    ''' <summary>
    ''' Shared, so these trace settings are one copy per process, kept between calls and seen by
    ''' every command that reads them.
    ''' </summary>
    Public Shared g_SourceFieldIndex As Long
    Public Shared g_TargetFieldIndex As Long
    Public Shared g_SourceFeature As IFeature
    Public Shared g_TargetFeature As IFeature
    Public Shared g_TraceFeatureLayer As IFeatureLayer
    Public Shared g_htRelatedLayer As Hashtable

    Public Shared g_TraceUpstream As Boolean
    Public Shared g_TraceDownstream As Boolean
    Public Shared g_TraceBoth As Boolean

    Public Shared g_ShowAll As Boolean
    Public Const K_CHMHelpTopicPrefix As String = "::/ARCHYDRO_rtf/"

    ''' <summary>
    ''' FindLayers joins this file name to the executable path to build the help file path passed to
    ''' the layer dialog.
    ''' </summary>
    Public Shared Property helpFileName As String
        Get
            Return mHelpFileName
        End Get
        Set(value As String)
            mHelpFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the dialog settings, then hands the ApLayers collection to ApConfig.FindApLayers,
    ''' which fills it and returns a status such as those in eApFindLayers. Any exception becomes
    ''' status 2, ApFindLayersError, with the message in sMsg.
    ''' </summary>
    Public Shared Function FindLayers(ByRef cApLayers As ApLayers, _
                                   ByVal sHelpTopic As String, ByRef sMsg As String) As Integer

        Dim istatus As Integer = 0
        Dim iUseCustForm As Integer = 0
        'Use this for debugging 1
        'Use 0 for release
        Try
            ' Reload the preferences for this product
            Dim apProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            Dim sTitle As String = "Data Management."
            Dim sHelpFileName As String = ApConfig.getExePath & helpFileName
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 100
            Dim dChar2width As Double = 0.85
            Dim iUseDescName As Integer = 1

            Dim cDlg As ApForm = Nothing
            ' The configuration section name is taken from the full path of ArcHydroTools.xml
            ' under the executable folder.
            Dim ConfigNodeName = ApConfig.ConfigNodeName(ApConfig.getExePath & ConfigFileName)

            ' iUseCustForm is fixed at 0 above, so this branch always runs and no custom form is
            ' passed. The Else branch is reached only if that value is changed.
            If (iUseCustForm = 0) Then
                cDlg = Nothing
            Else
                cDlg = New ApUserForm
                If (iUseCustForm = 1) Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If


            End If

            istatus = ApConfig.FindApLayers(cApLayers, ConfigNodeName, sMsg, sTitle, sHelpFileName, sHelpTopic, iVerify, _
                                               iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2width, _
                                               iUseDescName, cDlg, 1)

        Catch ex As Exception 'catch external exception
            istatus = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return istatus
    End Function
    ''' <summary>
    ''' Builds the layer list from an XML ApLayers node instead of taking a ready collection, then
    ''' shows the same FindApLayers dialog. Both early exits show a message box and return 0,
    ''' because False converts to 0 for an Integer result.
    ''' </summary>
    Public Shared Function FindApLayersDataMgr(ByVal pApLayersNode As XmlNode, _
                               ByVal ConfigNodeName As String, ByRef sMsg As String, _
                               ByVal sTitle As String, ByVal sHelpFileName As String, _
                               ByVal sHelpTopic As String, _
                               Optional ByVal iVerify As Integer = 1, Optional ByVal iUseCustForm As Integer = 0, _
                               Optional ByVal nCols As Integer = 1, Optional ByVal iGap As Integer = 5, _
                               Optional ByVal iMinInputWidth As Integer = 100, Optional ByVal iMinLabelWidth As Integer = 110, _
                               Optional ByVal dChar2Width As Double = 0.75, Optional ByVal iUseDescName As Integer = 1, _
                               Optional ByVal oApForm As ApForm = Nothing) As Integer

        If pApLayersNode Is Nothing Then
            MsgBox("ApLayers node is nothing")
            Return 0
        End If

        Dim cApLayers As ApLayers
        ' Layers are keyed by their TagName attribute, so two definitions with the same tag cannot
        ' both be kept.
        cApLayers = ApConfigWork.apProgMgr.GetApLayers(pApLayersNode, "TagName")
        If cApLayers IsNot Nothing AndAlso cApLayers.Count > 0 Then
            ' Each layer is marked as an input that may be left empty, so the dialog accepts a
            ' blank entry for any of them.
            For Each aplayer As ApLayer In cApLayers.Values
                aplayer.ForInput = True
                aplayer.AllowNull = True
            Next
        Else
            MsgBox("In valid ApLayers definition node:" + ControlChars.NewLine + pApLayersNode.OuterXml)
            Return False
        End If

        Return ApConfig.FindApLayers(cApLayers, ConfigNodeName, sMsg, _
                                               sTitle, sHelpFileName, sHelpTopic, iVerify, _
                                               iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, _
                                               iUseDescName, oApForm, 1)
    End Function

    ''' <summary>
    ''' Rewrites the decimal mark to match the current culture so a later numeric conversion reads
    ''' it. Example: under a "," culture, "3.5" contains no comma, so it becomes "3,5". Under a "."
    ''' culture, "3,5" becomes "3.5".
    ''' </summary>
    Public Shared Function ParseNumberWithRegionalSettingsDelimiter(ByVal NumbertoParse As String) As String
        Try
            Dim strRegionalDecimalSeparator As String = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
            ' A string that already holds the regional separator is returned unchanged, so
            ' "1,234.5" under a "." culture keeps its comma. Cultures whose separator is neither
            ' "." nor "," get no rewrite at all.
            If InStr(NumbertoParse, strRegionalDecimalSeparator) = 0 Then
                If strRegionalDecimalSeparator = "." Then
                    If InStr(NumbertoParse, ",") > 0 Then
                        ' Replace changes every occurrence, so a string with several commas gets
                        ' several dots.
                        NumbertoParse = Replace(NumbertoParse, ",", strRegionalDecimalSeparator)

                    End If
                Else
                    If strRegionalDecimalSeparator = "," Then
                        If InStr(NumbertoParse, ".") > 0 Then
                            NumbertoParse = Replace(NumbertoParse, ".", strRegionalDecimalSeparator)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Return NumbertoParse
        End Try

        Return NumbertoParse

    End Function

    ''' <summary>
    ''' Applies the symbology stored in lyrfiles\&lt;TagName&gt;.lyr under the application path to
    ''' the map layer named by apLayer.Name. For grid layers it then adjusts the resulting renderer.
    ''' It returns False when the .lyr file is missing, when a unique-value raster has no attribute
    ''' table, or on any exception.
    ''' </summary>
    Public Shared Function ApplySymbology(ByRef apProgMgr As ApProgworkMgr, ByRef apLayer As ApLayer, Optional ByVal bComputeRasterStats As Boolean = False) As Boolean
        Try
            Dim strFileName As String = AppPath() & "lyrfiles\" & apLayer.TagName & ".lyr"
            ' A missing .lyr file is not an error: the layer simply keeps its current drawing and
            ' the caller gets False.
            If File.Exists(strFileName) = False Then
                 Return False
            End If
            Dim pGP As IGeoProcessor = New GeoProcessor
            Dim pVarA As IVariantArray
            'first need to compute the raster statistics for the grid
            If bComputeRasterStats = True Then
                pVarA = New VarArray
                ' Statistics are computed on the full data path, while the symbology tool below
                ' gets the layer name, so the tool acts on the layer in the map.
                pVarA.Add(apLayer.FullDataPathFC)
                pGP.Execute("CalculateStatistics_management", pVarA, Nothing)
            End If

            pVarA = New VarArray
            pVarA.Add(apLayer.Name)
            pVarA.Add(strFileName)
            pGP.Execute("ApplySymbologyFromLayer", pVarA, Nothing)

            If apLayer.LayerType = ApLayer.ApLayerType.GridLayer Then

                Dim pRasterLayer As IRasterLayer
                ' The raster layer is looked up again by name in the current map, because the tool
                ' changed its renderer in place.
                pRasterLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(ApConfigWork.pApProgMgr.pMap, apLayer.Name, False)
                If TypeOf (pRasterLayer.Renderer) Is RasterStretchColorRampRenderer Then
                    Dim pRasterRandomColor As IRasterStretchColorRampRenderer
                    pRasterRandomColor = pRasterLayer.Renderer
                    Dim pRasterRandomColorRamp As IRasterRenderer
                    pRasterRandomColorRamp = pRasterRandomColor
                    ' After a stretch renderer is applied, its labels are reset and the renderer
                    ' is updated so that they are computed again.
                    pRasterRandomColor.ResetLabels()
                    pRasterRandomColorRamp.Update()
                ElseIf TypeOf (pRasterLayer.Renderer) Is IRasterUniqueValueRenderer Then
                    Dim pRasterUniqueValueRenderer As IRasterUniqueValueRenderer
                    Dim pRSTAttribTable As ITable
                    pRSTAttribTable = CType(pRasterLayer.Raster, IRaster2).AttributeTable
                    If (pRSTAttribTable Is Nothing) Then
                        Return False
                    End If
                    ' One class is built per attribute table row. Example: rows with VALUE 1, 2
                    ' and 5 give classes 0, 1 and 2 under heading 0, each labelled with its value.
                    Dim iCount As Integer = pRSTAttribTable.RowCount(Nothing)

                    pRasterUniqueValueRenderer = pRasterLayer.Renderer
                    Dim pColorRamp As IColorRamp
                    pColorRamp = New RandomColorRamp
                    pColorRamp.Size = iCount
                    Dim bOK As Boolean = True
                    ' A new unique-value renderer is built rather than editing the applied one. It
                    ' keeps the color scheme from the applied renderer and is keyed on the VALUE
                    ' field.
                    Dim pRasterUniqueClassRenderer As IRasterUniqueValueRenderer = New RasterUniqueValueRenderer
                    pRasterUniqueClassRenderer.ColorScheme = pRasterUniqueValueRenderer.ColorScheme
                    pRasterUniqueClassRenderer.HeadingCount = 1
                    pRasterUniqueClassRenderer.Field = "VALUE"
                    Dim lIndex As Integer = pRSTAttribTable.FindField("VALUE")
                    'get each unique value in the grid attribute table
                    Dim vValue As Object
                    ' The cursor is read exactly RowCount times, so the loop relies on the table
                    ' row count matching the rows the cursor returns.
                    Dim pRSTCursor As ICursor = pRSTAttribTable.Search(Nothing, False)
                    For i = 0 To iCount - 1
                        vValue = pRSTCursor.NextRow().Value(lIndex)
                        ' Rows whose VALUE is not numeric get no class. The class index is still
                        ' the row's position in the table, so index numbers can skip.
                        If IsNumeric(vValue) Then
                            pRasterUniqueClassRenderer.AddValue(0, i, vValue)
                        End If
                    Next
                    pRasterLayer.Renderer = pRasterUniqueClassRenderer
                    CType(pRasterUniqueClassRenderer, IRasterRenderer).Update()
                ElseIf TypeOf (pRasterLayer.Renderer) Is IRasterClassifyColorRampRenderer Then
                    Dim pRasterClassifyRenderer As IRasterClassifyColorRampRenderer
                    pRasterClassifyRenderer = pRasterLayer.Renderer
                End If
            End If

            ' The table of contents and the active view are refreshed only on success. Early
            ' returns leave the display as it was.
            apProgMgr.pMxDoc.UpdateContents()
            apProgMgr.pMxDoc.ActiveView.Refresh()
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Joins TargetLocation, TargetDataset and the layer name into one path. Example: location
    ''' "D:\gis\", dataset "Hydro" and name "Catchment" give datapath "D:\gis\Hydro" and the result
    ''' "D:\gis\Hydro\Catchment".
    ''' </summary>
    Public Shared Function GetApLayerFullPath(ByVal ApLayer As ApLayer, ByRef datapath As String) As String

        Dim sFullPath As String = Nothing
        Try
            sFullPath = ""
            datapath = ApLayer.TargetLocation
            ' Trailing backslashes are trimmed before and after the dataset is added, so each join
            ' adds exactly one separator. Only one trailing backslash is removed each time.
            If datapath.EndsWith("\") Then
                datapath = datapath.Substring(0, datapath.Length - 1)
            End If
            Dim dataset As String
            dataset = ApLayer.TargetDataset
            ' An empty dataset leaves datapath as the bare location folder.
            If dataset <> "" Then
                datapath = datapath & "\" & dataset
            End If
            If datapath.EndsWith("\") Then
                datapath = datapath.Substring(0, datapath.Length - 1)
            End If
            Dim fname As String = ApLayer.Name
            sFullPath = datapath & "\" & fname

        Catch ex As Exception


        End Try
        ' If an exception is thrown before the join, the result is the empty string set at the
        ' start of the Try, and datapath holds whatever part had been built.
        Return sFullPath
    End Function
    ''' <summary>
    ''' Lists, for each class of the given feature type in the geometric network, the name of its
    ''' map layer. Layers are matched by the class alias through ReturnLayerByFeatureClassAliasName.
    ''' Classes with no matching layer add nothing, and errors are swallowed after any names already
    ''' added.
    ''' </summary>
    Public Shared Function AddLayersToListFromNetwork(ByVal pGN As IGeometricNetwork, _
                                                    ByVal pMap As IMap, _
                                                    ByVal FeatureType As esriFeatureType, _
                                                    ByVal lboLayers As ListBox) As Boolean
        Try
            Dim pEnumFeatureClass As IEnumFeatureClass
            pEnumFeatureClass = pGN.ClassesByType(FeatureType)

            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureClass As IFeatureClass = pEnumFeatureClass.Next
            Do Until pFeatureClass Is Nothing
                pFeatureLayer = ReturnLayerByFeatureClassAliasName(pMap, pFeatureClass.AliasName)
                If pFeatureLayer IsNot Nothing Then
                    lboLayers.Items.Add(pFeatureLayer.Name)
                End If
                pFeatureClass = pEnumFeatureClass.Next
            Loop


        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns the first feature layer whose class alias or layer name equals the given text,
    ''' ignoring case. Top-level layers and the members of top-level group layers are checked in map
    ''' order. If nothing matches, the default Nothing is returned.
    ''' </summary>
    Public Shared Function ReturnLayerByFeatureClassAliasName(ByVal pMap As IMap, _
                                                    ByVal sFeatureClassAliasName As String) As IFeatureLayer
        Try
            Dim pFeatureLayer As IFeatureLayer

            For k = 0 To pMap.LayerCount - 1
                'process group layer if the layer is a group layer
                If TypeOf pMap.Layer(k) Is IGroupLayer Then
                    Dim pCLayer As ICompositeLayer
                    pCLayer = pMap.Layer(k)
                    For m = 0 To pCLayer.Count - 1
                        If TypeOf pCLayer.Layer(m) Is IFeatureLayer Then
                            pFeatureLayer = pCLayer.Layer(m)
                            ' Members of a group are matched on feature class alias or layer name,
                            ' ignoring case. Only one level of grouping is searched. A member with
                            ' no feature class is skipped, as a top-level layer is.
                            If pFeatureLayer.FeatureClass IsNot Nothing AndAlso (UCase(pFeatureLayer.FeatureClass.AliasName) = UCase(sFeatureClassAliasName) OrElse UCase(pFeatureLayer.Name) = UCase(sFeatureClassAliasName)) Then
                                ReturnLayerByFeatureClassAliasName = pFeatureLayer
                                ' Exit For here leaves only the loop over the group's members. The
                                ' check after it ends the scan, so the first match is kept.
                                Exit For
                            End If
                        End If
                    Next
                    If ReturnLayerByFeatureClassAliasName IsNot Nothing Then Exit For
                End If
                If TypeOf pMap.Layer(k) Is IFeatureLayer Then
                    pFeatureLayer = pMap.Layer(k)
                    If pFeatureLayer.FeatureClass IsNot Nothing Then
                        ' Top-level layers use the same alias-or-name rule as group members, so a
                        ' layer can match on its display name even when its class alias differs.
                        If UCase(pFeatureLayer.FeatureClass.AliasName) = UCase(sFeatureClassAliasName) OrElse UCase(pFeatureLayer.Name) = UCase(sFeatureClassAliasName) Then
                            ReturnLayerByFeatureClassAliasName = pFeatureLayer
                            Exit For
                        End If
                    End If
                End If
            Next k


        Catch
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Appends the names of short and long integer fields to pFieldColl, numbering them on from the
    ''' collection's current count. Example: with 2 entries already present and integer fields A and
    ''' B, A gets 3 and B gets 4. Names already present are skipped, so no number is used up for
    ''' them.
    ''' </summary>
    Public Shared Function ReturnIntegerFields(ByVal pFC As IFeatureClass,
                                               ByRef pFieldColl As dCollection) As Boolean

        Try
            Dim iField As IField
            Dim iFields As IFields
            Dim i As Integer
            ' Starting from the existing count keeps the numbers running 1 to Count.
            ' ReturnCommonFields reads entries back by those numbers.
            Dim iCountF As Integer = pFieldColl.Count

            iFields = pFC.Fields
            For i = 0 To iFields.FieldCount - 1
                iField = iFields.Field(i)
                If iField.Type = esriFieldType.esriFieldTypeSmallInteger Or iField.Type = esriFieldType.esriFieldTypeInteger Then
                    If Not pFieldColl.bValueExist(iField.Name, False) Then
                        iCountF = iCountF + 1
                        pFieldColl.Add(iField.Name, iCountF)
                    End If
                End If
            Next i

            Return True

        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same numbering and duplicate rules as ReturnIntegerFields, but it also accepts single and
    ''' double precision fields.
    ''' </summary>
    Public Shared Function ReturnNumericFields(ByVal pFC As IFeatureClass,
                                               ByRef pFieldColl As dCollection) As Boolean

        Try
            Dim iField As IField
            Dim iFields As IFields
            Dim i As Integer
            Dim iCountF As Integer = pFieldColl.Count

            iFields = pFC.Fields
            For i = 0 To iFields.FieldCount - 1
                iField = iFields.Field(i)
                If (iField.Type = esriFieldType.esriFieldTypeSmallInteger Or iField.Type = esriFieldType.esriFieldTypeInteger _
                    Or iField.Type = esriFieldType.esriFieldTypeDouble Or iField.Type = esriFieldType.esriFieldTypeSingle) Then
                    If Not pFieldColl.bValueExist(iField.Name, False) Then
                        iCountF = iCountF + 1
                        pFieldColl.Add(iField.Name, iCountF)
                    End If
                End If
            Next i

            Return True

        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Walks the entries 1 to Count and drops any field name that is missing from at least one
    ''' feature class in pFCColl. Names are compared case-insensitively. With an empty pFCColl,
    ''' every field counts as common and nothing is removed.
    ''' </summary>
    Public Shared Function ReturnCommonFields(ByVal pFCColl As dCollection,
                                              ByRef pFieldColl As dCollection) As Boolean
        'Remove fields from the collection that are not common to all features classees passed in the feature class collection
        Try
            ' The count is taken once before any removal, so the loop visits the keys that existed
            ' on entry.
            Dim iCount As Integer = pFieldColl.Count
            Dim iField As IField
            Dim iFields As IFields
            Dim i As Integer
            Dim j As Integer
            Dim pFC As IFeatureClass
            Dim sFieldName As String
            Dim lFieldCount As Integer
            Dim bFieldExists As Boolean
            Dim bAllFieldsExist As Boolean
            Dim k As Integer
            For k = 1 To iCount
                bAllFieldsExist = True
                sFieldName = pFieldColl.GetValue(CStr(k))
                ' Feature classes are read from pFCColl by the string keys "1" to Count, so that
                ' collection must be numbered the same way.
                For j = 1 To pFCColl.Count
                    pFC = pFCColl.GetValue(CStr(j))
                    bFieldExists = False
                    iFields = pFC.Fields
                    For i = 0 To iFields.FieldCount - 1
                        iField = iFields.Field(i)
                        If StrComp(sFieldName, iField.Name, CompareMethod.Text) = 0 Then
                            bFieldExists = True
                            Exit For
                            'break out of this loop if the feature class does not have that field
                        End If
                    Next i
                    If bFieldExists = False Then
                        bAllFieldsExist = False
                        Exit For
                        'break out of this loop if any feature class in thec collection does not have the field
                    End If
                Next j
                If bAllFieldsExist = False Then
                    pFieldColl.RemoveByKey(k)
                End If
            Next k

            Return True

        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Adds every field of the class, whatever its type, using the same continued numbering and
    ''' duplicate skipping as the typed variants.
    ''' </summary>
    Public Shared Function ReturnFields(ByVal pFC As IFeatureClass, ByRef pFieldColl As dCollection) As Boolean
        Try
            Dim iField As IField
            Dim iFields As IFields
            Dim i As Integer
            Dim iCountF As Integer = pFieldColl.Count

            iFields = pFC.Fields
            For i = 0 To iFields.FieldCount - 1
                iField = iFields.Field(i)
                If Not pFieldColl.bValueExist(iField.Name, False) Then
                    iCountF = iCountF + 1
                    pFieldColl.Add(iField.Name, iCountF)
                End If
            Next i

            Return True

        Catch
            Return False
        End Try
    End Function
    'this is to return the fields that can be edited for a feature class
    Public Shared Function ReturnEditableFields(ByVal pFC As IFeatureClass, ByRef pFieldColl As dCollection) As Boolean
        Try
            Dim iField As IField
            Dim iFields As IFields
            Dim i As Integer
            Dim iCountF As Integer = pFieldColl.Count

            iFields = pFC.Fields
            For i = 0 To iFields.FieldCount - 1
                iField = iFields.Field(i)
                ' The ObjectID field is excluded even if it reports itself as editable, so only
                ' attribute fields a user could set are offered.
                If iField.Editable AndAlso iField.Type <> esriFieldType.esriFieldTypeOID Then
                    If Not pFieldColl.bValueExist(iField.Name, False) Then
                        iCountF = iCountF + 1
                        pFieldColl.Add(iField.Name, iCountF)
                    End If
                End If
            Next i

            Return True

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds a map layer from a name or a "Group:Layer" path that StringParser splits on ":". With
    ''' one part, it matches a group by its exact name, a group member, or a top-level layer. With
    ''' two parts, it matches a member of the named group. Names are compared case-insensitively.
    ''' </summary>
    Public Shared Function ReturnLayer(ByRef pMap As IMap, ByRef sLayerName As String) As ILayer
        Try

            Dim pLayer As ILayer = Nothing
            Dim i As Int16
            Dim j As Int16
            Dim elem As INetworkElement
            Dim pCurLayer As ILayer
            Dim pGLayer As IGroupLayer
            Dim pCLayer As ICompositeLayer
            Dim vPath() As String
            ' One part means a plain name. Example: "Streams" is looked for at any top level and
            ' inside groups, while "Water:Streams" is looked for only inside a group named
            ' "Water".
            If CShort(ApConfigBasic.StringParser(sLayerName, ":", vPath)) = 1 Then
                For i = 0 To pMap.LayerCount - 1
                    If TypeOf pMap.Layer(i) Is IGroupLayer Then
                        pGLayer = pMap.Layer(i)
                        ' A group whose own name matches is returned as the group itself, before
                        ' its members are checked.
                        If UCase(pGLayer.Name) = UCase(vPath(0)) Then
                            pLayer = pGLayer
                            Exit For  'break out the if the group layer name matched
                        End If
                        pCLayer = pGLayer
                        For j = 0 To pCLayer.Count - 1
                            ' Member and layer names are compared after GetDatasetBaseName with
                            ' "." as the separator, so a qualified name can match its short form.
                            ' Group names are compared as they stand.
                            If UCase(ApConfigWork.GetDatasetBaseName(pCLayer.Layer(j).Name, ".", "")) = UCase(ApConfigWork.GetDatasetBaseName(vPath(0), ".", "")) Then
                                pCurLayer = pCLayer.Layer(j)
                                pLayer = pCurLayer
                                Exit For  'break out the if the group layer name matched
                            End If
                        Next
                    End If
                    If TypeOf pMap.Layer(i) Is ILayer Then
                        pCurLayer = pMap.Layer(i)
                        If UCase(ApConfigWork.GetDatasetBaseName(pCurLayer.Name, ".", "")) = UCase(ApConfigWork.GetDatasetBaseName(vPath(0), ".", "")) Then
                            pLayer = pCurLayer
                            Exit For  'break out the if the group layer name matched
                        End If
                    End If
                Next
            Else
                For i = 0 To pMap.LayerCount - 1
                    If TypeOf pMap.Layer(i) Is IGroupLayer Then
                        pGLayer = pMap.Layer(i)
                        ' In the two-part form, only a group whose name equals the first part is
                        ' searched, and only for a member matching the second part. Top-level
                        ' layers are not considered.
                        If UCase(pGLayer.Name) = UCase(vPath(0)) Then
                            pCLayer = pGLayer
                            For j = 0 To pCLayer.Count - 1
                                If UCase(ApConfigWork.GetDatasetBaseName(pCLayer.Layer(j).Name, ".", "")) = UCase(ApConfigWork.GetDatasetBaseName(vPath(1), ".", "")) Then
                                    pCurLayer = pCLayer.Layer(j)
                                    pLayer = pCurLayer
                                    Exit For  'break out the if the group layer name matched
                                End If
                            Next
                        End If
                    End If
                Next
            End If
            ' With no match, pLayer is still Nothing. Any exception also gives Nothing.
            ReturnLayer = pLayer
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds an algorithmic color ramp. Example with defaults: blue (0,0,255) to red (255,0,0), 25
    ''' colors, CIELab. Because the parameters are ByRef, the defaults chosen here are written back
    ''' to the caller's variables.
    ''' </summary>
    Public Shared Function CreateColorRamp(ByRef nSize As Int16, Optional ByRef pFromColor As IRgbColor = Nothing, _
                           Optional ByRef pToColor As RgbColor = Nothing, Optional ByRef sName As String = "", _
                           Optional ByRef enuAlgor As esriColorRampAlgorithm = esriColorRampAlgorithm.esriCIELabAlgorithm) As IAlgorithmicColorRamp
        Dim createRamp As Boolean
        ' create a new IAlgorithmicColorRamp
        Dim pAlgoColorRamp As New AlgorithmicColorRamp
        ' Only the start color is tested: when it is missing, both ends are replaced, so a
        ' caller's end color is dropped in that case.
        If pFromColor Is Nothing Then
            pFromColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(0, 0, 255)
            pToColor = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0)
        End If
        ' A size of 0 becomes 25, and the caller's variable changes with it.
        If nSize = 0 Then
            nSize = 25
        End If
        With pAlgoColorRamp
            .FromColor = pFromColor
            .ToColor = pToColor
            .Size = nSize
            .Algorithm = enuAlgor
            If sName <> "" Then
                .Name = sName
            End If
            .CreateRamp(createRamp)
        End With
        Return pAlgoColorRamp
    End Function

    ''' <summary>
    ''' Reads the ApLayers child of the LPGAGEEXTR_PARAMS entry in the NSSParams section and builds
    ''' a layer collection keyed by TagName. If any step throws, the empty collection created at the
    ''' start is returned.
    ''' </summary>
    Public Shared Function GetLPGageLayers() As ApLayers
        Dim xNode As XmlNode
        Dim c As New ApFramework.ApLayers
        Try
            Dim xNodetmp As XmlNode
            xNodetmp = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(ConfigFileName), _
                          K_NSSPARAMS, "LPGAGEEXTR_PARAMS", "", "")

            xNode = ApConfigWork.pApProgMgr.XMLMgr.GetChildNodeByName(xNodetmp, "ApLayers", True)

            c = ApConfigWork.pApProgMgr.GetApLayers(xNode, "TagName")

        Catch
        End Try
        Return c
    End Function
    ''' <summary>
    ''' Resolves the workbook path from two configuration entries, a location and a file name, in
    ''' the given function section. When the file name entry is empty, it falls back to
    ''' RegressionCalculator.xls for the default key and to FF.xls for any other key.
    ''' </summary>
    Public Shared Function GetXLSLocation(ByVal pProgmgr As ApProgworkMgr, Optional ByVal FUNCTIONNAME As String = ApConfigAHT.K_NSSPARAMS, Optional ByVal ExcelLocation As String = "EXCELDOCLOCATION", Optional ByVal ExcelFilename As String = "EXCELDOCNAME") As String

        Dim rpath As String()
        Dim rname As String
        Dim xlsLocation As String = pProgmgr.GetFunctionParam(ApConfig.ConfigNodeName(ConfigFileName), _
             FUNCTIONNAME, ExcelLocation, "", "")
        rname = pProgmgr.GetFunctionParam(ApConfig.ConfigNodeName(ConfigFileName), _
            FUNCTIONNAME, ExcelFilename, "", "")
        If rname = "" Then

            If ExcelFilename = "EXCELDOCNAME" Then  ' change out for eht parameters from teh table
                rname = "RegressionCalculator.xls"

            Else
                rname = "FF.xls"
            End If

        End If

        ' From here on, runtime errors are skipped rather than raised, so Dir on a malformed path
        ' does not stop the method.
        On Error Resume Next

        ' An empty location means the default file in the application folder. Example: an
        ' application path of "D:\app" gives "D:\app\RegressionCalculator.xls".
        If xlsLocation = "" Then
            xlsLocation = ApConfig.AppPath()
            xlsLocation = IIf(Right(xlsLocation, 1) = "\", xlsLocation, xlsLocation & "\")
            xlsLocation = xlsLocation & rname
        Else
            ' Dir returns an empty string when nothing exists at that path. A location that is not
            ' found as given is retried relative to the application folder. If it is not found
            ' there either, the default file name in that folder is used.
            If Trim(Dir(xlsLocation)) = "" Then
                Dim pth As String = ApConfig.AppPath()
                pth = IIf(Right(pth, 1) = "\", pth, pth & "\")
                If Trim(Dir(pth & xlsLocation)) = "" Then
                    xlsLocation = pth & rname
                Else
                    xlsLocation = pth & xlsLocation
                End If
            End If
        End If
        Return xlsLocation
    End Function
End Class
