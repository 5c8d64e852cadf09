' Implements an ArcMap command that accumulates shapes from a source feature class into a target
' polygon feature class by following a next-down field over a reach feature class. OnCreate
' enables the command only inside ArcMap. OnClick loads the framework configuration, reads the
' debug and loop-limit settings, shows the input dialog and, unless it was cancelled, hands the
' dialog to MergeShapesWP. MergeShapesWP resolves the target layer through the framework's layer
' lookup and opens the reach and source classes named in the dialog, plus a companion table named
' after the reach class. It then passes all of them to the hydro library's MergeShape routine. The
' dialog is kept in a field so OnClick's Finally block can close it on every path.
Option Explicit On
Option Strict Off

Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Editor

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The ComClass attribute takes its class, interface and events identities from the GUID constants
''' below, so changing any of them gives the command a new COM identity.
''' </summary>
<ComClass(CmdAccumulateShapes.ClassId, CmdAccumulateShapes.InterfaceId, CmdAccumulateShapes.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdAccumulateShapes")> _
Public Class CmdAccumulateShapes
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "b81d87d2-cfc8-4de7-b593-8f9f7bc446d7"
    Public Const InterfaceId As String = "9a423364-f2f7-4c0f-9747-8f6387e66752"
    Public Const EventsId As String = "243683af-c3b4-4a41-a14e-b9f29daa3ac5"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during .NET COM registration and adds the class to the ArcMap commands component
    ''' category, which is how ArcMap lists it as a command.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces, so the key becomes
        ' HKEY_CLASSES_ROOT\CLSID\{b81d87d2-cfc8-4de7-b593-8f9f7bc446d7} for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' m_pApp is set once in OnCreate; the map, document and view fields are refreshed on every
    ''' click.
    ''' </summary>
    Private m_pApp As IApplication
    Private m_pMap As IMap
    Private m_pMxDoc As IMxDocument
    Private m_pActiveView As IActiveView
    Private m_pEditor As IEditor
    Private m_sHelpTopic As String

#Region "debug flag"
    ''' <summary>
    ''' Set from the "debug" parameter of the AccumulateShapes config node, or 0 when that value is
    ''' missing or not an integer.
    ''' </summary>
    Private iDebug As Int32
#End Region

#Region "Const"
    ''' <summary>
    ''' Serves as both the config function name and the tag of the target layer in the layer lookup.
    ''' </summary>
    Private Const C_AccumulateShape = "AccumulateShapes"
    Private Const FD_HYDROID As String = "HYDROID"
    ''' <summary>
    ''' Integer field that must already exist on the target class; its name is also passed to
    ''' MergeShape.
    ''' </summary>
    Private Const FD_FEATUREID As String = "FEATUREID"
    Private Const FD_NextDownID As String = "NEXTDOWNID"
    ''' <summary>
    ''' Suffix for the companion table: a reach base name of Reach opens the table Reach_FS.
    ''' </summary>
    Private Const C_SplitFT As String = "_FS"

#End Region

    ''' <summary>
    ''' Held as a field so the Finally in OnClick can close it and so MergeShapesWP can read its
    ''' option buttons.
    ''' </summary>
    Private pFormAccumulateShape As frmAccumulateShape

    Public Sub New()
        MyBase.New()

        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Accumulate Shapes"
            m_message = m_caption
            m_toolTip = m_caption
            m_name = Me.GetType.Name

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' The hook is the host application. If it is Nothing, m_enabled keeps its default value.
    ''' </summary>
    Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_pApp = hook

            'Disable if it is not in ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()

        ' If the framework is not loaded, the command ends quietly without touching the document.
        If ApFrameworkLoaded(m_pApp, False, Me.GetType.ToString) Then
            ' The configuration file is read only the first time, so later clicks reuse it.
            If Not XMLLoaded("ArcHydroTools.xml") Then
                initConfig("ArcHydroTools.xml", True, "Ap", ProgDebugLevel, "")
            End If

            If Not apProgMgr.pUtils.IsDocumentSaved(m_pApp, "", m_caption, False) Then
                Exit Sub
            End If
        Else
            Exit Sub
        End If

        m_pMxDoc = m_pApp.Document
        m_pMap = m_pMxDoc.FocusMap
        m_pActiveView = m_pMxDoc.ActiveView

        Dim pID As New UID
        pID.Value = "esriEditor.Editor"
        m_pEditor = m_pApp.FindExtensionByCLSID(pID)

        Try
            ' The active view is compared by reference with the page layout, so the command
            ' refuses to run in layout view.
            If m_pActiveView Is m_pMxDoc.PageLayout Then
                MsgBox("ArcHydro will not run in Layout View. Please switch back to Map View and try again!", , Caption)
                Exit Sub
            End If

            If Not pApProgMgr.pUtils.IsDocumentSaved(m_pApp, "", Caption, False) Then Exit Sub

            '   defaults for AccumulateShapes

            '   debug flag

            If Not Integer.TryParse(pApProgMgr.GetFunctionParam(GetConfigNodeName("ArcHydroTools.xml"), C_AccumulateShape, "debug", "", ""), iDebug) Then
                ' A missing or non-numeric value leaves debugging off.
                iDebug = 0
            End If
            Dim iMaxLoops As Integer
            If Not Integer.TryParse(pApProgMgr.GetFunctionParam(GetConfigNodeName("ArcHydroTools.xml"), C_AccumulateShape, "MaxLoops", "", ""), iMaxLoops) Then
                ' A missing or non-integer MaxLoops, such as "" or "abc", falls back to 1000, and
                ' that value is passed to MergeShape as its loop limit.
                iMaxLoops = 1000
            End If

            ' Bitwise test: logs only when the debug bit is set in the program's debug level,
            ' whatever other bits are set.
            If (ProgDebugLevel And ApProgDebugEnum.apProgDebugEnumDebug) = ApProgDebugEnum.apProgDebugEnumDebug Then Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)

            pFormAccumulateShape = New frmAccumulateShape
            pFormAccumulateShape.pApp = m_pApp
            pFormAccumulateShape.pGN = Nothing
            pFormAccumulateShape.sHelpFileName = ApConfigAHT.helpFileName
            pFormAccumulateShape.sHelpTopic = m_sHelpTopic
            pFormAccumulateShape.bHasNetwork = False

            ' The dialog is modal, so execution waits here until the user closes it.
            pFormAccumulateShape.ShowDialog()

            If Not pFormAccumulateShape.bCancelled Then
                Call MergeShapesWP(pFormAccumulateShape, pApProgMgr, iMaxLoops)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString, , Caption)
        Finally
            ' This also runs on the Exit Sub paths inside the Try, so the dialog never outlives
            ' the click.
            If Not pFormAccumulateShape Is Nothing Then
                pFormAccumulateShape.Close()
            End If
            pFormAccumulateShape = Nothing

        End Try
