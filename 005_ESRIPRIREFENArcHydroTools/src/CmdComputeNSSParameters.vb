' Runs, as an ArcMap command, the computation of NSS watershed parameters. It measures how much of
' each watershed polygon falls in each numbered hydrologic region and works out which parameters
' those regions need. It then lets the user pick parameters and hands layers, fields and measured
' areas to ArcHydroOp.ComputeNSSParameters. OnCreate must run first, since it stores the
' application from which OnClick reads the document, map and configuration. OnClick drives the
' flow in order: configuration checks, layer lookup through FindLayersR, region overlap, parameter
' selection, expansion into derived or lookup fields, creation of missing fields on the watershed
' feature class, layer resolution and the final call.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' The Guid attribute repeats ClassId below, and the two must stay identical because registration
''' writes this GUID into the registry key that ArcMap uses to load the command. ClassInterface None
''' means no class interface is generated, so the command is reached only through the interfaces
''' BaseCommand implements.
''' </summary>
<Guid("168d2e49-11f6-4abf-befd-d160b475a159"), _
    ClassInterface(ClassInterfaceType.None), _
    ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdComputeNSSParameters")> _
Public Class CmdComputeNSSParameters
    Inherits BaseCommand
    '/////////////////////////////////
    'Module level variables
    Dim m_application As IApplication
    ''' <summary>
    ''' Refreshed from the application at the start of each click, so it reflects the document open
    ''' at that moment.
    ''' </summary>
    Public m_pMxDoc As IMxDocument
    Public m_pMap As IMap
    Public m_pEditor As IEditor
    ''' <summary>
    ''' Assigned from ApConfigWork.apProgMgr only after the parameter and field steps. From then on
    ''' it builds the layer dialog settings and the help topic.
    ''' </summary>
    Public m_pProgmgr As ApProgworkMgr
    ''' <summary>
    ''' Built during the click from the configured help topic, or from the caption when none is
    ''' configured. It is passed to the layer dialog with a ".htm" ending.
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Set to the configuration node "NSSParams" at the start of each click. The help-topic lookup
    ''' reads its setting under this node, so the value must be set before that lookup.
    ''' </summary>
    Public K_FUNCTIONNAME As String
    'COM Registration Function(s)
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Called by COM registration, for example by regasm. It delegates to a helper that adds
        ' the class to the ArcMap command category, so the command appears among the available
        ' commands.
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Reverses RegisterFunction when the assembly is unregistered, removing the class from the
        ' same ArcMap command category.
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string are escapes. The GUID therefore ends up wrapped
        ' in single literal braces, giving a key of the form HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "168d2e49-11f6-4abf-befd-d160b475a159"
    Public Const InterfaceId As String = "95efd69f-4b05-40f1-9953-c10d97ba4ddc"
    Public Const EventsId As String = "56f908bf-7325-469a-b0e3-ba87ae1aa156"
#End Region

#Region "Class Constructor"

    ''' <summary>
    ''' Sets the category, caption, status message and tooltip that ArcMap shows for the command.
    ''' The caption also serves as the title of most message boxes raised by OnClick.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Failures here are only traced, not rethrown, so an exception cannot stop ArcMap from
        ' creating the command object.
        Try
            ' m_category, m_message, m_caption, and m_toolTip are  members of MyBase
            Me.m_category = "Arc Hydro Tools" 'localizable text 
            Me.m_caption = "Compute NSS Parameters"
            Me.m_message = Me.m_caption 'localizable text
            Me.m_toolTip = Me.m_caption 'localizable text
            ' m_name takes the runtime class name, CmdComputeNSSParameters.
            Me.m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' ArcMap passes its application object as the hook. A missing hook leaves the enabled state
    ''' untouched and stores nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Return
        End If


        ' The hook is stored before the ArcMap check. CType throws if the hook does not implement
        ' IApplication.
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Runs the whole NSS parameter workflow. Any step that fails or is cancelled ends the method,
    ''' with or without a message. Nothing is rolled back, so fields added to the watershed feature
    ''' class before a later failure remain.
    ''' </summary>
    Public Overrides Sub OnClick()

        ' These variables sit outside the Try so the Finally block can see and release whichever
        ' cursors and filters are still held when the method leaves.
        Dim dcolWatersheds As dCollection
        Dim sMsg As String
        Dim pCursor As ICursor
        Dim pRegFeatureCursor As IFeatureCursor
        Dim tmpQueryFilter As IQueryFilter
        Dim tmpSpatialfilterGDB As ISpatialFilter
        Dim pCursorGlobal As IFeatureCursor
        Dim sMsg2 As String
        Dim pLkpTable As ITable
        Dim sLookupTable As String

        Dim bProcessAllFields As Boolean
        Dim cApFields As ApFields
        Dim pNSSLayers As ApLayers
        Dim pControlLayers As ApLayers
        Dim dWRArea As Double
        Dim dcolRegionsTemp As dCollection
        Dim dcolRegions As dCollection
        Dim dThreshold As Double
        Dim iRegDex, iWatershedDex, iParamDex As Integer
        Dim lFunctionStep As Integer = 0
        Dim iSelSetToPolyCount As Integer
        ' Name of the node under ArcHydroTools.xml that holds this command's settings: the
        ' threshold, the process-all flag, the field catalogue and the control layers.
        Dim sConfigNode As String = "NSSParams"

        Try
            Dim pField As ApField
            Dim pLayer As ApLayer
            Dim sKey As Object
            Dim pArea As IArea
            Dim pWatershedPolys As IFeatureSelection
            Dim pGISParams As ApLayer
            Dim GISParametercrawler As ApField
            Dim GISRegionIDcrawler As ApField
            Dim pTable As ITable
            Dim RegioncodeCrawler As ApField
            Dim pFeature As IFeature
            Dim xmlnode As Xml.XmlNode
            Dim pNSSIDFtLayer As ApLayer
            Dim pNSSIDRegions As IFeatureClass
            Dim REGIONIDcrawler As ApField
            Dim pFtLayerNSSIDRegions As IFeatureLayer
            Dim pRow As IRow
            Dim pSelSetWatersheds As ISelectionSet
            Dim pWatershedRegionsFtLayer As ApLayer
            Dim pWatershed As IFeatureClass
            Dim pFeatureLayer As IFeatureLayer
            Dim sFieldName As String
            Dim iFindLayersR As Integer
            Dim lFieldDex As Long
            Dim iRet As Integer

            K_FUNCTIONNAME = sConfigNode

            m_pMxDoc = m_application.Document
            m_pMap = m_pMxDoc.FocusMap

            ' The framework must be loaded, and ArcHydroTools.xml is loaded on first use. The
            ' command stops silently if the framework is missing or if IsDocumentSaved reports
            ' False for the current document.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString()) Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    Call ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If


                If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", Me.m_caption, False) Then
                    Return
                End If


            Else
                Return
            End If

            ' Bit 2 of the debug level switches on this log entry; for example, a level of 3 logs
            ' it and a level of 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString() & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "")
            End If

            ' A non-empty message means the Spatial Analyst license check did not succeed. The
            ' message is shown and the command stops before any data is read.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, Me.m_caption)
                Exit Sub
            End If
            Dim sFindMsg As String = ""

            lFunctionStep = 1

            'Get parameters from the XML file here
            Dim sThresholdPct As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), sConfigNode, "RegionThresholdPct", "")
            ' The threshold defaults to 0 and is configured as a percentage. "10" becomes 0.1 and
            ' is kept, while "60" becomes 0.6 and is ignored, because only fractions below 0.5 are
            ' accepted. A missing or non-numeric value leaves 0. The result travels to the
            ' computation as PERCENTLOW.
            dThreshold = 0
            If IsNumeric(sThresholdPct) Then
                ' sThresholdPct is a String, so the quotient is stored back as text and converted
                ' again by CDbl on the next line.
                sThresholdPct = CDbl(sThresholdPct) / 100
                If CDbl(sThresholdPct) < 0.5 Then dThreshold = CDbl(sThresholdPct)
            End If
            Dim sProcessAllFields As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), sConfigNode, "PROCESSALLFIELDS", "")
            bProcessAllFields = False
            ' Any numeric value other than zero turns this on, for example "1". "0" or an empty or
            ' non-numeric value leaves it off. The flag is used only to initialise the parameter
            ' form.
            If IsNumeric(sProcessAllFields) Then bProcessAllFields = (sProcessAllFields <> 0)

            ' Second get the NSS Fields
            xmlnode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApFields[@TagName='NSSFIELDS']", "")
            lFunctionStep = 10
            ' The NSSFIELDS list is the full catalogue of parameters the user may choose from;
            ' without it the command cannot continue.
            If Not xmlnode Is Nothing Then
                'Get the NSS parameters
                cApFields = ApConfigWork.apProgMgr.GetApFields(xmlnode)
            Else
                MsgBox("Parameters not defined in the XML.")
                Exit Sub
            End If


            ' Controlling input layers
            xmlnode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), sConfigNode, "ApLayers[@TagName='CONTROLLAYERS']", "")
            ' The CONTROLLAYERS node describes the layers the command itself reads; the code below
            ' takes Watershed, NSSIDRegions and GISParameters from it by tag. Each layer is marked
            ' as a required, non-null input before FindLayersR resolves it against the map.
            pNSSLayers = ApConfigWork.apProgMgr.GetApLayers(xmlnode, "TagName")

            For Each pLayer In pNSSLayers.Values
                pLayer.ForInput = True
                pLayer.AllowNull = False
            Next


            ' FindLayersR returns 0 when the layers were found and 1 when the user cancelled,
            ' which exits silently. Any other value, including 2 on an exception, shows sFindMsg
            ' if it has text and then exits.
            iFindLayersR = FindLayersR(pNSSLayers, sFindMsg)

            If iFindLayersR <> 0 Then
                If iFindLayersR = 1 Then
                    Exit Sub ' Canceled
                Else
                    If sFindMsg <> "" Then ApConfigG.ShowMessage(sFindMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, 0, False, -1)
                    Exit Sub 'invalid parameter passing
                End If
            End If

            ' pNSSLayers is replaced by a new collection further down, so this second reference
            ' keeps the control layers for the final computation call.
            pControlLayers = pNSSLayers

            ' Get feature class of the watershed ApLayer
            pWatershedRegionsFtLayer = pNSSLayers.GetApLayerByTagName("Watershed")
            pFeatureLayer = pWatershedRegionsFtLayer.pLayer
            pWatershed = pFeatureLayer.FeatureClass
            pWatershedPolys = pFeatureLayer
            pSelSetWatersheds = pWatershedPolys.SelectionSet

            ' Process the selected watersheds, or all of them if none is selected
            iSelSetToPolyCount = pSelSetWatersheds.Count
            ' With no selection every watershed feature is processed; otherwise only the selected
            ' ones are. Both cursors are non-recycling, so each NextFeature returns a distinct
            ' feature object.
            If iSelSetToPolyCount = 0 Then
                pCursorGlobal = pWatershed.Search(Nothing, False)
            Else
                pSelSetWatersheds.Search(Nothing, False, pCursorGlobal)
            End If

            pNSSIDFtLayer = pNSSLayers.GetApLayerByTagName("NSSIDRegions")
            pFtLayerNSSIDRegions = pNSSIDFtLayer.pLayer
            pNSSIDRegions = pFtLayerNSSIDRegions.FeatureClass
            ' Field indexes must be refreshed against the actual feature class before the index
            ' properties below are read.
            pNSSIDFtLayer.Fields.UpdateFieldsIndex(pNSSIDRegions)

            REGIONIDcrawler = pNSSIDFtLayer.Fields.GetApFieldByTagName("REGIONID")
            RegioncodeCrawler = pNSSIDFtLayer.Fields.GetApFieldByTagName("HYDAREA")
            iRegDex = REGIONIDcrawler.index
            ' iRegDex points to the REGIONID column and iWatershedDex to the HYDAREA column of the
            ' NSSIDRegions feature class.
            iWatershedDex = RegioncodeCrawler.index
            ' Gathers each numeric REGIONID met by any watershed, keyed by the id itself. It later
            ' drives the GISParameters query.
            dcolRegions = New dCollection
            pFeature = pCursorGlobal.NextFeature

            ' One spatial filter serves all watersheds; only its Geometry changes per feature.
            ' Regions are matched when they intersect the watershed.
            tmpSpatialfilterGDB = New SpatialFilter
            tmpSpatialfilterGDB.GeometryField = pNSSIDRegions.ShapeFieldName
            tmpSpatialfilterGDB.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            Try

                Dim pFeature2 As IFeature
                Dim pIntPoly As IPolygon
                Dim pTopoIntersect As ITopologicalOperator
                Dim pPoly As IPolygon
                Dim pPolyIReturned As IPolygon
                Dim sID As String
                Dim sWR As String

                ' Keyed by watershed OID. Each value maps a region's HYDAREA number to its overlap
                ' area: a watershed with OID 7 that overlaps a HYDAREA 3 region by 2.5 square
                ' units gets the entry 3 -> 2.5. The collection is handed on as AREASCOL.
                dcolWatersheds = New dCollection

                Do Until pFeature Is Nothing
                    ' ShapeCopy gives a separate geometry, so using it as the topological operator
                    ' does not touch the stored shape.
                    pPoly = pFeature.ShapeCopy

                    ' get intersect for given feature with nssidregions
                    pTopoIntersect = pPoly
                    dcolRegionsTemp = New dCollection
                    ' A watershed without a shape gets no entry in dcolWatersheds at all. One with
                    ' a shape but no overlapping regions gets an empty collection.
                    If Not pPoly Is Nothing Then
                        With tmpSpatialfilterGDB
                            .Geometry = pPoly
                            'Use GDB api here to query the NSSIDRegions feature class
                            pRegFeatureCursor = pNSSIDRegions.Search(tmpSpatialfilterGDB, False)
                        End With

                        pFeature2 = pRegFeatureCursor.NextFeature

                        Do Until pFeature2 Is Nothing
                            ' Concatenating with "" turns a null value into an empty string, which
                            ' IsNumeric rejects. Regions with a missing REGIONID are therefore
                            ' skipped entirely.
                            sID = "" & pFeature2.Value(iRegDex)
                            If IsNumeric(sID) Then
                                sWR = "" & pFeature2.Value(iWatershedDex)
                                ' A region with a numeric REGIONID but a non-numeric HYDAREA still
                                ' adds its id to dcolRegions, but contributes no area.
                                If IsNumeric(sWR) Then
                                    pPolyIReturned = pFeature2.ShapeCopy
                                    ' Intersecting in two dimensions yields the polygon shared by
                                    ' the watershed and the region. Its area is in the coordinate
                                    ' units of the shapes.
                                    pIntPoly = pTopoIntersect.Intersect(pPolyIReturned, esriGeometryDimension.esriGeometry2Dimension)

                                    ' in case there is no intersection pIntPoly is nothing and we don't add it to the collection
                                    If Not pIntPoly Is Nothing Then
                                        pArea = pIntPoly
                                        dWRArea = pArea.Area
                                        ' CLng turns HYDAREA into a whole-number key, for example
                                        ' "3.0" becomes 3.
                                        dcolRegionsTemp.Add(dWRArea, CLng(sWR))
                                    End If

                                End If
                                dcolRegions.Add(sID, sID)
                            End If

                            pFeature2 = pRegFeatureCursor.NextFeature
                        Loop

                        If Not pRegFeatureCursor Is Nothing Then
                            ' Each per-watershed region cursor is released at once rather than
                            ' waiting for the garbage collector. It is cleared so the Finally
                            ' block does not release it a second time.
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pRegFeatureCursor)
                            pRegFeatureCursor = Nothing
                        End If
                        dcolWatersheds.Add(dcolRegionsTemp, pFeature.OID)
                    End If
                    pFeature = pCursorGlobal.NextFeature

                Loop

            Catch ex As Exception
                ' Rethrowing sends the error to the outer handler, which shows it and runs the
                ' cleanup.
                Throw
            End Try

            ' Both objects are released as soon as the overlap pass ends and set to Nothing, so
            ' the Finally block skips them.
            If Not pCursorGlobal Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursorGlobal)
                pCursorGlobal = Nothing
            End If

            If Not tmpSpatialfilterGDB Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(tmpSpatialfilterGDB)
                tmpSpatialfilterGDB = Nothing
            End If

            '*** GISParameters Layers
            pGISParams = pNSSLayers.GetApLayerByTagName("GISParameters")

            pTable = pGISParams.pTable
            ' As with NSSIDRegions, indexes are refreshed against the table before the
            ' GISParameter index is read.
            pGISParams.Fields.UpdateFieldsIndex(pTable)

            GISParametercrawler = pGISParams.Fields.GetApFieldByTagName("GISParameter")
            iParamDex = GISParametercrawler.index
            GISRegionIDcrawler = pGISParams.Fields.GetApFieldByTagName("REGIONID")

            lFunctionStep = 25

            ' query here for REGIONID and Parameter from GISParameters Layer
            If dcolRegions.Count > 0 Then
                tmpQueryFilter = New QueryFilter
                tmpQueryFilter.WhereClause = GISRegionIDcrawler.Name & " in (" & dcolRegions.ReturnKeysAsString(",") & ")"
                pCursor = pTable.Search(tmpQueryFilter, False)

                pRow = pCursor.NextRow

                ' Required is first cleared on each catalogue field, then set only for fields
                ' whose tag appears in the GISParameter column of the matching rows. Empty values
                ' and names not in the catalogue are ignored. Before the form opens, Required
                ' therefore marks the parameters the touched regions need.
                For Each pField In cApFields.Values
                    pField.Required = False
                Next

                Do Until pRow Is Nothing
                    sFieldName = "" & pRow.Value(iParamDex)
                    If sFieldName <> "" Then
                        pField = cApFields.GetApFieldByTagName(sFieldName)
                        If Not pField Is Nothing Then
                            pField.Required = True
                        End If

                    End If
                    pRow = pCursor.NextRow
                Loop

                If Not pCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If
                If Not tmpQueryFilter Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(tmpQueryFilter)
                    tmpQueryFilter = Nothing
                End If
            Else
                ' No numeric region overlapped any watershed, so no parameter is pre-marked as
                ' required.
                For Each pField In cApFields.Values
                    pField.Required = False
                Next

            End If

            ' Get ApFields using a GUI
            Dim _FormParameterSelection As New FormSelectParameters
            ' The form receives the catalogue with its Required marks and the process-all setting.
            ' Cancelling ends the command; otherwise the form's field collection replaces
            ' cApFields, and the next steps treat Required as the user's selection.
            _FormParameterSelection.init(cApFields, 0, bProcessAllFields)
            _FormParameterSelection.ShowDialog()

            If _FormParameterSelection.bCancelled Then
                _FormParameterSelection.Close()
                Exit Sub
            End If

            ' add selected parameters as ApFields
            cApFields = _FormParameterSelection.cApFields

            _FormParameterSelection.Close()

            ApConfigWork.apProgMgr.SetMsg(cApFields.Count & " parameters selected.")
            ' DoEvents lets ArcMap repaint, so the status message appears before the long work
            ' starts.
            System.Windows.Forms.Application.DoEvents()

            Dim pGeoProcessor As New GeoProcessor
            Dim pGPResult As IGeoProcessorResult
            Dim pDependSelectedFields As ApFields
            Dim pDependFields As ApFields
            Dim pRParamsOut As ApFields
            Dim pRParams As ApFields
            Dim Watershedcrawler As ApField
            Dim pRelatedParam As ApField
            Dim pRelatedField As ApField
            Dim parameters As IVariantArray

            pDependSelectedFields = New ApFields

            ' From here on, only Required fields count as selected.
            For Each Watershedcrawler In cApFields.Values
                If Watershedcrawler.Required Then
                    pDependSelectedFields.Add(Watershedcrawler, Watershedcrawler.TagName)
                End If
            Next

            'Next add "RelatedParams" Fields
            pDependFields = New ApFields
            ' For each selected field, any parameter listed in its RelatedParams layer that also
            ' exists in the catalogue is marked Required and queued first. The selected fields
            ' themselves are appended after these in the next loop.
            For Each pField In pDependSelectedFields.Values
                If Not pField.ApLayers Is Nothing Then
                    If Not pField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                        pLayer = pField.ApLayers.GetApLayerByTagName("RelatedParams")
                        If Not pLayer Is Nothing Then

                            For Each pRelatedParam In pLayer.Fields.Values

                                ' retrieve parameters defined in Related Params Apfields, ADD to ApField if Not already selected
                                pRelatedField = cApFields.GetApFieldByTagName(pRelatedParam.TagName)
                                If Not pRelatedField Is Nothing Then
                                    pRelatedField.Required = True
                                    pDependFields.Add(pRelatedField, pRelatedField.TagName) 'derived fields 
                                End If
                            Next

                        End If
                    End If
                End If
            Next

            For Each pField In pDependSelectedFields.Values
                pDependFields.Add(pField, pField.TagName)
            Next

            Dim pWaterShedFtLayer As ApLayer
            Dim pWaterShedFeatureLayer As IFeatureLayer
            Dim pWaterShedTable As ITable

            pWaterShedFtLayer = pNSSLayers.GetApLayerByTagName("Watershed")
            pWaterShedFeatureLayer = pWaterShedFtLayer.pLayer
            ' The watershed feature class is taken through its ITable interface so FindField can
            ' check for existing columns.
            pWaterShedTable = pWaterShedFeatureLayer.FeatureClass

            pRParamsOut = New ApFields

            Dim bFound As Boolean
            Dim pDerivedFields As ApFields
            Dim pDerivedField As ApField
            Dim pLookupParams As dCollection
            Dim pLookup As ApLayer
            Dim pValueField As ApField
            Dim pNameField As ApField
            Dim lOIDIndex As Long
            Dim lVALUEIndex As Long
            Dim pLkpCursor As ICursor
            Dim pLkpRow As IRow
            Dim sValueKey As String
            Dim sCurrentProcValue As String

            ' Expand the parameters to their derived parameters
            For Each pField In pDependFields.Values
                bFound = False
                If Not pField Is Nothing Then
                    If Not pField.ApLayers Is Nothing Then
                        If Not pField.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                            pDerivedFields = pField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                            If Not pDerivedFields Is Nothing Then
                                For Each pDerivedField In pDerivedFields.Values
                                    If Not pDerivedField Is Nothing Then
                                        pRParamsOut.Add(pDerivedField, pDerivedField.TagName)
                                        bFound = True
                                    End If
                                Next
                            End If
                        End If
                    End If

                    If Not bFound Then
                        sLookupTable = ""
                        ' The additional parameters are parsed with ";" between entries and "="
                        ' between key and value, for example "LOOKUPTABLE=<layer tag>".
                        pLookupParams = pField.GetAdditionalParams("", ";", "=", False)
                        If Not pLookupParams Is Nothing Then
                            sLookupTable = "" & pLookupParams.GetValueString("LOOKUPTABLE", "")
                        End If
                        If sLookupTable <> "" AndAlso Not pField.ApLayers Is Nothing Then
                            pLookup = pField.ApLayers.GetApLayerByTagName(sLookupTable)
                            If Not pLookup Is Nothing Then
                                ' Once a lookup layer is found, the parameter counts as handled
                                ' and is not added itself. This holds even if the table, its value
                                ' column or its rows turn out to be missing.
                                bFound = True
                                pValueField = pLookup.Fields.GetApFieldByTagName("VALUEFIELD")
                                pNameField = pLookup.Fields.GetApFieldByTagName("FIELDNAME")

                                If Not pValueField Is Nothing Then
                                    If Not ApConfigWork.pApProgMgr.pMap Is Nothing Then
                                        ' The lookup table is located in the map by the lookup
                                        ' layer's name.
                                        pLookup.pTable = ApConfigWork.pApProgMgr.pUtils.GetpTable(ApConfigWork.pApProgMgr.pMap, pLookup.Name, esriDatasetType.esriDTAny, "")
                                        pLkpTable = pLookup.pTable
                                    End If

                                    If Not pLkpTable Is Nothing Then

                                        ' lOIDIndex holds the VALUEFIELD column and lVALUEIndex
                                        ' the FIELDNAME column. FindField gives -1 for a column
                                        ' that is not there.
                                        lOIDIndex = pLkpTable.FindField(pValueField.Name)
                                        lVALUEIndex = -1

                                        'Index the NAME field so that it can be used as the name of the field
                                        If Not pNameField Is Nothing Then
                                            lVALUEIndex = pLkpTable.FindField(pNameField.Name)
                                        End If

                                        If lOIDIndex > -1 Then
                                            pLkpCursor = pLkpTable.Search(Nothing, False)

                                            pLkpRow = pLkpCursor.NextRow
                                            pDerivedFields = New ApFields

                                            ' Each lookup row becomes one derived field. A row
                                            ' with value 4 and name "FOREST" yields a field tagged
                                            ' FOREST; without a FIELDNAME column it is tagged
                                            ' VALUE_4. "VALUE_" plus the value is passed in both
                                            ' cases. Type, width, decimals and the null rule come
                                            ' from the parent parameter.
                                            Do Until pLkpRow Is Nothing
                                                sValueKey = "" & pLkpRow.Value(lOIDIndex)

                                                If lVALUEIndex > -1 Then
                                                    sCurrentProcValue = "" & pLkpRow.Value(lVALUEIndex)
                                                Else
                                                    sCurrentProcValue = "VALUE_" & sValueKey
                                                End If

                                                ' A row whose FIELDNAME is empty produces no field.
                                                If sCurrentProcValue <> "" Then
                                                    pDerivedField = New ApField
                                                    pDerivedField = pDerivedFields.Create(sCurrentProcValue, ApField.ApFieldMustExist.afFieldIsOptional,
                                                    pField.FieldType, sCurrentProcValue, "VALUE_" & sValueKey, pField.FieldWidth,
                                                    pField.Decimals, sCurrentProcValue, pField.AllowNull)

                                                    pDerivedFields.Add(pDerivedField, pDerivedField.TagName)
                                                    pRParamsOut.Add(pDerivedField, pDerivedField.TagName)
                                                End If
                                                pLkpRow = pLkpCursor.NextRow
                                            Loop


                                            ' The derived fields are stored on the parameter as a
                                            ' DerivedParams layer, the same form that the first
                                            ' branch of this loop reads.
                                            If pDerivedFields.Count > 0 Then

                                                pLayer = New ApLayer
                                                pLayer = pField.ApLayers.Create("DerivedParams", True)
                                                pLayer.Fields = pDerivedFields
                                                pField.ApLayers.Add(pLayer, pLayer.TagName)

                                            End If
                                            If Not pLkpCursor Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLkpCursor)
                                                pLkpCursor = Nothing
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If Not bFound Then
                        pRParamsOut.Add(pField, pField.TagName)
                    End If
                End If
            Next

            ' Add the missing fields to the watershed feature class
            For Each pField In pRParamsOut.Values
                If Not pField Is Nothing Then

                    lFieldDex = pWaterShedTable.FindField(pField.Name)
                    If lFieldDex < 0 Then

                        parameters = New VarArray
                        parameters.Add(pWaterShedFtLayer.FullDataPathFC)
                        parameters.Add(pField.Name)

                        ' Doubles, singles and any unlisted type become DOUBLE, with width as
                        ' precision and decimals as scale. Text uses width as length. Integers
                        ' pass width as precision. Dates need no sizes.
                        Select Case pField.FieldType
                            Case esriFieldType.esriFieldTypeDouble
                                parameters.Add("DOUBLE")
                                parameters.Add(pField.FieldWidth)
                                parameters.Add(pField.Decimals)
                                parameters.Add("")
                            Case esriFieldType.esriFieldTypeString
                                parameters.Add("TEXT")
                                parameters.Add("")
                                parameters.Add("")
                                parameters.Add(pField.FieldWidth)
                            Case esriFieldType.esriFieldTypeDate
                                parameters.Add("DATE")
                                parameters.Add("")
                                parameters.Add("")
                                parameters.Add("")
                            Case esriFieldType.esriFieldTypeInteger
                                parameters.Add("LONG")
                                parameters.Add(pField.FieldWidth)
                                parameters.Add("")
                                parameters.Add("")
                            Case esriFieldType.esriFieldTypeSmallInteger
                                parameters.Add("SHORT")
                                parameters.Add(pField.FieldWidth)
                                parameters.Add("")
                                parameters.Add("")
                            Case esriFieldType.esriFieldTypeSingle
                                parameters.Add("DOUBLE")
                                parameters.Add(pField.FieldWidth)
                                parameters.Add(pField.Decimals)
                                parameters.Add("")
                            Case Else
                                parameters.Add("DOUBLE")
                                parameters.Add(pField.FieldWidth)
                                parameters.Add(pField.Decimals)
                                parameters.Add("")
                        End Select

                        parameters.Add(pField.AliasName)
                        parameters.Add("NULLABLE")
                        parameters.Add("")
                        parameters.Add(pField.DomainName)

                        pGPResult = pGeoProcessor.Execute("AddField_management", parameters, Nothing)
                        ' A maximum severity of 2 means the tool reported an error. The command
                        ' stops there, and fields already added for earlier parameters stay on the
                        ' feature class.
                        If pGPResult.MaxSeverity >= 2 Then
                            sMsg = "Cannot create field " & pField.Name & "."
                            MsgBox(sMsg, , Me.m_caption)
                            Exit Sub
                        End If

                    End If
                End If
            Next

            Dim pGlobalDColl As dCollection
            Dim bHasStdAppliedLayers As Boolean
            Dim pParams As dCollection
            Dim sFieldWatershed As String
            Dim sLayerName As String
            Dim pApLayersTemp As ApLayers
            Dim pApLayer As ApLayer
            Dim bApplyGlobal As Boolean
            Dim _XmlCurrentNode As Xml.XmlNode
            Dim _Attributes As Xml.XmlNamedNodeMap
            Dim _Attrb As Xml.XmlAttribute

            ' Holds the global values passed to the computation; it is filled only after the layer
            ' steps below.
            pGlobalDColl = New dCollection
            bHasStdAppliedLayers = False
            ' From here, pNSSLayers collects only the layers the selected parameters read or
            ' write; the control layers stay in pControlLayers.
            pNSSLayers = New ApLayers
            pRParams = pRParamsOut

            ' Layers are chosen per required parameter. A parameter whose COMPMETHOD is not
            ' CUSTTYPE counts as standard. It gets a new grid layer named by APLAYER, or its own
            ' single layer, or an auto-created grid layer tagged with its own name. CUSTTYPE
            ' parameters contribute all their layers except RelatedParams and those flagged
            ' FORGLOBAL.
            For Each pField In pRParams.Values 'all NSS parameters: user selected and automatic
                If pField.Required Then 'parameters for NSS calculation selected by user
                    pParams = pField.GetAdditionalParams("", ";", "=", False)
                    If Not pParams Is Nothing Then
                        sFieldWatershed = CStr(pParams.GetValueString("COMPMETHOD", ""))

                        ' The comparison ignores case and surrounding spaces, so " custtype" is
                        ' treated as CUSTTYPE.
                        If Trim(UCase(sFieldWatershed)) <> "CUSTTYPE" Then
                            bHasStdAppliedLayers = True
                            sLayerName = CStr(pParams.GetValueString("APLAYER", ""))
                            If sLayerName <> "" Then
                                pLayer = pNSSLayers.Create(sLayerName, True, ApLayer.ApLayerType.alTypeGrid)
                                pNSSLayers.Add(pLayer, pLayer.TagName)
                            ElseIf Not pField.ApLayers Is Nothing Then
                                If pField.ApLayers.Count = 1 Then
                                    pApLayersTemp = pField.ApLayers
                                    If Not pApLayersTemp Is Nothing Then
                                        For Each pApLayer In pApLayersTemp.Values
                                            pApLayer.ForInput = True
                                            pNSSLayers.Add(pApLayer, pApLayer.TagName)
                                        Next
                                    End If
                                Else
                                    ' With zero or several layers on the parameter, a grid layer
                                    ' tagged with the parameter's name is created for
                                    ' auto-creation. APLAYER, DATASET and LAYERTYPE are then
                                    ' recorded in the parsed parameters.
                                    pLayer = pNSSLayers.Create(pField.TagName, True, ApLayer.ApLayerType.alTypeGrid, ApLayer.ApLayerCreation.alAutoCreate, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True, CStr(True))
                                    pParams.SetValue(pField.TagName, "APLAYER")
                                    pParams.SetValue("", "DATASET")
                                    pParams.SetValue("1", "LAYERTYPE")

                                    pNSSLayers.Add(pLayer, pLayer.TagName)
                                End If
                            End If
                        Else
                            'Add all of the layers of the custom parameter to the control layers
                            pApLayersTemp = pField.ApLayers
                            If Not pApLayersTemp Is Nothing Then
                                For Each pApLayer In pApLayersTemp.Values
                                    If Trim(UCase(pApLayer.TagName)) <> Trim(UCase("RelatedParams")) Then
                                        bApplyGlobal = False
                                        _XmlCurrentNode = pApLayer.XMLNode

                                        _Attributes = _XmlCurrentNode.Attributes
                                        If Not _Attributes Is Nothing Then
                                            ' A FORGLOBAL attribute whose text is numeric and
                                            ' equal to 1, such as "1", keeps the layer out of
                                            ' pNSSLayers.
                                            For Each _Attrb In _Attributes
                                                If Trim(UCase(_Attrb.Name)) = "FORGLOBAL" Then
                                                    If IsNumeric(_Attrb.InnerText) Then
                                                        If _Attrb.InnerText = 1 Then
                                                            bApplyGlobal = True 'set global value in ApField
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If

                                        ' Output layers of the custom parameter are allowed to be
                                        ' created if they do not exist.
                                        If pApLayer.ForInput = False Then
                                            pApLayer.CanCreate = ApLayer.ApLayerCreation.alCanCreate
                                        End If
                                        If Not bApplyGlobal Then
                                            pNSSLayers.Add(pApLayer, pApLayer.TagName)
                                        End If

                                    End If
                                Next
                            End If
                        End If
                    ElseIf Not pField.ApLayers Is Nothing AndAlso pField.ApLayers.Count = 1 Then
                        ' A parameter with no additional parameters but exactly one layer uses
                        ' that layer as input.
                        pApLayersTemp = pField.ApLayers
                        If Not pApLayersTemp Is Nothing Then
                            For Each pApLayer In pApLayersTemp.Values
                                pApLayer.ForInput = True
                                pNSSLayers.Add(pApLayer, pApLayer.TagName)
                            Next
                        End If
                    Else
                        pLayer = pNSSLayers.Create(pField.TagName, True, ApLayer.ApLayerType.alTypeGrid, ApLayer.ApLayerCreation.alAutoCreate, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True, CStr(True))
                        ' Records the new layer on the parameter; for a parameter tagged SLOPE,
                        ' the text ";APLAYER=SLOPE;RASTER=SLOPE;LAYERTYPE=1" is appended.
                        pField.AdditionalParams = pField.AdditionalParams & ";APLAYER=" & pField.TagName & ";RASTER=" & pField.TagName & ";LAYERTYPE=1"
                        pNSSLayers.Add(pLayer, pLayer.TagName)
                    End If
                End If
            Next

            Dim sSelectedParams As String
            Dim ReturnValue As Short

            sSelectedParams = ""
            ReturnValue = 0

            m_pProgmgr = ApConfigWork.apProgMgr

            ' Layers are resolved through the dialog only when some parameter needs one. The
            ' settings passed along are keyed by resource strings and give the caption, help file,
            ' help topic, help context, map element and XML path.
            If pNSSLayers.Count > 0 Then
                Dim dcolparams As dCollection
                dcolparams = New dCollection
                Dim sElementName As String

                m_pMxDoc = m_application.Document
                sElementName = m_pProgmgr.GetElementName(m_pMxDoc.FocusMap)

                'Put in some default tips
                dcolparams.Add(m_caption, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.resFormCaptionParamNote))
                m_sHelpTopic = m_pProgmgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), K_FUNCTIONNAME, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.resKeySbProgram), "")
                ' With no configured topic, the caption is used instead. ".htm" is added only when
                ' the constructed topic does not already end with it.
                m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
                m_sHelpTopic = ApConfigBasic.ConstructHelpTopic(m_sHelpTopic)

                If Not m_sHelpTopic.EndsWith(".htm") Then
                    m_sHelpTopic &= ".htm"
                End If
                dcolparams.Add(ApHydro.ApConfig.helpFileName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.resKeyHelpFile))
                dcolparams.Add(m_sHelpTopic, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.resKeySbProgram))
                dcolparams.Add(1, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.resKeyHelpContext))

                dcolparams.Add(sElementName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.resKeySbElement))
                dcolparams.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.resKeyXMLPath))

                Dim dcol As dCollection
                dcol = m_pProgmgr.GetApLayersByCollection(pNSSLayers, dcolparams)
                ' The first value of the returned collection is the resolved layer set. Nothing
                ' means the user cancelled, and the command ends without a message.
                pNSSLayers = dcol.GetValue(0)
                dcolparams = Nothing
                If pNSSLayers Is Nothing Then
                    ReturnValue = 1
                    Exit Sub
                End If

            End If

            Dim pLayerFound As ApLayer
            For Each sKey In pGlobalDColl.ReturnKeys
                If TypeOf pGlobalDColl.GetValue(sKey) Is ApLayer Then
                    pLayer = CType(pGlobalDColl.GetValue(sKey), ApLayer)
                    If pLayer.pLayer Is Nothing Then 'return the ApLayer defined for the selected parameters
                        pLayerFound = pNSSLayers.GetApLayerByTagName(pLayer.TagName)
                        pGlobalDColl.SetValue(pLayerFound, sKey)
                    End If
                End If
            Next

            ' Set the layers and tables of the parameters from the selected layers
            Dim pFieldLayers As ApLayers
            Dim pFieldLayer As ApLayer
            Dim pLayerIn As ApLayer
            ' Each required parameter's own layers receive the map layer chosen for the layer with
            ' the same tag, or its table when there is no map layer. The computation can then
            ' reach the data through the parameter.
            For Each pField In pRParams.Values
                If pField.Required Then
                    If (Not pField.ApLayers Is Nothing) AndAlso pField.ApLayers.Count > 0 Then
                        pFieldLayers = pField.ApLayers
                        For Each pFieldLayer In pFieldLayers.Values
                            pLayerIn = pNSSLayers.GetApLayerByTagName(pFieldLayer.TagName)
                            If Not pLayerIn Is Nothing Then
                                If Not pLayerIn.pLayer Is Nothing Then
                                    pFieldLayer.pLayer = pLayerIn.pLayer
                                Else
                                    pFieldLayer.pTable = pLayerIn.pTable
                                End If
                            End If
                        Next
                    End If
                End If
            Next
            'Global parameters to pass into the function to set their values
            pGlobalDColl.Add(bHasStdAppliedLayers, "HASSTANDARDPARAMS")
            pGlobalDColl.Add(dcolWatersheds, "AREASCOL")
            pGlobalDColl.Add(dThreshold, "PERCENTLOW")

            Dim swrkLocal As String
            swrkLocal = m_pProgmgr.GetProgramParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "TempLocation", "")
            pGlobalDColl.Add(swrkLocal, "TempLocation")

            iRet = ArcHydroOp.ComputeNSSParameters(pControlLayers, pNSSLayers, pGlobalDColl, ApConfig.ConfigNodeName("ArcHydroTools.xml"), Me.m_caption, sMsg2, sMsg, pRParams, ApConfigWork.pApProgMgr.pMap, False)

            ' Success is judged from the two messages filled by the computation. Any text is
            ' shown, sMsg first and sMsg2 on a new line, and it suppresses the completion message.
            If sMsg2 <> "" Then
                If sMsg <> "" Then
                    sMsg &= vbCrLf & sMsg2
                Else
                    sMsg = sMsg2
                End If
            End If
            If sMsg <> "" Then
                MsgBox(sMsg, , Me.m_caption)
                Exit Sub
            End If


            MsgBox(Me.m_caption & " successfully completed.", , Me.m_caption)

        Catch ex As Exception
            ' Any exception, including one rethrown from the overlap pass, is shown in full with
            ' its stack trace.
            MsgBox(ex.ToString, , Me.m_caption)
        Finally
            ' Releases whatever COM cursors and filters are still held after an early exit or an
            ' error. Those already released were set to Nothing and are skipped.
            If Not pCursorGlobal Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursorGlobal)
                pCursorGlobal = Nothing
            End If

            If Not pRegFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRegFeatureCursor)
                pRegFeatureCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not tmpSpatialfilterGDB Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(tmpSpatialfilterGDB)
                tmpSpatialfilterGDB = Nothing
            End If

            If Not tmpQueryFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(tmpQueryFilter)
                tmpQueryFilter = Nothing
            End If

        End Try

    End Sub

