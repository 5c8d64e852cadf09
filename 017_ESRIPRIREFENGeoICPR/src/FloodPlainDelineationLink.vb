' Provides an ArcMap command that runs floodplain delineation for ICPR links. OnCreate keeps the
' application hook and enables the command only inside ArcMap. OnClick makes sure the
' ArcHydroTools.xml configuration is loaded and then calls FloodPlainDelineationR.
' FloodPlainDelineationR describes the required and optional datasets, resolves them through
' ApConfig.FindApLayers and checks them. It then settles the link selection, lets the user choose
' elevation fields, prepares the raster folders and a temporary file geodatabase, and passes
' everything to ApConfigGeoICPR.FloodPlainDelineationLinkR. Messages come back through the ByRef
' exMessage, which OnClick shows under the command caption.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices.Marshal
Imports APF = ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' ComClass and ProgId give the command its COM identity so ArcMap can create it. The registration
''' functions below add it to the ArcMap commands category.
''' </summary>
<ComClass(FloodPlainDelineationLink.ClassId, FloodPlainDelineationLink.InterfaceId, FloodPlainDelineationLink.EventsId), _
ProgId("ESRI.PRIREFEN.GeoICPR.FloodPlainDelineationLink")> _
Public NotInheritable Class FloodPlainDelineationLink
    Inherits BaseCommand

#Region "Local Variables"
    Dim m_apConfigGeoICPR As ApConfigGeoICPR
    ''' <summary>
    ''' Help topic that FindApLayers receives for its dialogs. OnClick sets it before
    ''' FloodPlainDelineationR reads it.
    ''' </summary>
    Dim m_helpTopic As String
