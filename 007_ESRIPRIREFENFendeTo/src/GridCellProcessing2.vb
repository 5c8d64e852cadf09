' Runs an ArcMap command that intersects subbasin polygons with a rainfall grid-cell layer and
' writes, for each intersected piece, an area value and a flow-length value taken from a
' flow-direction raster. OnClick checks the document and configuration, reads a default spatial
' reference from a schema database, and shows a modal form; later steps read the grid type and
' spatial reference from that shared form object. ModclarkWp resolves the input layers through the
' program manager and hands them to ModclarkWk, which projects and copies the subbasins and asks
' ModclarkProcessWp for the grid-cell and projected-subbasin definitions. ModclarkWk then builds
' the grid, intersects it with the subbasins, and fills the fields. ModclarkProcessWp sets
' m_rainGridName, which ModclarkWk needs right after that call, and status and error text return
' to OnClick through the ByRef exMessage string.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Windows.Forms
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
''' <summary>
''' Exposes the command to COM; the three GUID constants below fix the class, interface and events
''' identifiers used at registration, so changing any of them makes a different COM class as far as
''' registration is concerned.
''' </summary>
<ComClass(GridCellProcessing2.ClassId, GridCellProcessing2.InterfaceId, GridCellProcessing2.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.GridCellProcessing2")> _
Public Class GridCellProcessing2
    Inherits BaseCommand

    Public Const ClassId As String = "d505b893-dcc9-419a-ae5a-b4fa182761ba"
    Public Const InterfaceId As String = "f09c93b7-02fb-4c49-8be6-c4d8ac29d0ad"
    Public Const EventsId As String = "6a4875f9-98f9-44ee-865b-7f343f48212f"

    ''' <summary>
    ''' Set once in OnCreate from the hook and used for the document, the window handle and layer
    ''' helpers.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Reassigned during ModclarkWk: first to the newly created grid-cell map, then to the map
    ''' found by the project's element name, which may be Nothing.
    ''' </summary>
    Private m_map As IMap
    ''' <summary>
    ''' Captured in OnClick from the original focus map and refreshed in ModclarkWk's Finally block,
    ''' so the view refreshed at the end is the one active when the command started.
    ''' </summary>
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnClick and reused by ModclarkWk to reset the busy cursor, so ModclarkWk depends
    ''' on OnClick having run first.
    ''' </summary>
    Private m_mousecursor As IMouseCursor

    ''' <summary>
    ''' Shared helper for opening, copying, intersecting and deleting feature classes and for
    ''' building the grid cells.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen
    ''' <summary>
    ''' Tag of the grid-cell layer, either "HRAP_Alb" or "SHG_Layer", set by ModclarkProcessWp from
    ''' the form's choice; ModclarkWk uses it right after that call to pick the cell layer out of
    ''' the returned collection.
    ''' </summary>
    Private m_rainGridName As String

    ''' <summary>
    ''' Sets the button's captions, loads the configuration so the help file name is known before
    ''' any click, and reads the configured help topic.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Me.m_app = CType(hook, IApplication)
        MyBase.m_bitmap = Nothing
        MyBase.m_category = HMSConfig.ToolsCategory
        MyBase.m_caption = "Grid Cell Processing"
        MyBase.m_message = "Grid Cell Processing"
        MyBase.m_name = m_category & "_" & m_caption
        MyBase.m_toolTip = m_caption

        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        MyBase.m_helpFile = ApConfig.helpFileName

        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, _
        "GridCellProcessing", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Function_HelpLink), "", "")

        ' An empty configured help link falls back to the caption; ModclarkWp then trims it and
        ' replaces spaces, so "Grid Cell Processing" becomes the anchor "Grid_Cell_Processing".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    ''' <summary>
    ''' Validates the document and configuration, finds a default spatial reference, and shows the
    ''' input form; processing runs only if the form holder is still set after the dialog closes.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim exMessage As String = ""
        Dim bDidPreprocessing As Boolean = False
        Dim dbWrkFact As IWorkspaceFactory
        Dim dbWrk As IWorkspace
        Dim dbProps As IPropertySet
        Dim projSpatialRef As ISpatialReference

        Try
            m_doc = CType(Me.m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' Nothing has been opened yet, so returning here needs no cleanup beyond the Finally
            ' block, which skips the Nothing references.
            If (Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True)) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' The configuration is loaded again on every click, so a failed reload stops the
            ' command even though OnCreate loaded it before.
            If (Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")) Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Return
            End If


            'Set the cursor to busy
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            'Open workspace and get projection coder of HRAP grid
            dbProps = New PropertySet
            ' The file name is appended straight to AppPath, so AppPath must already end with a
            ' path separator.
            dbProps.SetProperty("DATABASE", ApConfig.AppPath() & "GeoHMSSchema.mdb")
            dbWrkFact = New AccessWorkspaceFactory
            ' The application window handle is passed as the parent for any prompt the factory
            ' raises while opening.
            dbWrk = dbWrkFact.Open(dbProps, m_app.hWnd)
            If Not dbWrk Is Nothing Then
                Dim fws As IFeatureWorkspace = dbWrk
                ' The spatial reference of the HRAP_Alb feature class becomes the form's default;
                ' the map's own spatial reference is used only when none was obtained.
                Dim fc As IFeatureClass = fws.OpenFeatureClass("HRAP_Alb")
                If Not fc Is Nothing Then
                    Dim gds As IGeoDataset = fc
                    projSpatialRef = gds.SpatialReference
                End If
            End If

            If projSpatialRef Is Nothing Then projSpatialRef = m_map.SpatialReference

            'Get user input
            If Not HMSModClarkMethodForms.ModClarkMethodForm Is Nothing Then
                ' Closes any earlier instance so the shared holder refers to only one form.
                HMSModClarkMethodForms.ModClarkMethodForm.Close()
            End If
            ' The form keeps the chosen spatial reference and grid option, which ModclarkWk and
            ' ModclarkProcessWp read after ShowDialog returns, so the form object must stay
            ' referenced.
            HMSModClarkMethodForms.ModClarkMethodForm = New frmModClarkMethod(projSpatialRef)
            HMSModClarkMethodForms.ModClarkMethodForm.ShowDialog()
            ' Cancel is recognised only by the shared holder being Nothing once the dialog closes;
            ' a dialog that closes without clearing it goes on to processing.
            If HMSModClarkMethodForms.ModClarkMethodForm Is Nothing Then
                'canceled
                Return
            Else
                'preprocessing
                ModclarkWp(exMessage)

                ' The success text set at the end of ModclarkWk is also shown through this message
                ' box; only an empty string or the text "20000" is kept silent.
                If Not exMessage = "" AndAlso Not exMessage = CStr(20000) Then
                    MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                End If
            End If

        Catch cancelEx As System.Exception
            ' An exception whose message is exactly "20000" ends the command without a message
            ' box; any other exception text is shown.
            If StrComp(cancelEx.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(cancelEx.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
            ' Runs on every exit, including the early returns, and releases each COM reference
            ' this method still holds.
            If Not dbProps Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(dbProps)
                dbProps = Nothing
            End If
            If Not dbWrkFact Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(dbWrkFact)
                dbWrkFact = Nothing
            End If
            If Not dbWrk Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(dbWrk)
                dbWrk = Nothing
            End If
            If Not projSpatialRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(projSpatialRef)
                projSpatialRef = Nothing
            End If
        End Try
        Return
    End Sub


    'Preprocessing
    ' -------------------------------------------------------------------------
    Private Sub ModclarkWp(ByRef exMessage As String)
        ' Builds definitions for four layers (FlowDirGrid raster, Subbasin with a NAME field,
        ' FlowLength raster, and a new GridCellIntersect feature layer), resolves them with the
        ' dialog parameters through GetApLayersByCollection, and passes the result to ModclarkWk;
        ' failures come back in exMessage rather than as exceptions.
        Try

            Dim tmpFeat As ApField
            Dim tmpFields As ApFields
            Dim tmpLayer As ApLayer
            Dim tmpLayers As ApLayers

            Dim vOut As dCollection
            Dim dParams As dCollection

            'Get current project id
            Dim newValue As String = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "ActiveProjectID", "", "")

            ' An empty active project ID becomes 999, giving names such as "GridCellIntersect999";
            ' a non-numeric value still goes into the layer name but leaves HMSConfig.ProjectID
            ' unchanged.
            newValue = IIf(newValue = "", 999, newValue)


            If IsNumeric(newValue) Then
                HMSConfig.ProjectID = CLng(newValue)
            End If

            'FIll in the layer names
            tmpLayers = New ApLayers

            tmpLayer = tmpLayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.AP_RASTER_LAYER)
            tmpLayers.Add(tmpLayer, tmpLayer.TagName)


            tmpLayer = tmpLayers.Create("Subbasin", True, ApLayer.ApLayerType.AP_FEATURE_LAYER)
            tmpFields = tmpLayer.Fields
            ' NAME is declared as a field that must exist, and ModclarkWk checks every subbasin
            ' for null values in it.
            tmpFeat = tmpFields.Create("NAME", ApField.ApFieldMustExist.AP_MUST_EXIST, esriFieldType.esriFieldTypeString)
            tmpFields.Add(tmpFeat, tmpFeat.TagName)
            tmpLayer.Fields = tmpFields
            tmpLayers.Add(tmpLayer, tmpLayer.TagName)

            tmpLayer = tmpLayers.Create("FlowLength", True, ApLayer.ApLayerType.AP_RASTER_LAYER, Nothing, Nothing, esriGeometryType.esriGeometryNull, Nothing, True)
            ' GridCellIntersect shares the Subbasin field list object, so both declare NAME; the
            ' field cleanup in ModclarkWk keeps fields named in this list plus required fields,
            ' MOD_AREA and FLOWLENGTH.
            tmpLayers.Add(tmpLayer, tmpLayer.TagName)

            ' The output layer is created new and named with the project ID, so project 12 gives
            ' "GridCellIntersect12"; ModclarkWk later uses this name for both geodatabase copies.
            tmpLayer = tmpLayers.Create("GridCellIntersect", False, ApLayer.ApLayerType.AP_FEATURE_LAYER, ApLayer.ApLayerCreation.AP_CREATE_NEW, Nothing, esriGeometryType.esriGeometryNull, Nothing, False, "GridCellIntersect" & newValue)
            tmpLayer.AliasName = "GridCellIntersect" & newValue
            tmpLayer.Desc = "Grid Cell Intersection"
            tmpLayer.Fields = tmpFields
            tmpLayers.Add(tmpLayer, tmpLayer.TagName)

            'layer names specific to this method
            'prepare any input parameter needed
            '================================
            dParams = New dCollection

            dParams.Add(Me.m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Generic_Caption))
            ' The help link is AppPath, the help file name, the manual page and the topic anchor
            ' joined together, with the topic trimmed and spaces turned into underscores.
            dParams.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Generic_Help))
            dParams.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Function_HelpLink))
            dParams.Add(ApConfigBasic.ProgDebugLevel, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Function_DebugLevel))
            ' The focus map name is passed as the driver entry, so the resolved layers relate to
            ' the map that was active on the click.
            dParams.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Generic_Driver))
            dParams.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Config_FunctionGroup))

            '================================
            vOut = ApConfigWork.apProgMgr.GetApLayersByCollection(tmpLayers, dParams)
            ' A Nothing result means no definition came back, and the message shown in OnClick
            ' reports the cancel.
            If vOut Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Return
            End If

            'use input layer name in this method!
            'must decalre the apLayers in the calling module
            tmpLayers = vOut.GetValue(0)

            ' Index 0 holds the resolved layers and index 1 an ApError; if both are Nothing the
            ' method returns with exMessage unchanged, which OnClick treats as nothing to report.
            If tmpLayers Is Nothing Then
                Dim er As ApError

                er = vOut.GetValue(1)

                If Not er Is Nothing Then
                    exMessage = er.Message
                    Return
                End If
            Else
                ' The string ModclarkWk returns is ignored here; its outcome reaches OnClick only
                ' through exMessage.
                ModclarkWk(tmpLayers, exMessage)
            End If

            'do not return any valur from here. exit gracefully which means no error occurred
            'errors are returned using the er.message property
        Catch exp As Exception
            ' Stores the full exception text, stack trace included, for OnClick to show.
            exMessage = exp.ToString
        End Try
    End Sub


    'Working function
    ' -------------------------------------------------------------------------
    Public Function ModclarkWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        'Declare layers as their specific type here
        Dim flowDirLayer As ApLayer

        ' Reads the resolved layers, checks subbasin names, copies the subbasins into a dataset
        ' named after the map element and factory code, and builds the HRAP or SHG cells over the
        ' projected subbasin extent. It intersects cells with subbasins, copies the result twice,
        ' and writes MOD_AREA and a per-piece mean flow length into FLOWLENGTH. The returned
        ' string is set only on failure paths; success is reported through exMessage.
        Dim FlowDirRL As IRasterLayer
        Dim flowDirRb As IGeoDataset

        Dim flowLenRL As IRasterLayer
        Dim flowLenRb As IGeoDataset

        Dim subbasinApLayer As ApLayer
        Dim subbasinFL As IFeatureLayer
        Dim subbasinFc As IFeatureClass
        Dim subbasinFb As IGeoDataset

        Dim projSubbasinApLayer As ApLayer
        Dim projSubbasinFC As IFeatureClass
        Dim projSubbasinDs As IDataset
        Dim projSubbasinGds As IGeoDataset
        Dim projSubbasinFL As IFeatureLayer

        Dim cellApLayer As ApLayer
        Dim cellFL As IFeatureLayer
        Dim cellFc As IFeatureClass

        Dim gridCellIntersectApLayer As ApLayer
        Dim gridCellIntersectFL As IFeatureLayer
        Dim gridCellIntersectFc As IFeatureClass
        Dim gridCellDatasetName As String
        Dim projectDsName As String
        Dim projSpatialRef As ISpatialReference
        Dim aFields As IFields
        Dim maFields As IFields
        Dim newName As String
        Dim psOut As ApFields
        Dim tableView As ESRI.ArcGIS.Carto.IDisplayTable
        Dim aV As Object
        Dim unionRows As ICursor
        Dim unionRow As IRow
        Dim attTable As ITable
        Dim dataset As IDataset
        Dim areaV As Double
        Dim idxModArea As Integer
        Dim clon As IClone
        Dim oldFactor As Double
        Dim oldUnits As Double
        Dim mathOp As IMathOp
        Dim rasterOp As IHydrologyOp

        Dim camapArr As IVariantArray

        'Zonal stats
        Dim minDistGrid As IGeoDataset
        ' One zonal operator serves both zonal passes: the minimum per subbasin and the mean per
        ' intersected piece.
        Dim zonalOp As IZonalOp
        Dim subbasinFd As IFeatureClassDescriptor
        Dim idxFoundFlen As Integer
        Dim featIn As IFeature
        Dim fieldCalcGPUtil As IGPUtilities2
        Dim defWksName As String
        Dim geoProc As IGeoProcessor
        Dim strWhere As String
        Dim workspace As IWorkspace
        Dim newLayers As ApLayers
        Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureCursor

        Try

            'Prepare needed layers
            '================================
            flowDirLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            ' The FlowDirGrid definition must resolve to a raster layer, since its pLayer is cast
            ' to IRasterLayer.
            FlowDirRL = flowDirLayer.pLayer
            flowDirRb = FlowDirRL.Raster


            subbasinApLayer = apLayers.GetApLayerByTagName("Subbasin")
            subbasinFL = subbasinApLayer.pLayer
            subbasinFc = subbasinFL.FeatureClass
            subbasinFb = subbasinFc


            'Check for any null NAME attribute
            fc = subbasinFc.Search(Nothing, False)
            ' Scans the subbasins and stops at the first null NAME; Yes continues processing,
            ' while No leaves through Exit Try with exMessage unchanged, so OnClick shows nothing
            ' unless a message was already set.
            Dim f As ESRI.ArcGIS.Geodatabase.IFeature = fc.NextFeature
            Dim value As Object
            Dim fidx As Integer = subbasinFc.FindField("NAME")
            Dim msg As String
            Dim res As Object

            While Not f Is Nothing
                value = f.Value(fidx)

                If IsDBNull(value) Then
                    msg = "Null value found for NAME field. You will not be able to export the grid cell parameters."
                    msg = msg & vbLf & "Do you want to proceed?"
                    res = MsgBox(msg, MsgBoxStyle.YesNo, "Gridcell processing")
                    If res = MsgBoxResult.Yes Then
                        Exit While
                    Else
                        Exit Try
                    End If
                End If

                'Advance
                f = fc.NextFeature
            End While

            ' Releases the scan cursor before any copy or delete touches the same workspace.
            If Not fc Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fc)
                fc = Nothing
            End If

            ' Only the name and field list of this definition are used later; its layer object is
            ' replaced by new feature layers over the geodatabase copies.
            gridCellIntersectApLayer = apLayers.GetApLayerByTagName("GridCellIntersect")
            gridCellIntersectFL = gridCellIntersectApLayer.pLayer


            'Set up needed environment
            '================================
            exMessage = m_hmsFunctions.ReturnMetersPerUnit(flowDirRb, m_map, oldUnits, oldFactor, False)
            ' A non-empty message stops processing; on success oldUnits holds the factor that
            ' later scales the mean flow length.
            If Not exMessage = "" Then
                Exit Try
            End If

            'Set up workspace
            dataset = subbasinFc
            ' The subbasins' workspace receives the working dataset and both copies of the
            ' intersect result.
            workspace = dataset.Workspace
            projSpatialRef = subbasinFb.SpatialReference

            'Define working workspace
            projSpatialRef = HMSModClarkMethodForms.ModClarkMethodForm.m_sr
            ' The spatial reference chosen in the form drives the dataset, the layer names and the
            ' grid; high precision is set on that same form object before the dataset is created
            ' with it.
            Dim scp As IControlPrecision2 = projSpatialRef

            scp.IsHighPrecision = True

            'Create a dataset to hold results of further processing
            projectDsName = ApConfigWork.apProgMgr.GetElementName(m_doc.FocusMap)
            Dim wsf As IFeatureWorkspace = workspace

            ' A map element named "Basin" and factory code 1234 give "GC_Basin_1234", a name the
            ' new map below shares.
            defWksName = "GC_" & projectDsName & "_" & projSpatialRef.FactoryCode

            ' An existing dataset is reused with whatever spatial reference it already has; only a
            ' missing one is created with projSpatialRef.
            projSubbasinDs = m_hmsFunctions.OpenFeatureDataset(wsf, defWksName)
            If projSubbasinDs Is Nothing Then
                projSubbasinDs = wsf.CreateFeatureDataset(defWksName, projSpatialRef)
            End If

            'Copy/create projected feature class
            Dim projSubbasinName As String = subbasinApLayer.Name & "_" & projSpatialRef.FactoryCode
            ' An earlier projected copy is deleted when it can be, so the copy below re-creates it
            ' from the current subbasins.
            projSubbasinFC = m_hmsFunctions.OpenFeatureClass(wsf, projSubbasinName)
            If Not projSubbasinFC Is Nothing Then
                'Delete the feature class
                dataset = projSubbasinFC
                If dataset.CanDelete Then
                    dataset.Delete()
                End If
            End If

            'Copy subbasins
            m_hmsFunctions.CopyFeatureClassWithData2(m_app, subbasinFc, defWksName, projSubbasinName, wsf, 0, Nothing, True)
            ' The copy helper does not hand back the new class, so it is opened again by name.
            projSubbasinFC = m_hmsFunctions.OpenFeatureClass(wsf, projSubbasinName)

            'Create new map
            Dim newMapName As String
            ' The map is created only once for a given project name and factory code; later runs
            ' reuse it.
            newMapName = "GC_" & projectDsName & "_" & projSpatialRef.FactoryCode
            Dim bMapExist As Boolean = m_utilsGen.ElementNameExist(m_doc, newMapName)
            If Not bMapExist Then
                'Map
                m_utilsGen.CreateMap(m_doc, newMapName, True, newMapName)
            End If

            Dim newMap As IMap = m_utilsGen.GetMapByElementName(m_doc, newMapName, False)
            If Not newMap Is Nothing Then
                ' Making the new map the active view changes FocusMap, so m_map is read again for
                ' the vector-location lookup below.
                m_doc.ActiveView = newMap
                m_doc.UpdateContents()
                m_map = m_doc.FocusMap
            End If

            'HMS configuration location for saving feswature class to geodatabase

            Dim gdbLoc As String
            ' Reads the vector location registered for the current focus map's name and registers
            ' it for the new map name, so outputs made for the new map go to the same place.
            gdbLoc = ApConfigWork.apProgMgr.GetVectorLocation(HMSConfig.HMSConfigNodeName, m_map.Name)

            ApConfigWork.apProgMgr.SetVectorLocation(HMSConfig.HMSConfigNodeName, gdbLoc, newMapName)

            '================================

            'Expland projected subbasin layer
            Dim projSubbasinLayer As IFeatureLayer = New FeatureLayer

            ' The projected subbasins are shown in the new map as their own layer; the intersect
            ' below uses the SubbasinProj layer from ModclarkProcessWp instead.
            projSubbasinLayer.FeatureClass = projSubbasinFC
            projSubbasinLayer.Name = projSubbasinFC.AliasName

            projSubbasinGds = projSubbasinFC
            m_hmsFunctions.ExpandLayer(projSubbasinLayer, False)
            m_utilsGen.AddLayer(m_app, projSubbasinLayer)

            '================================
            newLayers = ModclarkProcessWp(exMessage, projSpatialRef.FactoryCode)
            ' ModclarkProcessWp sets m_rainGridName as a side effect; an error text or a Nothing
            ' result stops here, before any grid is built.
            If Not exMessage = "" Then
                Exit Try
            End If
            If newLayers Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Try
            End If

            ' Relies on the m_rainGridName value set by the call above.
            cellApLayer = newLayers.GetApLayerByTagName(m_rainGridName) 'use HRAP or SHG grid selected in the form
            m_mousecursor.SetCursor(2)

            'create equivalent to HRAP cell layer. Match spatial reference of switching to the project
            'of projection coder defined in Prepare... if using SHG
            Dim clipEnvelope As IEnvelope = projSubbasinGds.Extent

            ' The grid is clipped to the extent of the projected subbasins, and the SHG branch
            ' also needs a fishnet origin.
            If HMSModClarkMethodForms.ModClarkMethodForm.optSHG.Checked Then
                'Use projected origin
                Dim aPoint As IPoint
                ' For factory code 102039 the origin comes from the projected subbasins' spatial
                ' reference; any other code uses (0, 0) in projSpatialRef.
                If projSpatialRef.FactoryCode = 102039 Then
                    aPoint = m_hmsFunctions.GetProjectedOriginPoint(projSubbasinGds.SpatialReference)
                Else
                    aPoint = New Point
                    aPoint.X = 0
                    aPoint.Y = 0
                    aPoint.SpatialReference = projSpatialRef
                End If
                ' The origin is saved in the configuration under GridCellProcess; CStr formats it
                ' with the current culture's decimal separator.
                ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellProcess", "FishnetOriginX", CStr(aPoint.X), "")
                ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, "GridCellProcess", "FishnetOriginY", CStr(aPoint.Y), "")
                cellFc = m_hmsFunctions.ModClarkMakeSHGGrid(aPoint, clipEnvelope, cellApLayer, m_app)
            Else
                ' The HRAP branch needs no origin point but is given the current map.
                cellFc = m_hmsFunctions.ModClarkMakeHRAPGrid(clipEnvelope, cellApLayer, m_app, m_map)
            End If

            cellFL = cellApLayer.pLayer
            cellFL.FeatureClass = cellFc

            'Get needed layers
            '================================
            projSubbasinApLayer = newLayers.GetApLayerByTagName("SubbasinProj")

            ' The intersect input is the SubbasinProj layer resolved by ModclarkProcessWp.
            projSubbasinFL = projSubbasinApLayer.pLayer

            dataset = cellFc
            ' The temporary intersect output is written into the cell feature class's workspace,
            ' which can differ from the subbasin workspace.
            workspace = dataset.Workspace

            Dim factor2 As Double
            ' The spatial reference's XY units come back in factor2, which is divided by 1000 and
            ' passed as the intersect's last argument; units of 10000 give 10.
            projSpatialRef.GetFalseOriginAndUnits(0, 0, factor2)
            factor2 = factor2 / 1000

            'Intersect projSubbasinFL and cellFc
            gridCellIntersectFc = m_hmsFunctions.IntersectFeatureClasses(projSubbasinFL, cellFL, workspace, gridCellIntersectApLayer.Name & "ProjTmp", factor2)

            'copy output to geodatabase
            gridCellDatasetName = gridCellIntersectApLayer.Name & "_" & projSpatialRef.FactoryCode
            ' Copies the temporary result into the working dataset as, for example,
            ' "GridCellIntersect12_1234", then deletes the temporary class if it can be deleted.
            m_hmsFunctions.CopyFeatureClassWithData2(m_app, gridCellIntersectFc, defWksName, gridCellDatasetName, wsf, 0, Nothing, True)

            'Delete feature class
            dataset = gridCellIntersectFc
            If dataset.CanDelete Then
                dataset.Delete()
            End If

            'Open newly copied feature class from geodatabase
            gridCellIntersectFc = m_hmsFunctions.OpenFeatureClass(wsf, gridCellDatasetName)

            'Add MOD_AREA if not present in the intersect feature
            idxModArea = gridCellIntersectFc.FindField("MOD_AREA")
            ' MOD_AREA is added as a nullable double with precision 14 and scale 3 only when the
            ' intersect did not carry it over.
            If idxModArea < 0 Then
                'Does not exist. Create it
                Dim ao As ITable = gridCellIntersectFc
                ApConfigGP.AddFieldAO(ao, "MOD_AREA", esriFieldType.esriFieldTypeDouble, True, 14, 3, "")
                ' The field was added through the ITable view of the same class, and the index is
                ' looked up again afterwards.
                gridCellIntersectFc = ao
                idxModArea = gridCellIntersectFc.FindField("MOD_AREA")
            End If

            fc = gridCellIntersectFc.Search(Nothing, False)
            f = fc.NextFeature
            ' MOD_AREA is the geometry area divided by 1,000,000, so a piece of 2,500,000 square
            ' units gets 2.5.
            Dim idxArea As Integer = gridCellIntersectFc.FindField(gridCellIntersectFc.AreaField.Name)
            While Not f Is Nothing

                areaV = f.Value(idxArea)

                If idxModArea >= 0 Then
                    f.Value(idxModArea) = areaV / 1000000
                End If

                'Advance
                f.Store()
                f = fc.NextFeature
            End While

            If Not fc Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fc)
                fc = Nothing
            End If

            ' The working copy is shown in the grid-cell map, which is still active at this point.
            gridCellIntersectFL = New FeatureLayer

            gridCellIntersectFL.FeatureClass = gridCellIntersectFc
            gridCellIntersectFL.Name = gridCellIntersectFc.AliasName

            m_utilsGen.AddLayer(m_app, gridCellIntersectFL)

            ' Switches back to the map whose element name is the project name; if none is found
            ' m_map becomes Nothing and the active view stays unchanged.
            m_map = m_utilsGen.GetMapByElementName(m_doc, projectDsName, False)
            If Not m_map Is Nothing Then
                m_doc.ActiveView = m_map
                m_doc.UpdateContents()
            End If

            ' A second copy with the plain layer name, for example "GridCellIntersect12", goes
            ' into the project-named dataset; every later step edits and joins this copy, not the
            ' one in the working dataset.
            m_hmsFunctions.CopyFeatureClassWithData2(m_app, gridCellIntersectFc, projectDsName, gridCellIntersectApLayer.Name, wsf, 0, Nothing, True)
            gridCellIntersectFc = m_hmsFunctions.OpenFeatureClass(wsf, gridCellIntersectApLayer.Name)

            'Add the layer to the map
            gridCellIntersectFL = New FeatureLayer
            gridCellIntersectFL.FeatureClass = gridCellIntersectFc
            gridCellIntersectFL.Name = gridCellIntersectFc.AliasName
            m_utilsGen.AddLayer(m_app, gridCellIntersectFL)

            'make raster layers
            '================================
            Dim outEnv As IRasterAnalysisEnvironment
            ' The analysis environment is taken from the flow-direction raster; on failure the
            ' message is both returned and left in exMessage.
            outEnv = ApHydro.RasterHelper.SetNewDefaultEnvironment(flowDirRb, exMessage, Nothing)
            If Not exMessage = "" Then
                ModclarkWk = exMessage
                Exit Try
            End If

            'Prepare flow length layer
            '================================
            rasterOp = New RasterHydrologyOp

            ' The FlowLength layer is optional; without it, downstream flow length is computed
            ' from flow direction, since the second FlowLength argument selects upstream.
            flowLenRL = apLayers.GetApLayerByTagName("FlowLength").pLayer
            If flowLenRL Is Nothing Then
                'Detected possible memory problem. Make raster layer from dataset in case
                flowLenRb = rasterOp.FlowLength(flowDirRb, False)
            Else
                flowLenRb = flowLenRL.Raster
            End If
            ' With a debug level above zero, each intermediate raster is added to the map for
            ' inspection.
            If ApConfigBasic.ProgDebugLevel > 0 Then
                m_utilsGen.AddRasterLayer(m_app, flowLenRb, "FlowLength", True, True)
            End If

            zonalOp = New RasterZonalOp
            subbasinFd = New FeatureClassDescriptor
            ' The zones are the object IDs of the original, unprojected subbasin class.
            subbasinFd.Create(subbasinFc, Nothing, subbasinFc.OIDFieldName)

            mathOp = New RasterMathOps

            ' Takes the minimum flow length per subbasin, ignoring NoData, and the Minus below
            ' measures each cell from its subbasin's lowest value: a cell at 8200 in a zone whose
            ' minimum is 3200 becomes 5000.
            minDistGrid = zonalOp.ZonalStatistics(subbasinFd, flowLenRb, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)
            If ApConfigBasic.ProgDebugLevel > 0 Then
                m_utilsGen.AddRasterLayer(m_app, minDistGrid, "MinFlowLength", True, True)
            End If

            'Retrieve only the part within the subbasin
            minDistGrid = mathOp.Minus(flowLenRb, minDistGrid)
            If ApConfigBasic.ProgDebugLevel > 0 Then
                m_utilsGen.AddRasterLayer(m_app, minDistGrid, "SubbasinFlowLength", True, True)
            End If

            '================================


            '9. Prepare a grid with distance from the downstream end of subbasins to upstream points
            '================================
            ' this will give me length of flow per grid cell, time to tavel, average veloc. per grid cell
            '================================
            Dim gridCellIntersectIntermFd As IFeatureClassDescriptor
            ' The second zonal pass uses each intersected piece, by object ID, as its own zone.
            gridCellIntersectIntermFd = New FeatureClassDescriptor
            gridCellIntersectIntermFd.Create(gridCellIntersectFc, Nothing, gridCellIntersectFc.OIDFieldName)

            Dim subbasinIntermFb As IGeoDataset = gridCellIntersectIntermFd

            m_mousecursor.SetCursor(2)
            ' The zonal table summarises the rebased flow length per piece; its MEAN column is
            ' copied into FLOWLENGTH below.
            Dim gridCellIntersectTableRes As ITable = m_hmsFunctions.GetZonalTable(zonalOp, subbasinIntermFb, minDistGrid, True, 0)

            m_mousecursor.SetCursor(2)

            'Add flowlength to new cell layer
            idxFoundFlen = gridCellIntersectFc.FindField("FLOWLENGTH")
            ' FLOWLENGTH is added with the same nullable double layout as MOD_AREA when it is
            ' missing.
            If idxFoundFlen < 0 Then
                'Does not exist. Create it
                Dim ao As ITable = gridCellIntersectFc
                ApConfigGP.AddFieldAO(ao, "FLOWLENGTH", esriFieldType.esriFieldTypeDouble, True, 14, 3, "")
                gridCellIntersectFc = ao
                idxFoundFlen = gridCellIntersectFc.FindField("FLOWLENGTH")
            End If

            ' The table is joined to the layer on the piece OID against the table's VALUE column,
            ' so joined columns appear as "<table browse name>:MEAN".
            Dim gridCellDs As IDataset = gridCellIntersectTableRes

            'Join the zonal table to the intersect layer
            ApHydro.GDBHelper.JoinTableToLayer(gridCellIntersectFL, gridCellIntersectTableRes, _
                                        gridCellIntersectFc.OIDFieldName, "VALUE", exMessage)

            '================================

            tableView = gridCellIntersectFL
            ' The display table carries the joined columns, while values are written to the
            ' underlying feature fetched by OID.
            attTable = tableView.DisplayTable

            unionRows = attTable.Search(Nothing, False)
            unionRow = unionRows.NextRow

            fieldCalcGPUtil = New GPUtilities
            ' Edits in the loop run inside this edit session, which is closed after the loop or in
            ' the Catch block.
            fieldCalcGPUtil.SetupEditSession(gridCellIntersectFc)

            While Not unionRow Is Nothing
                ' A piece with a null MEAN keeps a null FLOWLENGTH and is set to 0 by the
                ' geoprocessing steps below.
                featIn = gridCellIntersectFc.GetFeature(unionRow.OID)
                aV = unionRow.Value(attTable.FindField(gridCellDs.BrowseName & ":MEAN"))

                If Not IsDBNull(aV) Then
                    ' The mean is scaled by oldUnits and divided by 1000: a mean of 5000 with
                    ' oldUnits 0.3048 gives 1524, then 1.524.
                    aV = (aV * oldUnits) / 1000

                    If idxFoundFlen >= 0 Then
                        featIn.Value(idxFoundFlen) = aV
                        featIn.Store()
                    End If
                End If

                unionRow = unionRows.NextRow
            End While

            If Not unionRows Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(unionRows)
                unionRows = Nothing
            End If

            ' The zonal table is deleted after its values are copied and before the edit session
            ' and joins are removed.
            If gridCellDs.CanDelete Then
                gridCellDs.Delete()
            End If

            fieldCalcGPUtil.CleanupEditSession(False)

            ' Removing the joins leaves only the class's own fields for the cleanup below.
            ApHydro.GDBHelper.RemoveAllJoinsLayer(gridCellIntersectFL, exMessage)

            'Remove fields not defined for the grid cell intersect layer
            '================================
            Dim i As Integer

            ' Iterating a clone of the field set keeps the loop's indexes stable while fields are
            ' deleted from the live class.
            aFields = gridCellIntersectFc.Fields
            clon = aFields

            maFields = clon.Clone

            'GridCellIntersect original
            psOut = gridCellIntersectApLayer.Fields

            ' Every field whose name is absent from the GridCellIntersect ApLayer field list is
            ' deleted, except required fields, MOD_AREA and FLOWLENGTH. Any other field to keep
            ' must be declared in that list, which is built in ModclarkWp and may be replaced by
            ' GetApLayersByCollection.
            For i = 0 To maFields.FieldCount - 1
                newName = maFields.Field(i).Name

                If psOut.GetApFieldByName(newName) Is Nothing AndAlso Not maFields.Field(i).Required _
                    AndAlso StrComp(newName, "MOD_AREA", CompareMethod.Text) <> 0 _
                    AndAlso StrComp(newName, "FLOWLENGTH", CompareMethod.Text) <> 0 Then
                    'This field is an extra one
                    Dim tmpField As IField

                    ' The field is looked up by name in the live class, since its index there
                    ' shifts as earlier fields are removed.
                    tmpField = gridCellIntersectFc.Fields.Field(gridCellIntersectFc.FindField(newName))
                    m_hmsFunctions.DeleteField(gridCellIntersectFc, tmpField)
                End If
            Next i

            'Select the cells without flow length, set them to 0 and clear the selection
            geoProc = New GeoProcessor

            camapArr = New VarArray
            strWhere = "FLOWLENGTH Is Null"

            camapArr = New VarArray
            camapArr.Add(gridCellIntersectFL)
            camapArr.Add("NEW_SELECTION")
            camapArr.Add(strWhere)
            ' Selects the pieces whose FLOWLENGTH is still null; the field calculation below acts
            ' only on that selection.
            geoProc.Execute("SelectLayerByAttribute_management", camapArr, Nothing)

            camapArr = New VarArray
            camapArr.Add(gridCellIntersectFL)
            camapArr.Add("FLOWLENGTH")
            camapArr.Add("0")
            ' Sets the selected pieces to 0, and the next step clears the selection so the layer
            ' is left unselected.
            geoProc.Execute("CalculateField_management", camapArr, Nothing)

            camapArr = New VarArray
            camapArr.Add(gridCellIntersectFL)
            camapArr.Add("CLEAR_SELECTION")
            geoProc.Execute("SelectLayerByAttribute_management", camapArr, Nothing)

            ' OnClick shows this text, since only an empty string or "20000" is kept silent there.
            exMessage = m_caption & " successfully completed."

            '================================

        Catch ex As Exception

            ' An edit session still open when an exception is thrown is closed here with True,
            ' where the normal path passes False.
            If Not fieldCalcGPUtil Is Nothing Then
                fieldCalcGPUtil.CleanupEditSession(True)
            End If

            exMessage = ex.ToString
            ' The exception text is both returned and left in exMessage.
            ModclarkWk = exMessage

        Finally

            ' Releases whichever cursor is still held and refreshes the view captured in OnClick,
            ' on every exit.
            If Not fc Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(fc)
                fc = Nothing
            End If
            If Not unionRows Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(unionRows)
                unionRows = Nothing
            End If
            m_activeview.Refresh()

        End Try

        'keep the below line as this
        Return ModclarkWk

    End Function




    'Preprocessing
    ' -------------------------------------------------------------------------
    Private Function ModclarkProcessWp(ByRef exMessage As String, ByVal projFactoryCode As Integer) As ApLayers
        ' Builds two definitions, a projected subbasin layer with MOD_AREA and FLOWLENGTH and a
        ' grid-cell layer named after the chosen grid, and resolves them through
        ' GetApLayersByCollection; it returns the layers, or Nothing with any error text in
        ' exMessage.
        Try

            Dim tmpFeat As ApField
            Dim tmpFields As ApFields
            Dim tmpLayer As ApLayer
            Dim tmpLayers As ApLayers
            Dim IDString As String
            'Get current project id
            Dim vOut As dCollection
            Dim dParams As dCollection
            Dim projSubbasinLayerName As String

            Dim newValue As String = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "ActiveProjectID", "", "")

            ' Same project-ID rule as ModclarkWp: an empty value becomes 999, and a non-numeric
            ' one leaves HMSConfig.ProjectID unchanged.
            newValue = IIf(newValue = "", 999, newValue)


            If IsNumeric(newValue) Then
                HMSConfig.ProjectID = CLng(newValue)
            End If

            ' Any state other than optHRAP checked selects the SHG tag.
            If HMSModClarkMethodForms.ModClarkMethodForm.optHRAP.Checked Then
                m_rainGridName = "HRAP_Alb"
            Else
                m_rainGridName = "SHG_Layer"
            End If

            'FIll in the layer names
            projSubbasinLayerName = "SubbasinProj" & CStr(HMSConfig.ProjectID) & "_" & CStr(projFactoryCode)
            ' The names use HMSConfig.ProjectID, which keeps its earlier value when the configured
            ' ID is not numeric; project 12 with factory code 1234 gives "SHG_Layer12_1234" and
            ' "SubbasinProj12_1234".
            IDString = m_rainGridName & CStr(HMSConfig.ProjectID) & "_" & CStr(projFactoryCode)
            tmpLayers = New ApLayers

            ' The projected subbasin layer is opened if it exists and created otherwise, as
            ' polygons, and both added fields are marked required, which also keeps them through
            ' ModclarkWk's cleanup.
            tmpLayer = tmpLayers.Create("SubbasinProj", True, ApLayer.ApLayerType.AP_FEATURE_LAYER, ApLayer.ApLayerCreation.AP_CREATE_OR_OPEN, Nothing, esriGeometryType.esriGeometryPolygon, Nothing, False, projSubbasinLayerName, "Projected Subbasin Layer", projSubbasinLayerName)
            tmpFields = tmpLayer.Fields
            tmpFeat = tmpFields.Create("MOD_AREA", ApField.ApFieldMustExist.AP_ALWAYS_ADD, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            tmpFeat.Required = True
            tmpFields.Add(tmpFeat, tmpFeat.TagName)

            tmpFeat = tmpFields.Create("FLOWLENGTH", ApField.ApFieldMustExist.AP_ALWAYS_ADD, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            tmpFeat.Required = True
            tmpFields.Add(tmpFeat, tmpFeat.TagName)
            tmpLayer.Fields = tmpFields
            tmpLayers.Add(tmpLayer, tmpLayer.TagName)

            ' The grid-cell layer is replaced on each run; its CELL_Area, CELL_ID, CELL_X and
            ' CELL_Y fields are declared to be always added, and this definition is what the grid
            ' builders receive.
            tmpLayer = tmpLayers.Create(m_rainGridName, False, ApLayer.ApLayerType.AP_FEATURE_LAYER, ApLayer.ApLayerCreation.AP_CREATE_OR_REPLACE, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, IDString, "Grid Cell Layer", IDString)

            tmpFields = tmpLayer.Fields
            tmpFeat = tmpFields.Create("CELL_Area", ApField.ApFieldMustExist.AP_ALWAYS_ADD, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            tmpFields.Add(tmpFeat, tmpFeat.TagName)

            tmpFeat = tmpFields.Create("CELL_ID", ApField.ApFieldMustExist.AP_ALWAYS_ADD, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            tmpFields.Add(tmpFeat, tmpFeat.TagName)
            tmpFeat = tmpFields.Create("CELL_X", ApField.ApFieldMustExist.AP_ALWAYS_ADD, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            tmpFields.Add(tmpFeat, tmpFeat.TagName)
            tmpFeat = tmpFields.Create("CELL_Y", ApField.ApFieldMustExist.AP_ALWAYS_ADD, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
            tmpFields.Add(tmpFeat, tmpFeat.TagName)

            tmpLayer.Fields = tmpFields
            tmpLayers.Add(tmpLayer, tmpLayer.TagName)

            'layer names specific to this method
            'prepare any input parameter needed
            '================================
            dParams = New dCollection
            ' The dialog for this step is captioned "Grid Cell View" rather than with the command
            ' caption.
            dParams.Add("Grid Cell View", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Generic_Caption))
            dParams.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Generic_Help))
            dParams.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Function_HelpLink))
            dParams.Add(ApConfigBasic.ProgDebugLevel, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Function_DebugLevel))
            dParams.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Generic_Driver))
            dParams.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Key_Config_FunctionGroup))

            '================================
            vOut = ApConfigWork.apProgMgr.GetApLayersByCollection(tmpLayers, dParams)
            If vOut Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Return Nothing
            End If

            'use input layer names
            tmpLayers = vOut.GetValue(0)
            ' If index 0 and index 1 are both Nothing, the function returns Nothing with exMessage
            ' unchanged, and ModclarkWk reports that as a failed definition.
            If Not tmpLayers Is Nothing Then
                ModclarkProcessWp = tmpLayers
                Return ModclarkProcessWp
            Else
                Dim er As ApError

                er = vOut.GetValue(1)

                If Not er Is Nothing Then
                    exMessage = er.Message
                    Return Nothing
                End If
            End If

        Catch exp As Exception
            ' The function then returns Nothing, so ModclarkWk stops on the non-empty exMessage.
            exMessage = exp.ToString
        End Try
    End Function


End Class