#Region "added on 7/8/06"
    ''' <summary>
    ''' Resolves the given layer descriptions against the map through ApConfig.FindApLayers and
    ''' returns its code. An exception returns 2, with the message prefixed by "FindLayers,-192".
    ''' ByRef lets a default set built here reach the caller.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        ' this is the same as FindLayers but does not have an iFCnt argument
        Dim iStartTime As Long
        iStartTime = Date.Now.Ticks

        Dim iUseCustForm As Integer
        Dim iVerify As Integer
        FindLayersR = 0
        iUseCustForm = 0
        Dim pProg As ApProgworkMgr
        Dim pApLayer As ApLayer
        Dim pApFields As ApFields
        Dim pApField As ApField
        Dim sCaption As String
        Dim sMsgPath As String
        Dim sForm As String
        Dim nCols As Integer
        Dim iGap As Integer
        Dim iMinInputWidth As Integer
        Dim iMinLabelWidth As Integer
        Dim dChar2Width As Double
        Dim iUseDescName As Integer
        Dim pForm As ApForm

        Try
            pProg = ApConfigWork.apProgMgr
            ' With no layers given, a default set is built: Watershed, WatershedPoint,
            ' NSSIDRegions requiring REGIONID and HYDAREA, and GISParameters requiring REGIONID
            ' and GISParameter.
            If cApLayers Is Nothing Then 'must start with a set of layers to find
                cApLayers = New ApLayers
                pApLayer = cApLayers.Create("Watershed", True)
                pApFields = pApLayer.Fields
                cApLayers.Add(pApLayer, pApLayer.TagName)

                pApLayer = cApLayers.Create("WatershedPoint", True)
                pApFields = pApLayer.Fields
                cApLayers.Add(pApLayer, pApLayer.TagName)

                pApLayer = cApLayers.Create("NSSIDRegions", True)
                pApFields = pApLayer.Fields()
                pApField = pApFields.Create("REGIONID", ApField.ApFieldMustExist.afFieldMustExist)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("HYDAREA", ApField.ApFieldMustExist.afFieldMustExist)
                pApFields.Add(pApField, pApField.TagName)

                cApLayers.Add(pApLayer, pApLayer.TagName)

                pApLayer = cApLayers.Create("GISParameters", True)
                pApFields = pApLayer.Fields()
                pApField = pApFields.Create("REGIONID", ApField.ApFieldMustExist.afFieldMustExist)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("GISParameter", ApField.ApFieldMustExist.afFieldMustExist)
                pApFields.Add(pApField, pApField.TagName)
                cApLayers.Add(pApLayer, pApLayer.TagName)
            End If

            sCaption = Me.m_caption
            sMsgPath = ApConfig.getExePath & ApConfigAHT.helpFileName
            sForm = Me.m_caption
            ' Values passed to FindApLayers for its form: iVerify 1, one column, a gap of 5,
            ' minimum input and label widths of 100 and 60, a character width factor of 0.8 and
            ' iUseDescName 1.
            iVerify = 1
            nCols = 1
            iGap = 5
            iMinInputWidth = 100
            iMinLabelWidth = 60
            dChar2Width = 0.8
            iUseDescName = 1
            pForm = Nothing
            ' iUseCustForm is 0, so no custom form is passed and pForm stays Nothing.
            If iUseCustForm = 0 Then
                pForm = Nothing
            End If

            FindLayersR = ApConfig.FindApLayers(cApLayers,
            ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, sCaption, sMsgPath, sForm, _
            iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm)

        Catch ex As Exception
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
        End Try
    End Function
#End Region
End Class