#End Region

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class and its COM interfaces.
    ' If you change them, existing clients will no longer be able to access the class.
    Public Const ClassId As String = _
    "b36805b2-d8d4-4af1-aa66-668ac52e3c13"
    Public Const InterfaceId As String = _
    "c55a842a-c480-4bdf-a241-a7fd7ac72f65"
    Public Const EventsId As String = _
    "150d8dc9-306a-4ee3-8025-eb5cd94d61cc"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration. It hands the type to the ArcGIS category helper so the
    ''' command appears among ArcMap commands.
    ''' </summary>
    <ComRegisterFunction(), _
    ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), _
    ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The doubled braces in the format string produce literal braces around the GUID, giving for
    ''' example HKEY_CLASSES_ROOT\CLSID\{b36805b2-d8d4-4af1-aa66-668ac52e3c13}, which is then
    ''' registered in the MxCommands category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Mirrors the registration: it builds the same CLSID key and removes it from the MxCommands
    ''' category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Application hook stored by OnCreate and later passed to ApConfig.init when the configuration
    ''' is first loaded.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' Sets the BaseCommand text shown in the ArcMap UI. m_name takes the runtime class name.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_category = "GeoICPR" 'localizable text
        m_caption = "Floodplain Delineation (Link)"  'localizable text
        m_message = "Delineate floodplain for Channel Type ICPR Links" 'localizable text 
        m_toolTip = "Delineate floodplain for Channel Type ICPR Links" 'localizable text 
        m_name = MyBase.GetType().Name
    End Sub

    ''' <summary>
    ''' ArcGIS calls this with the hosting application. The command is enabled only when the hook is
    ''' an ArcMap application. When hook is Nothing, neither m_application nor m_enabled is set
    ''' here.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim exMessage As String
        Try
            ' Must be set before FloodPlainDelineationR runs, because that function passes
            ' m_helpTopic to FindApLayers.
            m_helpTopic = "Floodplain Delineation Link"
            'AH10.2 updates
            If (Not ApConfig.XMLLoaded("ArcHydroTools.xml")) Then
                ' Runs only while ArcHydroTools.xml is not yet loaded, so the configuration is
                ' initialised once and reused by later clicks.
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If

            ' exMessage is filled ByRef by the delineation chain. Any non-empty text is reported
            ' to the user once the run ends.
            Dim rtn_value = FloodPlainDelineationR(exMessage)
            If exMessage <> "" Then
                MsgBox(exMessage, , m_caption)
            End If

        Catch ex0 As Exception
            ' Exceptions that escape configuration loading or the delineation are shown with the
            ' command caption as title.
            MsgBox(ex0.Message, , m_caption)
        End Try
    End Sub

    Private Function FloodPlainDelineationR(Optional ByRef exMessage As String = "") As Integer
        Dim pLinkLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pBasinLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pNodeLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable

        Dim pResultBaseLayer As ApLayer
        Dim pBasinLayer1 As ApLayer
        Dim bApLayersOK As Boolean
        Dim apFields As ApFields
        Dim apField As ApField
        Dim exMessage1 As String = ""
        Dim pLinkSet As IFeatureSelection
        ' Stays True unless this function itself selected every link. The Finally block uses it to
        ' clear only that temporary selection.
        Dim bLayerIsEmpty As Boolean = True
        Dim frm As frmFieldPicker


        Try
            bLayerIsEmpty = True

            '***define layers for batch input and output
            Dim pLinksAPL, pNodesAPL As ApLayer
            Dim pDEMAPL As ApLayer
            Dim pVarAPL As ApLayer
            Dim pFloodPlainAPL As ApLayer

            '//////////////////////////////////
            ' pLinksAPL = (ArcHydroTools.xml) <Layer tag="ICPRLink"
            ' pNodesAPL = (ArcHydroTools.xml) <Layer tag="ICPRNode"
            ' pDEMAPL = (ArcHydroTools.xml) <Layer tag="RawDEM" 
            ' pVarAPL = (ArcHydroTools.xml) <Layer tag="VariableDefinition"
            ' pFloodPlainAPL = (ArcHydroTools.xml) <Layer tag="ICPRFloodPlain"
            '////////////////////////////////////////////

            Dim pApLayers As New ApLayers
            ' Required line layer for ICPR links. Its HYDROID, TYPE and NAME fields must exist and
            ' are added to the layer descriptor.
            pLinksAPL = pApLayers.Create("ICPRLink", True, ApLayer.ApLayerType.LayerOrTable, ApLayer.ApLayerCreation.None, Nothing, esriGeometryType.esriGeometryLine)
            pLinksAPL.AllowNull = False 'not allowed
            apFields = New ApFields
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.MustExistAndAddToApLayer) : apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TYPE", ApField.ApFieldMustExist.MustExistAndAddToApLayer) : apFields.Add(apField, apField.TagName)
            apField = apFields.Create("NAME", ApField.ApFieldMustExist.MustExistAndAddToApLayer) : apFields.Add(apField, apField.TagName)
            pLinksAPL.Fields = apFields
            pApLayers.Add(pLinksAPL, pLinksAPL.TagName)

            pNodesAPL = pApLayers.Create("ICPRNode", True, ApLayer.ApLayerType.LayerOrTable, ApLayer.ApLayerCreation.None, Nothing, esriGeometryType.esriGeometryPoint)
            pNodesAPL.AllowNull = False 'not allowed
            apFields = New ApFields
            apField = apFields.Create("NAME", ApField.ApFieldMustExist.MustExistAndAddToApLayer) : apFields.Add(apField, apField.TagName)
            pNodesAPL.Fields = apFields
            pApLayers.Add(pNodesAPL, pNodesAPL.TagName)

            Dim sName As String
            Dim tmpWorkspacePath As String
            Dim tmpGDBname As String
            Dim tmpWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
            Dim pLinkBaseLayer As ApLayer
            Dim pNodeBaseLayer As ApLayer
            'add result table if not there
            Dim bUseICPRField As Boolean
            ' Reads UseICPRField from the ICPR function parameters. A value that does not parse as
            ' Boolean (including an empty one) means True. For example, "false" gives False and
            ' keys the result table by FEATUREID, while "true" or a missing value keys it by NAME.
            If Not Boolean.TryParse(ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ICPR", "UseICPRField", "", ""), bUseICPRField) Then bUseICPRField = True

            ' pNodesAPL is reused here to build further descriptors. The real node descriptor is
            ' fetched again by tag after FindApLayers.
            pNodesAPL = pApLayers.Create("ICPRNodeResult", True, ApLayer.ApLayerType.Table)
            apFields = New ApFields
            If Not bUseICPRField Then
                apField = apFields.Create("FEATUREID", ApField.ApFieldMustExist.MustExistAndAddToApLayer) : apFields.Add(apField, apField.TagName)
            Else
                apField = apFields.Create("NAME", ApField.ApFieldMustExist.MustExistAndAddToApLayer) : apFields.Add(apField, apField.TagName)
            End If

            pNodesAPL.Fields = apFields
            pApLayers.Add(pNodesAPL, pNodesAPL.TagName)

            pNodesAPL = pApLayers.Create("VariableDefinition", True, ApLayer.ApLayerType.Table)
            apFields = New ApFields
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.MustExistAndAddToApLayer) : apFields.Add(apField, apField.TagName)
            apField = apFields.Create("VARNAME", ApField.ApFieldMustExist.MustExistAndAddToApLayer) : apFields.Add(apField, apField.TagName)
            pNodesAPL.Fields = apFields
            pApLayers.Add(pNodesAPL, pNodesAPL.TagName)

            ' Optional basin polygons. AllowNull is True, and the dataset check below skips this
            ' tag, so a run can proceed without basins.
            pNodesAPL = pApLayers.Create("ICPRBasin", True, ApLayer.ApLayerType.LayerOrTable, ApLayer.ApLayerCreation.None, Nothing, esriGeometryType.esriGeometryPolygon)
            pNodesAPL.AllowNull = True
            pApLayers.Add(pNodesAPL, pNodesAPL.TagName)

            pDEMAPL = pApLayers.Create("RawDEM", True, ApLayer.ApLayerType.Raster)
            pApLayers.Add(pDEMAPL, pDEMAPL.TagName)

            'find result write-to layers
            pFloodPlainAPL = pApLayers.Create("ICPRFloodPlain", False, ApLayer.ApLayerType.LayerOrTable, ApLayer.ApLayerCreation.MAKE_SURE_THERE_FILE_GDB_LAYERDATASET_OVERWRITE, Nothing, esriGeometryType.esriGeometryPolygon)
            apFields = New ApFields
            apField = apFields.Create("VARID", ApField.ApFieldMustExist.MustAlreadyExistButNotAdded, esriFieldType.esriFieldTypeInteger) : apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TSTYPEDESC", ApField.ApFieldMustExist.MustAlreadyExistButNotAdded, esriFieldType.esriFieldTypeString, "TSTYPEDESC", "TSTYPEDESC", 50) : apFields.Add(apField, apField.TagName)
            apField = apFields.Create("TSTIME", ApField.ApFieldMustExist.MustAlreadyExistButNotAdded, esriFieldType.esriFieldTypeDate) : apFields.Add(apField, apField.TagName)
            apField = apFields.Create("RASTERPATH", ApField.ApFieldMustExist.MustAlreadyExistButNotAdded, esriFieldType.esriFieldTypeString, "RASTERPATH", "RASTERPATH", 100) : apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DEPTHRASTERPATH", ApField.ApFieldMustExist.MustAlreadyExistButNotAdded, esriFieldType.esriFieldTypeString, "DEPTHRASTERPATH", "DEPTHRASTERPATH", 100) : apFields.Add(apField, apField.TagName)
            pFloodPlainAPL.Fields = apFields
            pApLayers.Add(pFloodPlainAPL, pFloodPlainAPL.TagName)

            ' Resolves every descriptor in pApLayers against the ArcHydroTools.xml configuration,
            ' using the caption and help topic for any dialog it shows.
            ApConfig.FindApLayers(pApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), exMessage1, m_caption, ApConfig.helpFileName, m_helpTopic, 1, 0, 1, 5, 100, 110, 0.8, 1, Nothing, 1)
            If pApLayers Is Nothing Then
                Exit Function
            End If

            'make sure all ap layers are not nothing
            bApLayersOK = True
            ' Stops at the first descriptor, other than ICPRBasin, that resolved to neither a
            ' layer nor a table, and reports it by its display name.
            For Each pApLayer As ApLayer In pApLayers.Values
                Dim sTagName As String = pApLayer.TagName
                sName = pApLayer.Name
                'exclude ICPRBasin layer
                If sTagName <> "ICPRBasin" AndAlso pApLayer.pLayer Is Nothing AndAlso pApLayer.pTable Is Nothing Then
                    MsgBox("Dataset for layer " & sName & " is not found.")
                    bApLayersOK = False
                    Exit For
                End If
            Next

            If bApLayersOK = False Then
                Exit Function
            End If
            ' Descriptors are read back by tag because the local variables were overwritten while
            ' building the collection.
            pLinksAPL = pApLayers.GetApLayerByTagName("ICPRLink")
            pLinkBaseLayer = pLinksAPL
            pLinkLayer = pLinksAPL.pLayer

            pNodesAPL = pApLayers.GetApLayerByTagName("ICPRNode")
            pNodeBaseLayer = pNodesAPL
            pNodeLayer = pNodesAPL.pLayer

            If pLinkLayer Is Nothing AndAlso pNodeLayer Is Nothing Then
                MsgBox("Neither ICPRLink nor ICPRNode layer is specified." & vbCrLf & "You need to specified at least one layer as input.")
                Exit Function
            Else
                ' When no link is selected, the user chooses between cancelling and processing all
                ' links. Choosing Yes selects every feature and marks the selection as temporary
                ' for the Finally block.
                pLinkSet = pLinkLayer
                Dim lFeatureSelection As ESRI.ArcGIS.Geodatabase.ISelectionSet = pLinkSet.SelectionSet
                If lFeatureSelection.Count = 0 Then
                    Dim nResponse As Integer = MsgBox("There are no selected features in layer " & pLinkLayer.Name & "." & vbCrLf & "Do you want to process all the features?", _
                                      vbYesNo, "Floodplain Delineation (Node)")
                    If nResponse = vbNo Then
                        exMessage1 = "Cancel"
                        Exit Function
                    Else
                        ' A Nothing query filter with a new-selection result selects all features
                        ' of the link layer.
                        pLinkSet.SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
                        lFeatureSelection = pLinkSet.SelectionSet
                        bLayerIsEmpty = False
                    End If
                End If
            End If

            pDEMAPL = pApLayers.GetApLayerByTagName("RawDEM")
            Dim pElevRasterLayer As IRasterLayer = pDEMAPL.pLayer


            'some optional layers
            pResultBaseLayer = pApLayers.GetApLayerByTagName("ICPRNodeResult")

            ' The result table is used below to resolve the positions of the chosen output fields.
            pTable = pResultBaseLayer.pTable

            pVarAPL = pApLayers.GetApLayerByTagName("VariableDefinition")
            Dim pVarTable As ITable = pVarAPL.pTable

            pBasinLayer1 = pApLayers.GetApLayerByTagName("ICPRBasin")
            If Not pBasinLayer1 Is Nothing Then
                pBasinLayer = pBasinLayer1.pLayer
            End If

            Dim pArrivalTimeAPL As ApLayer = pApLayers.GetApLayerByTagName("ICPRFloodPlain")
            Dim pFloodPlainLayer As ESRI.ArcGIS.Carto.IFeatureLayer = pArrivalTimeAPL.pLayer

            'let user pick up fields
            Dim apFieldsElev As ApFields = ApConfigGeoICPR.GetApFieldsElev(pVarTable)

            frm = New frmFieldPicker
            frm.init(apFieldsElev)
            frm.ShowDialog()

            ' The form reports a cancel through bCancelled. The Finally block still disposes it on
            ' this early exit.
            If frm.bCancelled = True Then
                Exit Function
            End If

            Dim apFieldsOutput As New ApFields
            ' Each selected list entry is looked up by its text in apFieldsElev, and the matching
            ' field is added under its own name, in selection-index order.
            For Each idx As Integer In frm.ListBox1.SelectedIndices
                sName = frm.ListBox1.Items(idx)
                apField = apFieldsElev.GetApFieldByName(sName)
                apFieldsOutput.Add(apField, apField.Name)
            Next
            frm.Close()
            frm.Dispose()
            frm = Nothing

            ' With no field chosen there is nothing to delineate, so the run ends without a
            ' message.
            If apFieldsOutput.Count <= 0 Then
                Exit Function
            End If
            ' Binds the chosen fields to their positions in the result table before they are
            ' handed to the delineation.
            apFieldsOutput.UpdateFieldsIndex(pTable)

            Dim tmpRasterWorkspacePath As String = ApHydro.RasterHelper.GetTempRasterWorkspace("")

            'delete unused temp files
            ApConfigWork.apProgMgr.pUtils.Try2RemoveTempFiles(tmpRasterWorkspacePath, "TMPX")
            'create temporary workspace for ICPR run first
            Dim sUniqueName As String
            Dim tmpRasterDirectory As String = tmpRasterWorkspacePath & "TMPR\"
            'create local folder for depth grid as well as grid created in GARNEMEX-GeoRAS
            Dim sDocName As String = ApConfigWork.apProgMgr.pMxDoc.ActiveView.FocusMap.Name
            Dim rasterPath As String = ApConfigWork.apProgMgr.GetRasterLocation(ApConfig.ConfigNodeName("ArcHydroTools.xml"), sDocName)

            'Append map document name to rasterPath
            If sDocName <> "" AndAlso rasterPath <> "" Then
                If Right(Trim(rasterPath), 1) <> "\" Then
                    rasterPath &= "\" & sDocName
                Else
                    rasterPath &= sDocName
                End If
            End If

            ' Falls back to C:\TEMP when no raster location is configured. The map name is not
            ' appended in that case.
            If rasterPath = "" Then
                rasterPath = "C:\TEMP"
            End If

            ' Both folders must exist before the delineation writes depth and working rasters into
            ' them.
            ApConfigWork.MakeSureDirectoryPathExists(rasterPath)
            ApConfigWork.MakeSureDirectoryPathExists(tmpRasterDirectory)

            ' Picks a directory name with the TMPX prefix and a .gdb extension that is not yet
            ' used in the temporary workspace. sUniqueName receives the chosen base name ByRef.
            tmpGDBname = ApConfig.GetUniqueDirName(tmpRasterWorkspacePath, "TMPX", sUniqueName, ".gdb", False, 10000)
            ApConfigWork.apProgMgr.SetMsg("Create " & tmpRasterWorkspacePath & tmpGDBname)
            Dim bGDBCreated As Boolean
            ' Opens or creates that file geodatabase and passes it on as the scratch workspace for
            ' the run.
            tmpWorkspace = ApConfigWork.apProgMgr.pUtils.Try2OpenOrCreateFileGDB(tmpRasterWorkspacePath, tmpGDBname, 0, bGDBCreated, Nothing, True)
            ' Hands all resolved layers, the chosen fields, the output paths and the UseICPRField
            ' choice to the shared delineation routine. The caller's exMessage receives its
            ' message.
            ApConfigGeoICPR.FloodPlainDelineationLinkR(ApConfigWork.apProgMgr, pLinkBaseLayer, pNodeBaseLayer, pElevRasterLayer, pResultBaseLayer, pBasinLayer, pArrivalTimeAPL, apFieldsOutput, rasterPath, exMessage1, tmpWorkspace, tmpRasterDirectory, bUseICPRField, Nothing, exMessage)
        Catch ex As Exception
            ' Shows the exception with its full text, including the stack trace. The Finally block
            ' still runs afterwards.
            MsgBox(Me.GetType.Name & ", " & ex.ToString)
            Exit Function
        Finally
            ' This disposes the form and clears its reference when the run ended before the normal
            ' close, such as on cancel or error.
            If Not frm Is Nothing Then
                frm.Dispose()
                frm = Nothing
            End If
            ' Only a selection made by this run is cleared. A selection the user made beforehand
            ' is left as it was, and the view is refreshed to show the change.
            If bLayerIsEmpty = False AndAlso Not pLinkSet Is Nothing Then
                pLinkSet.Clear()
                ApConfig.pDoc.ActiveView.Refresh()
            End If
            ' Releases the COM reference to the result table so the underlying dataset is not held
            ' after the command finishes.
            If Not pTable Is Nothing Then
                ReleaseComObject(pTable)
                pTable = Nothing
            End If
        End Try
    End Function
End Class