Quit:
    End Sub
    ''' <summary>
    ''' Returns 1 when the layer lookup resolves no layers and 0 once MergeShape has been called. A
    ''' lookup that returns Nothing leaves the default 0.
    ''' </summary>
    Private Function MergeShapesWP(ByRef frmInput As frmAccumulateShape, ByRef pApProgMgr As ApProgworkMgr, ByRef iMaxLoops As Integer) As Short
        Dim sMessage As String
        Try


            Dim pApLayers As New ApLayers
            ' Describes the target as a simple polygon feature class tagged AccumulateShapes and
            ' labelled for the user as the accumulated-shape target.
            Dim pApLayer = pApLayers.Create(C_AccumulateShape, False, ApLayer.ApLayerType.apLayerFeature, _
                    ApLayer.ApLayerCreation.apLayerFromGDBFD, Nothing, esriGeometryType.esriGeometryPolygon, _
                    esriFeatureType.esriFTSimple, True, "ShapeAcc", "Target (Accumulated Shape)")
            ' Overrides the creation mode passed to Create, so the layer lookup accepts an
            ' existing class for the target.
            pApLayer.CanCreate = ApLayer.ApLayerCreation.apLayerCanCreateExist
            With pApLayer.Fields
                Dim pApFields = New ApField
                With pApFields
                    .Name = FD_FEATUREID
                    .FieldType = esriFieldType.esriFieldTypeInteger
                    .MustExist = ApField.ApFieldMustExist.apFieldMustFCMustExist
                End With
                ' Attaches the FEATUREID requirement to the target layer, so the lookup checks the
                ' matched class for that integer field.
                .Add(pApFields, pApFields.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            Dim cLayers As ApLayers
            Dim pCollection As dCollection
            Dim sHelpfilename, smapName, sFuncDesc As String

            'check existence of layers needed for AccumulateShapes

            sHelpfilename = ApConfigAHT.helpFileName

            'creat collection of layer requested by function may have one or many layers

            pCollection = New dCollection
            ' The collection passes lookup settings keyed by resource strings: function
            ' description, help file, port, map name and config node.
            smapName = pApProgMgr.GetElementName(pApProgMgr.pMap)

            pCollection.Add("Accumulate Shapes", pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyConstantsFunctionDesc))

            sFuncDesc = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), C_AccumulateShape, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyConstantsFunctionDesc), "", "")
            sFuncDesc = IIf(sFuncDesc = "", "Accumulate Shapes", sFuncDesc)


            pCollection.Add(sHelpfilename, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyConstantsHelpFile))
            pCollection.Add(sFuncDesc, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyConstantsFunctionDesc))
            pCollection.Add(1, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyConstantsWPPort))
            pCollection.Add(smapName, pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyConstantsWPSMap))

            pCollection.Add(ApConfig.ConfigNodeName(""), pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKeyConstantsXMLFile))
            ' The lookup returns an array, and element 0 holds the resolved layers.
            cLayers = pApProgMgr.GetApLayersByCollection(pApLayers, pCollection).GetValue(0)
            If cLayers Is Nothing Then
                GoTo Quit

            End If
            If cLayers.Count = 0 Then
                MergeShapesWP = 1
                GoTo Quit
            End If

            pApLayer = cLayers.GetApLayerByTagName(C_AccumulateShape)

            If pApLayer.pLayer Is Nothing Then
                MsgBox("Target layer is not found.", MsgBoxStyle.Exclamation, m_caption)
                GoTo Quit
            Else
                Dim pTargetFC As IFeatureClass, pReachFC As IFeatureClass
                Dim pSourceFC As IFeatureClass
                Dim pReachLayer As IFeatureLayer
                Dim sTableName As String
                Dim pFTable As ITable
                Dim sNextDownFC, sSourceFC, sNextDownField As String
                Dim pFWS As IFeatureWorkspace

                pTargetFC = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass
                ' This reads the field rather than frmInput; both refer to the same dialog because
                ' OnClick passes the field.
                If pFormAccumulateShape.optNetworkFC.Checked Then
                    MsgBox("To be implemented...")
                Else

                    ' The combo boxes hold layer names as shown in the map, and these names are
                    ' then looked up by name.
                    sNextDownFC = frmInput.cboNextDownFC.Text
                    sSourceFC = frmInput.cboSourceFC.Text
                    sNextDownField = frmInput.cboNextDownField.Text

                    pReachLayer = pApProgMgr.pUtils.GetpLayerByName(CType(pApProgMgr.pMap, IMap), sNextDownFC, False)
                    If pReachLayer Is Nothing Then
                        MsgBox("TracingLayer: " & sNextDownFC & " is not found in map " & pApProgMgr.pMap.Name, MsgBoxStyle.OkOnly, Caption)
                        GoTo Quit
                    End If
                    pReachFC = pReachLayer.FeatureClass

                    ' When the source and reach names match, the reach class is reused instead of
                    ' being looked up a second time.
                    If sNextDownFC <> sSourceFC Then
                        pSourceFC = CType(pApProgMgr.pUtils.GetpLayerByName(CType(pApProgMgr.pMap, IMap), sSourceFC, False), IFeatureLayer).FeatureClass
                    Else
                        pSourceFC = pReachFC
                    End If

                    ' The companion table is opened from the reach class's own workspace, so it
                    ' must sit beside that class.
                    pFWS = CType(pReachFC, IDataset).Workspace

                    sTableName = pReachFC.AliasName
                    sTableName = pApProgMgr.pUtils.pUtilsSup.GetDatasetBaseName(sTableName, ".", "") & C_SplitFT
                    pFTable = pApProgMgr.pUtils.OpenTable(pFWS, sTableName, "")

                    ' MergeShape returns an empty string on success and message text otherwise;
                    ' that text decides which message box follows.
                    sMessage = ApHydroConfig.MergeShape(pApProgMgr, pReachFC, pSourceFC, pTargetFC, pFTable, sNextDownField, iMaxLoops, True, False, FD_FEATUREID, Nothing, Nothing, False)

                End If

            End If
            MergeShapesWP = 0
            If sMessage <> "" Then
                MsgBox(sMessage, MsgBoxStyle.Exclamation, m_caption)
            Else
                MsgBox("Accumulate Shapes completed", MsgBoxStyle.Information, m_caption)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString, , Caption)
        End Try
Quit:
    End Function

End Class
