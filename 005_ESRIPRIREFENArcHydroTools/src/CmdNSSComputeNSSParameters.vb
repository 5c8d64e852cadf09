' An ArcMap command that gathers watershed basin characteristics for a set of regions. When
' clicked, it loads the tool configuration, checks the Spatial Analyst license and validates the
' control layers through FindLayersR. It then intersects each watershed polygon (the selected
' ones, or all when none are selected) with the region polygons to record overlap areas and the
' region IDs touched. Those IDs pick the parameter fields to preselect in a dialog. The chosen
' fields are expanded with related and lookup-derived fields, missing fields are added to the
' watershed feature class, and the input layers they need are resolved. Everything is then handed
' to ExtractParams.ComputeNSSParameters. OnCreate must run with a valid hook first, because
' OnClick reads the document through the stored application.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.ADF.COMSupport
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ArcGis
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor

Imports ESRI.ArcGIS.Framework ' COM classes
Imports ESRI.ArcGIS.Display ' TextSymbolClass
Imports ESRI.ArcGIS.Geodatabase ' IObjectClassInfo2
Imports ESRI.ArcGIS.Geometry ' IPoint
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

''' <summary>
''' The three GUIDs in this attribute are the same values as the ClassId, InterfaceId and EventsId
''' constants below, so a change to one must be made to the other.
''' </summary>
<ComClass("168d2e49-11f6-4abf-befd-d160b475a159", "95efd69f-4b05-40f1-9953-c10d97ba4ddc", "56f908bf-7325-469a-b0e3-ba87ae1aa156"), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdComputeNSSParameters")> _
Public Class CmdNSSComputeNSSParameters
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' Refreshed from the application's document at the start of each click and again before layer
    ''' resolution.
    ''' </summary>
    Public m_pMxDoc As IMxDocument
    Public m_pMap As IMap
    Public m_pEditor As IEditor

    ''' <summary>
    ''' Assigned from ApConfigWork.apProgMgr just before the required input layers are resolved, and
    ''' used for help-topic, element-name and program-parameter lookups after that.
    ''' </summary>
    Public m_pProgmgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Built from the function's help parameter in the configuration, falls back to the caption,
    ''' and is always given a ".htm" ending before it is passed to the layer resolver.
    ''' </summary>
    Private m_sHelpTopic As String

    ''' <summary>
    ''' Set to "NSSParams" at the start of every click. It is the function key used for each
    ''' GetFunctionParam and GetFunctionParamNode lookup in ArcHydroTools.xml, so it must be set
    ''' before those calls.
    ''' </summary>
    Public K_FUNCTIONNAME As String
    ''' <summary>
    ''' These values must match the GUIDs in the ComClass attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "168d2e49-11f6-4abf-befd-d160b475a159"
    Public Const InterfaceId As String = "95efd69f-4b05-40f1-9953-c10d97ba4ddc"
    Public Const EventsId As String = "56f908bf-7325-469a-b0e3-ba87ae1aa156"

    ''' <summary>
    ''' Stored by OnCreate. OnClick reads the document from it without a null check, so a click
    ''' before a non-Nothing hook was supplied would fail in the outer handler.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication


    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call -
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call -
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    '''  Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are String.Format escapes, so a GUID g becomes
        ' "HKEY_CLASSES_ROOT\CLSID\{g}", the key MxCommands uses to register the class in ArcMap's
        ' command category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    '''  Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Same key format as registration, so unregistering removes exactly the category entry
        ' that registration wrote.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Fills the BaseCommand placement fields. The name comes from the runtime type name, which
    ''' keeps it unique among commands of different classes.
    ''' </summary>
    Public Sub New()
        Try
            'Used to work with command placement on menu/toolbar
            'Category:
            m_category = "Arc Hydro Tools"
            'Caption
            m_caption = "Compute NSS Parameters"
            'Message
            m_message = m_caption
            'ToolTip
            m_toolTip = m_caption
            'Name - must be unique string:
            m_name = Me.GetType.Name 'classname
        Catch exc As Exception
            ' A failure here is only traced, so the command is still created with whichever
            ' captions were set before the error.
            Trace.WriteLine(exc.Message)
        End Try
    End Sub


    'Used by the ArcGIS run-time environment to enable (disable) the command
    Public Overrides Sub OnCreate(ByVal hook As Object)
        'This property is called once when your command is created
        ' at run time. The hook argument is the object with which 
        ' you can access the ArcGIS application. You need to give
        ' this object a public scope because it is not passed
        ' into any other methods. Hold onto the Application object that is passed in.

        If (Not hook Is Nothing) Then
            ' The hook is kept even for non-ArcMap hosts, but the command is enabled only when the
            ' hook also implements IMxApplication. With a Nothing hook, m_enabled keeps the
            ' base-class value.
            Me.m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
            'Disable if it is not ArcMap
            If (TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication) Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    'Used by the ArcGIS run-time environment to fire the command

    Public Overrides Sub OnClick()
        ' Collects, in turn, the license message, a field-creation error and the message returned
        ' by ComputeNSSParameters. Any non-empty value ends the run with that text instead of the
        ' success message.
        Dim sMsg As String
        ' Cursors and filters are declared outside the Try so the Finally block can release
        ' whichever of them are still held when an exception escapes.
        Dim oWshdFCur As IFeatureCursor
        Dim pSpatFilt As ISpatialFilter
        Dim pID_Region_FCur As IFeatureCursor
        Dim qf As IQueryFilter
        Dim pCur As ICursor
        Try
            K_FUNCTIONNAME = "NSSParams" 'This is actual Arc Hydro Function 

            m_pMxDoc = m_application.Document
            m_pMap = m_pMxDoc.FocusMap

            'load framework and exit
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Return
            ' The configuration file is initialized only when it is not loaded yet, so repeated
            ' clicks reuse the loaded settings.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If

            ' Bit 2 of the debug level gates this log line. For example, level 3 logs it and level
            ' 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then _
                ApConfig.Write2Log(Me.GetType().ToString + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            ' The helper leaves sMsg empty when Spatial Analyst is available. Any text it returns
            ' is shown and stops the command before any layer is touched.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If Not (sMsg = "") Then
                MsgBox(sMsg, vbInformation, m_caption)
                Exit Sub
            End If
            Dim sAllField As String = ""
            Dim sLayersMsg As String = ""
            ' The threshold is configured as a percent and kept only below one half. For example,
            ' "5" becomes 0.05 and is kept, "60" becomes 0.6 and is dropped, leaving 0.0. A
            ' non-numeric value also leaves 0.0. The value is later passed on as PERCENTLOW.
            Dim sGISParamTag As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), K_FUNCTIONNAME, "RegionThresholdPct", "", "")
            Dim dRegThresholdPct As Double = 0.0
            If IsNumeric(sGISParamTag) Then
                ' Because sGISParamTag is a String, the fraction is stored back as text under
                ' Option Strict Off and converted again by CDbl on the next line.
                sGISParamTag = CDbl(sGISParamTag) / 100 'input as percent value, convert to fraction
                If CDbl(sGISParamTag) < 0.5 Then dRegThresholdPct = CDbl(sGISParamTag)
            End If
            ' Any numeric value other than zero turns on the form's process-all-fields mode. An
            ' empty or non-numeric value leaves it off.
            sGISParamTag = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), K_FUNCTIONNAME, "PROCESSALLFIELDS", "", "")
            Dim bProcessAllFields As Boolean = False
            If IsNumeric(sGISParamTag) Then
                bProcessAllFields = CDbl(sGISParamTag) <> 0
            End If
            Dim nCustomFields As XmlNode
            Dim cApFields As ApFields
            ' The NSSFIELDS field list defines every parameter the user can pick. Without it
            ' nothing can be computed, so the command stops with a message.
            nCustomFields = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApFields[@TagName='NSSFIELDS']", "", "")
            If (Not nCustomFields Is Nothing) Then
                cApFields = ApConfigWork.apProgMgr.GetApFields(nCustomFields)
            Else
                MsgBox("Parameters not defined in the XML.", vbOKOnly, m_caption)
                Exit Sub
            End If

            Dim nControlLayers As XmlNode
            Dim cApLayers As ApLayers
            ' Every control layer is marked as required input that may not be left empty, so
            ' FindLayersR makes the user supply each of them.
            nControlLayers = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), K_FUNCTIONNAME, "ApLayers[@TagName='CONTROLLAYERS']", "", "")
            cApLayers = ApConfigWork.apProgMgr.GetApLayers(nControlLayers, "TagName")
            For Each oApLayer As ApLayer In cApLayers.Values
                oApLayer.ForInput = True
                oApLayer.AllowNull = False
            Next

            ' FindLayersR returns what ApConfig.FindApLayers returns, or 2 on an exception. Only 0
            ' continues. The result 1 exits with no message, and any other value shows the
            ' collected layer message.
            Select Case FindLayersR(cApLayers, sLayersMsg)
                Case 1 'if one is missing, just exit
                Case 0

                    ' This is a second reference to the same collection, not a copy. cApLayers is
                    ' later replaced by a new collection of parameter layers, and this reference
                    ' keeps the control layers for ComputeNSSParameters.
                    Dim oAplayers_new As ApLayers
                    oAplayers_new = cApLayers
                    Dim pWshdLayer As IFeatureLayer

                    pWshdLayer = cApLayers.GetApLayerByTagName("Watershed").pLayer
                    Dim pWshdFCl As IFeatureClass
                    pWshdFCl = pWshdLayer.FeatureClass
                    Dim pWshdSelSet As ISelectionSet
                    pWshdSelSet = CType(pWshdLayer, IFeatureSelection).SelectionSet

                    ' An empty selection means every watershed feature is processed. Otherwise
                    ' only the selected features are read through the selection set's cursor.
                    If pWshdSelSet.Count = 0 Then
                        oWshdFCur = pWshdFCl.Search(Nothing, False)
                    Else
                        pWshdSelSet.Search(Nothing, False, oWshdFCur)
                    End If

                    Dim pID_Region_FCl As IFeatureClass
                    ' The field indexes are refreshed against the region feature class before they
                    ' are read, so ii and jj are valid column positions for the REGIONID and
                    ' HYDAREA values read in the loop.
                    Dim oApLRegion As ApLayer = cApLayers.GetApLayerByTagName("NSSIDRegions")
                    pID_Region_FCl = CType(oApLRegion.pLayer, IFeatureLayer).FeatureClass
                    oApLRegion.Fields.UpdateFieldsIndex(pID_Region_FCl)
                    Dim oApf As ApField = oApLRegion.Fields.GetApFieldByTagName("REGIONID")
                    Dim oApf_region As ApField = oApLRegion.Fields.GetApFieldByTagName("HYDAREA")
                    Dim ii As Integer = oApf.index
                    Dim jj As Integer = oApf_region.index

                    ' Holds each region ID seen in any watershed, keyed by its own text. Its keys
                    ' later form the IN list of the GISParameters query.
                    Dim dcRegions As New dCollection
                    Dim pWshdFtr As IFeature
                    pWshdFtr = oWshdFCur.NextFeature
                    ' One spatial filter is reused for all watersheds. Only its geometry changes
                    ' per feature, and it selects regions whose shapes intersect the watershed.
                    pSpatFilt = New SpatialFilterClass
                    pSpatFilt.GeometryField = pID_Region_FCl.ShapeFieldName
                    pSpatFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    Dim cWshedArea As dCollection
                    Dim cAreaWshedRegion As dCollection
                    Dim oPoly2 As IPolygon
                    Dim oTopoOp As ITopologicalOperator
                    Dim pRegionFtr As IFeature
                    Dim oPoly3 As IPolygon

                    Try
                        cWshedArea = New dCollection
                        Do While Not pWshdFtr Is Nothing
                            ' ShapeCopy gives a separate geometry, so the intersect below works on
                            ' a copy and not on the stored shape. oTopoOp is the same polygon seen
                            ' as ITopologicalOperator.
                            oPoly2 = pWshdFtr.ShapeCopy
                            oTopoOp = oPoly2
                            ' A fresh collection per watershed holds the area of that watershed
                            ' lying in each region, keyed by the region's HYDAREA value.
                            cAreaWshedRegion = New dCollection
                            If Not oPoly2 Is Nothing Then
                                pSpatFilt.Geometry = oPoly2
                                pID_Region_FCur = pID_Region_FCl.Search(pSpatFilt, False)
                                pRegionFtr = pID_Region_FCur.NextFeature
                                Do While Not pRegionFtr Is Nothing
                                    ' Only regions with a numeric ID are counted. A region with a
                                    ' blank or text ID adds neither an area nor an ID.
                                    sGISParamTag = "" & pRegionFtr.Value(ii)
                                    If IsNumeric(sGISParamTag) Then
                                        ' A numeric HYDAREA is needed to record an overlap area.
                                        ' The region ID is still added to dcRegions below even
                                        ' when HYDAREA is not numeric.
                                        sAllField = "" & pRegionFtr.Value(jj)
                                        If IsNumeric(sAllField) Then
                                            Dim oPoly2_clip As IPolygon
                                            oPoly3 = pRegionFtr.ShapeCopy
                                            ' The two-dimensional intersection is the part of the
                                            ' watershed inside this region, so its area is the
                                            ' overlap in the feature class's area units.
                                            oPoly2_clip = oTopoOp.Intersect(oPoly3, esriGeometryDimension.esriGeometry2Dimension)
                                            If Not oPoly2_clip Is Nothing Then
                                                Dim dAreaCov As Double = CType(oPoly2_clip, IArea).Area
                                                ' For example, a watershed overlapping a region with
                                                ' HYDAREA 3 over 120 square units stores 120 under
                                                ' key 3. The key goes through CType to Long, so a
                                                ' fractional HYDAREA text is rounded.
                                                cAreaWshedRegion.Add(dAreaCov, CType(sAllField, Long))
                                            End If
                                        End If
                                        dcRegions.Add(sGISParamTag, sGISParamTag)
                                    End If
                                    pRegionFtr = pID_Region_FCur.NextFeature
                                Loop
                                If Not pID_Region_FCur Is Nothing Then
                                    ' The region cursor is released after each watershed, before
                                    ' the next Search opens a new one. It is set to Nothing so the
                                    ' Finally block does not release it again.
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pID_Region_FCur)
                                    pID_Region_FCur = Nothing
                                End If
                                'add area of watershed coming from a region
                                cWshedArea.Add(cAreaWshedRegion, CStr(pWshdFtr.OID))
                            End If
                            pWshdFtr = oWshdFCur.NextFeature
                        Loop


                    Catch ex As Exception
                        ' The exception is rethrown unchanged, so the outer handler shows it and
                        ' the Finally block still releases the cursors.
                        Throw
                    End Try

                    ' The watershed cursor and spatial filter are no longer needed, so they are
                    ' released here. Setting them to Nothing keeps the Finally block from
                    ' releasing them a second time.
                    If Not oWshdFCur Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(oWshdFCur)
                        oWshdFCur = Nothing
                    End If
                    If Not pSpatFilt Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatFilt)
                        pSpatFilt = Nothing
                    End If

                    'get valid fields
                    Dim pGISParTable As ITable
                    ' The GISParameters table links region IDs to parameter tags. Its GISParameter
                    ' column holds the TagName of a field in the NSSFIELDS list.
                    Dim oApLayer As ApLayer = cApLayers.GetApLayerByTagName("GISParameters")
                    pGISParTable = oApLayer.pTable
                    oApLayer.Fields.UpdateFieldsIndex(pGISParTable)
                    Dim iGISParames As Integer = oApLayer.Fields.GetApFieldByTagName("GISParameter").index

                    Dim oApReg As ApField = oApLayer.Fields.GetApFieldByTagName("REGIONID")

                    If dcRegions.Count > 0 Then
                        Dim pRow As IRow
                        qf = New QueryFilterClass
                        ' The keys are joined unquoted, for example "REGIONID in (12,15)", which
                        ' matches the numeric check applied to IDs above.
                        qf.WhereClause = oApReg.Name & " in (" & dcRegions.ReturnKeysAsString(",") & ")"
                        pCur = pGISParTable.Search(qf, False)
                        pRow = pCur.NextRow
                        Dim oAPfld As ApField
                        ' All fields are cleared first, so afterwards Required means "listed for
                        ' at least one region the watersheds touch". Tags in the table that are
                        ' not in the NSSFIELDS list are ignored.
                        For Each oAPfld In cApFields.Values
                            oAPfld.Required = False
                        Next
                        While Not pRow Is Nothing
                            sGISParamTag = "" & pRow.Value(iGISParames)
                            If sGISParamTag <> "" Then
                                oAPfld = cApFields.GetApFieldByTagName(sGISParamTag)
                                If Not oAPfld Is Nothing Then oAPfld.Required = True
                            End If
                            pRow = pCur.NextRow
                        End While
                        If Not pCur Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCur)
                            pCur = Nothing
                        End If
                        If Not qf Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(qf)
                            qf = Nothing
                        End If
                    Else
                        ' With no region found, nothing is preselected and the user picks every
                        ' parameter in the form.
                        For Each oAPfld In cApFields.Values
                            oAPfld.Required = False
                        Next

                    End If

                    'get a form to choose region
                    Dim myform_n As FormSelectParameters
                    myform_n = New FormSelectParameters()
                    ' Mode 0 and the process-all flag are passed with the field list. The form's
                    ' returned field list carries the user's Required choices, which drive the
                    ' rest of the run.
                    myform_n.init(cApFields, 0, bProcessAllFields)
                    myform_n.ShowDialog()
                    If myform_n.bCancelled Then
                        myform_n.Close()
                        Exit Sub
                    Else
                        cApFields = myform_n.cApFields
                        myform_n.Close()
                    End If
                    ApConfigWork.apProgMgr.SetMsg(cApFields.Count & " parameters selected.")
                    ' DoEvents lets the status message repaint before the long processing starts.
                    System.Windows.Forms.Application.DoEvents()

                    ' The geoprocessor is used only to run AddField for parameters that have no
                    ' field on the watershed feature class yet.
                    Dim pgp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
                    Dim pAddPars As ApFields = New ApFields()

                    'add field to lok-up table
                    For Each oApf In cApFields.Values
                        ' pAddPars holds only the fields the user left required. Unchecked fields
                        ' take no further part.
                        If oApf.Required Then pAddPars.Add(oApf, oApf.TagName)
                    Next

                    'add all related parameters 
                    Dim oAddFields As ApFields = New ApFields
                    For Each apfld In pAddPars.Values
                        ' Fields without a RelatedParams layer have nothing to expand.
                        If apfld.ApLayers Is Nothing OrElse apfld.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then Continue For
                        oApLayer = apfld.ApLayers.GetApLayerByTagName("RelatedParams")
                        If oApLayer Is Nothing Then Continue For
                        For Each oRelPar In oApLayer.Fields.Values
                            'add related parameters that are also selected
                            Dim relApFld As ApField
                            Dim relApLayer As ApLayer
                            ' Related tags not in the NSSFIELDS list are skipped. The ones found
                            ' are forced required, together with their own related fields one
                            ' level further. For example, with A related to B and B related to C,
                            ' selecting A adds B and C, but a field related only to C is not
                            ' reached.
                            relApFld = cApFields.GetApFieldByTagName(oRelPar.TagName)
                            If relApFld Is Nothing Then Continue For
                            If Not relApFld.ApLayers Is Nothing Then
                                relApLayer = relApFld.ApLayers.GetApLayerByTagName("RelatedParams")
                                If Not relApLayer Is Nothing Then
                                    For Each oRelRelPar In relApLayer.Fields.Values
                                        Dim oRelPtmp As ApField
                                        oRelPtmp = cApFields.GetApFieldByTagName(oRelRelPar.TagName)
                                        If oRelPtmp Is Nothing Then Continue For
                                        oRelPtmp.Required = True
                                        oAddFields.Add(oRelPtmp, oRelPtmp.TagName)
                                    Next
                                End If
                            End If
                            relApFld.Required = True
                            oAddFields.Add(relApFld, relApFld.TagName)
                        Next
                    Next
                    ' The user's fields are appended after the related ones, so this order is the
                    ' order in which oAPf_defined is built and fields are added below.
                    For Each apfld In pAddPars.Values
                        oAddFields.Add(apfld, apfld.TagName)
                    Next

                    Dim pLayer_ws As ApLayer = cApLayers.GetApLayerByTagName("Watershed")
                    Dim ptbl_ws As ITable
                    ' The watershed feature class is used as a table here only to check which
                    ' field names already exist.
                    ptbl_ws = CType(pLayer_ws.pLayer, IFeatureLayer).FeatureClass
                    Dim oAPf_defined As New ApFields


                    Dim oATransLayer As ApLayer
                    Dim slookuptbl As String
                    Dim pLookupTable As ITable
                    ' Decides which concrete fields each parameter produces. A parameter that
                    ' already has DerivedParams contributes those fields. A parameter with a
                    ' LOOKUPTABLE entry gets one derived field per lookup row. Any other parameter
                    ' contributes itself.
                    For Each oapfld In oAddFields.Values
                        Dim bFoundDerived As Boolean = False

                        If oapfld Is Nothing Then Continue For
                        If Not oapfld.ApLayers Is Nothing AndAlso Not oapfld.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                            Dim afld As ApFields = oapfld.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                            If Not afld Is Nothing Then
                                For Each oapTransField In afld.Values
                                    If oapTransField Is Nothing Then Continue For
                                    oAPf_defined.Add(oapTransField, oapTransField.TagName)
                                    bFoundDerived = True
                                Next
                            End If
                        End If

                        ' When derived fields were found, the parent parameter is not added as a
                        ' field of its own.
                        If bFoundDerived Then Continue For

                        Dim oNAval As dCollection
                        slookuptbl = ""
                        pLookupTable = Nothing
                        ' The additional parameters are read as "KEY=VALUE" pairs separated by
                        ' semicolons, the same format appended to AdditionalParams further down.
                        oNAval = oapfld.GetAdditionalParams("", ";", "=", False)
                        If Not oNAval Is Nothing Then
                            slookuptbl = "" & oNAval.GetValueString("LOOKUPTABLE", "")
                        End If
                        If slookuptbl <> "" AndAlso Not oapfld.ApLayers Is Nothing Then
                            oATransLayer = oapfld.ApLayers.GetApLayerByTagName(slookuptbl)
                            If Not oATransLayer Is Nothing Then
                                ' The flag is set as soon as the lookup layer exists, so the
                                ' parent field is left out even when the table or its VALUEFIELD
                                ' column cannot be found and no derived field results.
                                bFoundDerived = True
                                Dim oApVFieldLook As ApField = oATransLayer.Fields.GetApFieldByTagName("VALUEFIELD")
                                Dim oApFNameLook As ApField = oATransLayer.Fields.GetApFieldByTagName("FIELDNAME")
                                Dim bDefaultFlagExists As Boolean = Not oApFNameLook Is Nothing

                                If Not oApVFieldLook Is Nothing Then
                                    If Not ApConfigWork.pApProgMgr.pMap Is Nothing Then
                                        ' The lookup table is looked up by layer name in the
                                        ' framework's map on each run. Without a map it stays
                                        ' Nothing and no derived fields are made.
                                        oATransLayer.pTable = ApConfigWork.pApProgMgr.pUtils.GetpTable(ApConfigWork.pApProgMgr.pMap, oATransLayer.Name, esriDatasetType.esriDTAny, "")
                                        pLookupTable = oATransLayer.pTable
                                    End If
                                    If Not pLookupTable Is Nothing Then
                                        ' ii and jj are reused as lookup-table column indexes,
                                        ' since the region field indexes are no longer needed. jj
                                        ' is -1 when no FIELDNAME mapping is configured.
                                        ii = pLookupTable.FindField(oApVFieldLook.Name)
                                        If bDefaultFlagExists Then
                                            jj = pLookupTable.FindField(oApFNameLook.Name)
                                        Else
                                            jj = -1
                                        End If
                                        If ii > -1 Then
                                            Dim cApDerPar As ApFields
                                            Dim sNewField As String
                                            Dim oApFNameAdd As ApField
                                            Dim sDefaultvalue As String
                                            Dim pLookupCur As ICursor
                                            Dim pLookupRow As IRow

                                            pLookupCur = pLookupTable.Search(Nothing, False)
                                            pLookupRow = pLookupCur.NextRow
                                            cApDerPar = New ApFields
                                            Do While Not pLookupRow Is Nothing
                                                ' Each lookup row gives a field name: the FIELDNAME
                                                ' column when present, otherwise "VALUE_" plus the
                                                ' value. For example, value 2 without FIELDNAME
                                                ' yields VALUE_2. A blank FIELDNAME cell skips that
                                                ' row.
                                                sDefaultvalue = "" & pLookupRow.Value(ii)
                                                If jj > -1 Then
                                                    sNewField = "" & pLookupRow.Value(jj)
                                                Else
                                                    sNewField = "VALUE_" & sDefaultvalue
                                                End If
                                                If sNewField <> "" Then
                                                    oApFNameAdd = New ApField
                                                    ' The derived field takes the parent's type, width,
                                                    ' decimals and null setting, and is created as not
                                                    ' required to exist, so the field-adding loop below
                                                    ' creates it when it is missing.
                                                    oApFNameAdd = cApDerPar.Create(sNewField, ApField.ApFieldMustExist.exNo, _
                                                                            oapfld.FieldType, sNewField, "VALUE_" & sDefaultvalue, oapfld.FieldWidth, _
                                                                            oapfld.Decimals, sNewField, oapfld.AllowNull)
                                                    cApDerPar.Add(oApFNameAdd, oApFNameAdd.TagName)
                                                    oAPf_defined.Add(oApFNameAdd, oApFNameAdd.TagName)
                                                End If
                                                pLookupRow = pLookupCur.NextRow
                                            Loop
                                            ' The derived fields are stored on the parameter as a
                                            ' DerivedParams layer, so a later pass through this
                                            ' loop takes the first branch and reuses them without
                                            ' rereading the table.
                                            If cApDerPar.Count > 0 Then
                                                Dim oApLayerDeriv As New ApLayer
                                                oApLayerDeriv = oapfld.ApLayers.Create("DerivedParams", True)
                                                oApLayerDeriv.Fields = cApDerPar
                                                oapfld.ApLayers.Add(oApLayerDeriv, oApLayerDeriv.TagName)
                                            End If
                                            If Not pLookupCur Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLookupCur)
                                                pLookupCur = Nothing
                                            End If

                                        End If

                                    End If
                                End If
                            End If
                        End If

                        'field does not contain additional params, has no type
                        If Not bFoundDerived Then oAPf_defined.Add(oapfld, oapfld.TagName)
                    Next

                    ' Each field whose name is not yet on the watershed feature class is added
                    ' with the AddField tool. The arguments are table, name, type, precision,
                    ' scale, length, alias, nullability, required flag and domain, in that order.
                    For Each oapfld In oAPf_defined.Values

                        If Not oapfld Is Nothing Then
                            If ptbl_ws.FindField(oapfld.Name) < 0 Then
                                Dim pAddFieldArgs As IVariantArray = New VarArray()
                                pAddFieldArgs.Add(pLayer_ws.FullDataPathFC)
                                pAddFieldArgs.Add(oapfld.Name)
                                ' Single and any unlisted type are created as DOUBLE. For text,
                                ' FieldWidth goes into the length slot. For numeric types it is
                                ' the precision, and Decimals is the scale for doubles.
                                Select Case oapfld.FieldType
                                    Case esriFieldType.esriFieldTypeDouble
                                        pAddFieldArgs.Add("DOUBLE")
                                        pAddFieldArgs.Add(oapfld.FieldWidth)
                                        pAddFieldArgs.Add(oapfld.Decimals)
                                        pAddFieldArgs.Add("")
                                    Case esriFieldType.esriFieldTypeString
                                        pAddFieldArgs.Add("TEXT")
                                        pAddFieldArgs.Add("")
                                        pAddFieldArgs.Add("")
                                        pAddFieldArgs.Add(oapfld.FieldWidth)
                                    Case esriFieldType.esriFieldTypeDate
                                        pAddFieldArgs.Add("DATE")
                                        pAddFieldArgs.Add("")
                                        pAddFieldArgs.Add("")
                                        pAddFieldArgs.Add("")
                                    Case esriFieldType.esriFieldTypeInteger
                                        pAddFieldArgs.Add("LONG")
                                        pAddFieldArgs.Add(oapfld.FieldWidth)
                                        pAddFieldArgs.Add("")
                                        pAddFieldArgs.Add("")
                                    Case esriFieldType.esriFieldTypeSmallInteger
                                        pAddFieldArgs.Add("SHORT")
                                        pAddFieldArgs.Add(oapfld.FieldWidth)
                                        pAddFieldArgs.Add("")
                                        pAddFieldArgs.Add("")
                                    Case esriFieldType.esriFieldTypeSingle
                                        pAddFieldArgs.Add("DOUBLE")
                                        pAddFieldArgs.Add(oapfld.FieldWidth)
                                        pAddFieldArgs.Add(oapfld.Decimals)
                                        pAddFieldArgs.Add("")
                                    Case Else
                                        pAddFieldArgs.Add("DOUBLE")
                                        pAddFieldArgs.Add(oapfld.FieldWidth)
                                        pAddFieldArgs.Add(oapfld.Decimals)
                                        pAddFieldArgs.Add("")
                                End Select

                                pAddFieldArgs.Add(oapfld.AliasName)
                                pAddFieldArgs.Add("NULLABLE")

                                pAddFieldArgs.Add("")
                                pAddFieldArgs.Add(oapfld.DomainName)
                                ' A maximum severity of 2 or more marks a geoprocessing error. The
                                ' first field that fails stops the whole command, and fields added
                                ' before it stay in place.
                                If pgp.Execute("AddField_management", pAddFieldArgs, Nothing).MaxSeverity >= 2 Then
                                    sMsg = "Cannot create field " & oapfld.Name & "."
                                    MsgBox(sMsg, , m_caption)
                                    Exit Sub
                                End If
                            End If
                        End If

                    Next

                    ' Bag of named settings handed to ComputeNSSParameters. The standard-parameter
                    ' flag, area collection, threshold and temp location are added to it below.
                    Dim oCustomParams As New dCollection
                    Dim bAddStandardParams As Boolean = False
                    ' cApLayers now starts empty and gathers the input layers the required
                    ' parameters need. The control layers stay reachable through oAplayers_new.
                    cApLayers = New ApLayers
                    For Each oApf In oAPf_defined.Values
                        If oApf.Required Then
                            ' need to query on the current parameter 
                            Dim cCompPar As dCollection
                            Dim cLayers As ApLayers
                            ' Picks the input layers for each required parameter from its
                            ' COMPMETHOD. Non-custom methods use a named APLAYER, the parameter's
                            ' single layer, or a new raster layer named after its tag. Custom
                            ' methods use all of the parameter's own layers except RelatedParams
                            ' and global ones.
                            cCompPar = oApf.GetAdditionalParams("", ";", "=", False)
                            Dim oApLayerTmp As ApLayer

                            If Not cCompPar Is Nothing Then
                                sGISParamTag = cCompPar.GetValueString("COMPMETHOD", "")
                                If Trim(UCase(sGISParamTag)) <> "CUSTTYPE" Then
                                    ' Set once any required parameter uses a non-custom method. It
                                    ' is passed on as HASSTANDARDPARAMS.
                                    bAddStandardParams = True
                                    Dim sAplayerParam As String
                                    sAplayerParam = cCompPar.GetValueString("APLAYER", "")
                                    If sAplayerParam <> "" Then
                                        oApLayerTmp = cApLayers.Create(sAplayerParam, True, ApLayer.ApLayerType.exRaster)
                                        cApLayers.Add(oApLayerTmp, oApLayerTmp.TagName)
                                    ElseIf Not oApf.ApLayers Is Nothing Then
                                        If oApf.ApLayers.Count = 1 Then
                                            cLayers = oApf.ApLayers
                                            If Not cLayers Is Nothing Then
                                                For Each oApLayer In cLayers.Values
                                                    oApLayer.ForInput = True
                                                    cApLayers.Add(oApLayer, oApLayer.TagName)
                                                Next
                                            End If
                                        Else
                                            ' With several layers, none of them is picked. A new
                                            ' raster layer named after the parameter's tag is
                                            ' requested instead, and the parsed parameters are
                                            ' pointed at it as a raster of layer type 1.
                                            oApLayerTmp = cApLayers.Create(oApf.TagName, True, ApLayer.ApLayerType.exRaster, ApLayer.ApLayerCreation.exIfNotExists, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True, True)
                                            cCompPar.SetValue(oApf.TagName, "APLAYER")
                                            cCompPar.SetValue("", "DATASET")
                                            cCompPar.SetValue("1", "LAYERTYPE")
                                            cApLayers.Add(oApLayerTmp, oApLayerTmp.TagName)
                                        End If
                                    End If
                                Else
                                    cLayers = oApf.ApLayers
                                    If Not cLayers Is Nothing Then
                                        For Each oApLayer In cLayers.Values
                                            If Trim(UCase(oApLayer.TagName)) <> Trim(UCase("RelatedParams")) Then
                                                Dim bFoundGlobalTag As Boolean = False
                                                ' A layer whose XML node has FORGLOBAL with the
                                                ' numeric value 1 is not collected for this
                                                ' parameter.
                                                If Not oApLayer.XMLNode.Attributes Is Nothing Then
                                                    For Each attLayer As XmlAttribute In oApLayer.XMLNode.Attributes
                                                        If Trim(UCase(attLayer.Name)) = "FORGLOBAL" Then
                                                            If IsNumeric(attLayer.InnerText) Then
                                                                If CDbl(attLayer.InnerText) = 1 Then bFoundGlobalTag = True
                                                            End If
                                                        End If
                                                    Next
                                                End If
                                                ' Layers not flagged as input are switched to
                                                ' always-created, so the resolver treats them as
                                                ' outputs.
                                                If Not oApLayer.ForInput Then oApLayer.CanCreate = ApLayer.ApLayerCreation.exAlways
                                                If Not bFoundGlobalTag Then cApLayers.Add(oApLayer, oApLayer.TagName)
                                            End If
                                        Next
                                    End If
                                End If
                            Else
                                'this AP_ValueFIeld has 0 or 1 apLayer
                                If Not oApf.ApLayers Is Nothing AndAlso oApf.ApLayers.Count = 1 Then
                                    cLayers = oApf.ApLayers
                                    If Not cLayers Is Nothing Then
                                        For Each oApLayer In cLayers.Values
                                            oApLayer.ForInput = True
                                            cApLayers.Add(oApLayer, oApLayer.TagName)
                                        Next
                                    End If
                                Else
                                    'add a new ApLayer for this apfield
                                    oApLayerTmp = cApLayers.Create(oApf.TagName, True, ApLayer.ApLayerType.exRaster, ApLayer.ApLayerCreation.exIfNotExists, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True, True)
                                    ' The new layer is recorded in the parameter's own settings
                                    ' string. For example, tag ELEV gains
                                    ' ";APLAYER=ELEV;RASTER=ELEV;LAYERTYPE=1".
                                    oApf.AdditionalParams = oApf.AdditionalParams & ";" & "APLAYER" & "=" & oApf.TagName & ";" & "RASTER" & "=" & oApf.TagName & ";" & "LAYERTYPE" & "=" & "1"
                                    cApLayers.Add(oApLayerTmp, oApLayerTmp.TagName)
                                End If
                            End If
                        End If
                    Next

                    sGISParamTag = ""

                    m_pProgmgr = ApConfigWork.apProgMgr
                    ' When any input layer is needed, the framework resolves all of them in one
                    ' call. The caption, help file and topic, mode 1, the focus map's element name
                    ' and the config node are passed as named arguments.
                    If cApLayers.Count > 0 Then
                        Dim cArgs As New dCollection
                        m_pMxDoc = m_application.Document
                        Dim sElementName As String = m_pProgmgr.GetElementName(m_pMxDoc.FocusMap)

                        cArgs.Add(m_caption, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.EN_TITLE))
                        m_sHelpTopic = m_pProgmgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), K_FUNCTIONNAME, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.EN_HELPFILE), "", "")
                        m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
                        m_sHelpTopic = ApConfigBasic.ConstructHelpTopic(m_sHelpTopic)
                        ' The topic always ends in ".htm". For example, "Compute NSS Parameters"
                        ' becomes the constructed topic with ".htm" appended once.
                        If m_sHelpTopic.EndsWith(".htm") = False Then
                            m_sHelpTopic = m_sHelpTopic + ".htm"
                        End If
                        cArgs.Add(ApConfig.helpFileName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.EN_HELPFILE_GLOBAL))

                        cArgs.Add(m_sHelpTopic, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.EN_HELPFILE))
                        cArgs.Add(1, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.EN_MODE))
                        cArgs.Add(sElementName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.EN_INPUTLAYER))
                        cArgs.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.EN_CONFIGNODE))

                        ' The resolved layer collection is taken from entry "0" of the result.
                        ' Nothing there ends the command without a message.
                        cApLayers = m_pProgmgr.GetApLayersByCollection(cApLayers, cArgs).GetValue("0")
                        cArgs = Nothing

                        If cApLayers Is Nothing Then Exit Sub

                    End If

                    'get the table/raster associated with the pAplayerS
                    For Each vKey In oCustomParams.ReturnKeys
                        ' Any ApLayer entry in the settings bag that has no layer yet is swapped
                        ' for the resolved layer with the same tag.
                        If TypeOf oCustomParams.GetValue(vKey) Is ApLayer Then
                            oApLayer = oCustomParams.GetValue(vKey)
                            If oApLayer.pLayer Is Nothing Then
                                Dim otmpaplayer As ApLayer
                                otmpaplayer = cApLayers.GetApLayerByTagName(oApLayer.TagName)
                                oCustomParams.SetValue(otmpaplayer, vKey)
                            End If
                        End If
                    Next
                    ' The resolved data source is copied back onto each required parameter's own
                    ' layer objects by tag, the layer when one was resolved and otherwise the
                    ' table, so ComputeNSSParameters finds them through oAPf_defined.
                    For Each oApf In oAPf_defined.Values
                        If Not oApf Is Nothing Then
                            If oApf.Required Then
                                If Not oApf.ApLayers Is Nothing AndAlso oApf.ApLayers.Count > 0 Then
                                    For Each oALayer In oApf.ApLayers.Values
                                        Dim pALayer As ApLayer = cApLayers.GetApLayerByTagName(oALayer.TagName)
                                        If Not pALayer Is Nothing Then
                                            If Not pALayer.pLayer Is Nothing Then
                                                oALayer.pLayer = pALayer.pLayer
                                            Else
                                                oALayer.pTable = pALayer.pTable
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                    oCustomParams.Add(bAddStandardParams, "HASSTANDARDPARAMS")
                    ' The per-watershed overlap areas, keyed by OID and then by HYDAREA, go to the
                    ' computation as AREASCOL, with the threshold as PERCENTLOW.
                    oCustomParams.Add(cWshedArea, "AREASCOL")
                    oCustomParams.Add(dRegThresholdPct, "PERCENTLOW")

                    ' The temp folder comes from the program-level configuration, not from this
                    ' function's parameters.
                    Dim sTempDirectory As String = m_pProgmgr.GetProgramParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "TempLocation", "")

                    oCustomParams.Add(sTempDirectory, "TempLocation")
                    Dim iRet As Integer
                    Dim sRetMsg As String
                    'sMsg gets returned
                    iRet = ExtractParams.ComputeNSSParameters(oAplayers_new, cApLayers, oCustomParams, ApConfig.ConfigNodeName("ArcHydroTools.xml"), m_caption, sRetMsg, sMsg, oAPf_defined, ApConfigWork.pApProgMgr.pMap, False)

                    ' Both messages are joined on separate lines when both are present.
                    If Not sRetMsg = "" Then
                        If Not sMsg = "" Then
                            sMsg = sMsg & vbNewLine & sRetMsg
                        Else
                            sMsg = sRetMsg
                        End If

                    End If
                    ' Any remaining message is shown instead of the success notice.
                    If sMsg <> "" Then
                        MsgBox(sMsg, , m_caption)
                    Else
                        MsgBox(m_caption & " successfully completed.", , m_caption)
                    End If

                Case Else
                    ' Validation results other than 0 and 1 show the collected layer message when
                    ' there is one.
                    If sLayersMsg <> "" Then
                        ApConfigG.ShowMessage(sLayersMsg, m_caption, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    End If
            End Select

            ' The Finally block still runs after this exit and releases any cursors left open.
            Exit Sub

        Catch ex As Exception
            ' The full exception text, including the stack, is shown to the user.
            MsgBox(ex.ToString, , m_caption)
        Finally

            ' Each COM object still held is released here. Those released earlier were set to
            ' Nothing and are skipped.
            If Not oWshdFCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(oWshdFCur)
                oWshdFCur = Nothing
            End If
            If Not pID_Region_FCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pID_Region_FCur)
                pID_Region_FCur = Nothing
            End If
            If Not pCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If
            If Not pSpatFilt Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatFilt)
                pSpatFilt = Nothing
            End If
            If Not qf Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(qf)
                qf = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Checks the control layers through ApConfig.FindApLayers and passes its result straight back.
    ''' When the caller passes Nothing, a default set is built first and returned through the ByRef
    ''' argument. The default set holds Watershed, WatershedPoint, NSSIDRegions with REGIONID and
    ''' HYDAREA, and GISParameters with REGIONID and GISParameter, all fields required to exist.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim iUseCustForm As Integer = 0
        ' OnClick continues only when this ends as 0 and exits silently on 1.
        Dim iCount As Integer = 0 'number of layers validated
        Try
            Dim oApPPmgr As ApProgworkMgr

            oApPPmgr = ApConfigWork.apProgMgr
            'Add all layers that are to be tested
            If cApLayers Is Nothing Then
                Dim oApf As ApField
                Dim oApLayer As ApLayer

                cApLayers = New ApLayers
                oApLayer = cApLayers.Create("Watershed", True)
                Dim oLayerFields As ApFields = oApLayer.Fields
                cApLayers.Add(oApLayer, oApLayer.TagName)

                oApLayer = cApLayers.Create("WatershedPoint", True)
                oLayerFields = oApLayer.Fields

                cApLayers.Add(oApLayer, oApLayer.TagName)

                oApLayer = cApLayers.Create("NSSIDRegions", True)
                With oApLayer.Fields
                    oApf = .Create("REGIONID", ApField.ApFieldMustExist.exYes)
                    .Add(oApf, oApf.TagName)
                    oApf = .Create("HYDAREA", ApField.ApFieldMustExist.exYes)
                    .Add(oApf, oApf.TagName)
                End With
                cApLayers.Add(oApLayer, oApLayer.TagName)

                oApLayer = cApLayers.Create("GISParameters", True)
                With oApLayer.Fields
                    oApf = .Create("REGIONID", ApField.ApFieldMustExist.exYes)
                    .Add(oApf, oApf.TagName)
                    oApf = .Create("GISParameter", ApField.ApFieldMustExist.exYes)
                    .Add(oApf, oApf.TagName)
                End With
                cApLayers.Add(oApLayer, oApLayer.TagName)

            End If


            Dim sCaption As String = m_caption
            ' The help path is the executable folder joined with the configured help file name.
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sHelpTopic As String = m_caption
            ' Layout settings for the layer form: verification on, one column, a gap of 5, minimum
            ' input and label widths of 100 and 60, a 0.8 width factor per character, and
            ' descriptive names shown.
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5

            Dim iMinInputWidth As Integer = 100

            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim UserF As ApForm = Nothing
            ' With iUseCustForm at 0, no custom form is supplied and FindApLayers uses its own.
            If iUseCustForm = 0 Then UserF = Nothing
            iCount = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, sCaption, sHelpFile, sHelpTopic, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, UserF, 1)

        Catch ex As Exception
            ' 2 is neither 0 nor 1, so OnClick takes its Case Else branch and shows this
            ' "FindLayers,-192" message with the exception text.
            iCount = 2
            sMsg = "FindLayers," & "-192" & " " & ex.Message
        End Try
        Return iCount

    End Function


End Class
