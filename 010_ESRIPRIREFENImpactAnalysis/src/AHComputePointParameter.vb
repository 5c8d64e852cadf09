' Adds an ArcMap command that fills parameter fields on point features by running configurable
' operators for each selected point and writing the results back inside edit operations. OnClick
' reads the PointParams field list from the tool configuration and lets the user pick parameters
' in a dialog. ComputePointParamsWp then builds the layer request, and the framework resolves it.
' ComputePointParamsWk links each parameter's source layers and creates one COM operator per
' parameter. It then iterates the point cursor, calling ExtParametersByPoint per feature.
' m_bHasIndexedLayer and m_paramApFields are set by the earlier steps and read by the later ones,
' so the methods must run in that order.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

''' <summary>
''' Exposes the command to COM under the three identifiers declared below, so ArcMap can create it
''' by class ID and list it under the ImpactAnalysis category.
''' </summary>
<ComClass(AHComputePointParameter.ClassId, AHComputePointParameter.InterfaceId, AHComputePointParameter.EventsId)> _
Public Class AHComputePointParameter
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    ''' <summary>
    ''' Holds the configured parameter fields, replaced after the dialog by the user's selection;
    ''' ComputePointParamsWp and ComputePointParamsWk both read it.
    ''' </summary>
    Private m_paramApFields As ApFields
    ''' <summary>
    ''' Maps each required parameter's TagName to its COMPMETHOD setting; it is rebuilt on every run
    ''' of ComputePointParamsWp.
    ''' </summary>
    Private m_paramCompMethods As Hashtable
    ''' <summary>
    ''' Set by ComputePointParamsWp when any parameter source asks for USEINDEXLAYER.
    ''' ComputePointParamsWk relies on it to fetch the CUPolygon layer and resolve per-point data
    ''' folders, so it must be set first.
    ''' </summary>
    Private m_bHasIndexedLayer As Boolean


    ''' <summary>
    ''' Root folder of the per-unit data, kept with a trailing backslash so unit folder names can be
    ''' appended directly.
    ''' </summary>
    Private m_globaldatapath As String
    Private m_activenode As String

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Adds the class to the ArcMap commands component category at COM registration so it appears
    ''' in the customize list; Unreg removes that entry.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Const ClassId As String = "25081b40-ec88-4345-9a13-1d118e1b7d78"
    Public Const InterfaceId As String = "5786f494-87fd-4cd3-a71a-4941680d693e"
    Public Const EventsId As String = "d7cc44b0-5f5d-46d5-bc49-b38bb9cc38b3"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
    Private m_helpTopic As String

    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Compute Point Parameters"
            m_category = "ImpactAnalysis"
            m_message = "Compute Point Parameters"
            m_toolTip = "Compute Point Parameters"
            m_name = "ComputePointParameters"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub


    ''' <summary>
    ''' Initialises only when hosted by ArcMap. It loads the ArcHydroTools.xml configuration before
    ''' help settings are read from it, so later calls to ApConfig and apProgMgr find an initialised
    ''' configuration.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf (hook) Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = m_app.Document
                ApHydro.ApConfig.init(m_app, "ArcHydroTools.xml")
                m_helpFile = ApHydro.ApConfig.helpFileName
                m_helpTopic = "Compute Point Parameters"
                ' Falls back to the caption when no explicit topic is set, before converting it to
                ' the configured help-topic format.
                m_helpTopic = IIf(m_helpTopic = "", CStr(m_caption), m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)

                m_helpID = 254
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Checks preconditions in turn: the framework program manager must exist and the document must
    ''' be saved. It then loads the PointParams field list and shows the selection dialog. Any
    ''' exception ends up as a message box, except one whose text equals the string 20000, which is
    ''' suppressed.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim nodeP As XmlNode
        Dim frm As frmParameters
        Try
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False) Then
                Exit Sub
            End If


            ' Re-reads the document and focus map on every click because the user may have
            ' switched documents or data frames since OnCreate.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursor
            m_activeView = m_map

            ' Fetches the ApFields element of the PointParams function from the active
            ' configuration node; without it there is nothing to compute, so the command stops.
            nodeP = ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "PointParams", "ApFields[@TagName='ApFields']", "", "")
            If Not (nodeP Is Nothing) Then
                m_paramApFields = ApConfigWork.apProgMgr.GetApFields(nodeP)
            Else
                MsgBox("PointParams node not defined under ApFunctions!")
                Exit Sub
            End If

            ' The dialog works on the configured fields; its bCancel flag ends the command without
            ' changes, otherwise its cApFields replaces the stored list.
            frm = New frmParameters(m_paramApFields, 0)
            frm.ShowDialog()
            If frm Is Nothing Then
                Exit Sub
            End If
            If frm.bCancel Then
                frm = Nothing
                Exit Sub
            End If
            m_paramApFields = frm.cApFields
            ' m_paramApFields is now just a list of parameters that will be computed by operations
            ComputePointParamsWp(0)

        Catch ex As Exception
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
            frm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Always enabled; the framework and saved-document checks happen in OnClick instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Assembles the layer request for the run. The Point edit layer gets HYDROID and every
    ''' required parameter field. Each parameter's source layers are sorted into plain sources or
    ''' indexed sources. The request goes to the framework, which resolves it to map layers, and the
    ''' resolved set is passed to ComputePointParamsWk. A silent value of 0 shows the result text.
    ''' </summary>
    Private Sub ComputePointParamsWp(ByVal silent As Integer)
        Dim sMsg As String
        Dim pPointLayers As ApLayers
        Dim pPointIndexedLayers As ApLayers
        Dim pPointApLayer As ApLayer

        Dim pHYDROIDField As ApField

        Dim pApField As ApField
        Dim pPointParamApLayers As ApLayers
        Dim sOut As String
        Dim dummyParamSource As ApLayer
        Dim dCommand As dCollection
        Try
            pPointLayers = New ApLayers
            pPointIndexedLayers = New ApLayers
            ' First add the Point layer (always required)

            pPointApLayer = pPointLayers.Create("Point", True, ApLayer.ApLayerType.esriApEditLayer, ApLayer.ApLayerCreation.esriApUseExistingLayer)
            With pPointApLayer.Fields
                pHYDROIDField = .Create("HYDROID", CType(3, ApField.ApFieldMustExist), esriFieldType.esriFieldTypeInteger)
                .Add(pHYDROIDField, pHYDROIDField.TagName)
            End With
            pPointLayers.Add(pPointApLayer, pPointApLayer.TagName)

            m_paramCompMethods = New Hashtable
            m_bHasIndexedLayer = False
            ' Every field is made nullable, but only Required ones join the Point layer and get a
            ' compute method. Non-required fields stay out of the request entirely.
            For Each pApField In m_paramApFields.Values
                pApField.AllowNull = 1
                If pApField.Required Then
                    pPointApLayer.Fields.Add(pApField, pApField.TagName)

                    ' Parses the field's extra settings as key=value pairs separated by
                    ' semicolons, for example COMPMETHOD=x;CUSTOPNAME=y.
                    dCommand = pApField.GetAdditionalParams("", ";", "=", False)
                    m_paramCompMethods.Add(pApField.TagName, dCommand.GetValueString("COMPMETHOD", ""))

                    pPointParamApLayers = pApField.ApLayers
                    If Not pPointParamApLayers Is Nothing Then
                        If pPointParamApLayers.Count > 0 Then
                            For Each dummyParamSource In pPointParamApLayers.Values
                                ' Sources carrying any USEINDEXLAYER value are held apart, because
                                ' their data lives in per-unit folders chosen per point later; all
                                ' others are resolved once against the current map.
                                If dummyParamSource.GetAdditionalParams("", ";", "=", False).GetValueString("USEINDEXLAYER", "") <> "" Then
                                    pPointIndexedLayers.Add(dummyParamSource, dummyParamSource.TagName)
                                    m_bHasIndexedLayer = True
                                Else
                                    pPointLayers.Add(dummyParamSource, dummyParamSource.TagName)
                                End If
                            Next
                        End If
                    ElseIf Not dCommand Is Nothing Then
                        If Trim(dCommand.GetValueString("APLAYER", "")) <> "" Then ' define Catchment layer
                            Dim pNewApLayer As ApLayer
                            pNewApLayer = pPointLayers.Create(dCommand.GetValueString("APLAYER", ""), True, ApLayer.ApLayerType.esriApFeatureLayer, ApLayer.ApLayerCreation.esriApUseExistingLayer)
                            pPointLayers.Add(pNewApLayer, pNewApLayer.TagName)
                        End If
                    End If
                End If
            Next
            ' Indexed sources need the CUPolygon layer with a NAME field. Its NAME value for a
            ' point selects the data folder that holds that point's indexed sources.
            If m_bHasIndexedLayer Then
                Dim pCUApLayer As ApLayer = pPointLayers.Create("CUPolygon", True)
                With pCUApLayer.Fields
                    pHYDROIDField = .Create("NAME", ApField.ApFieldMustExist.esriApMustExist)
                    .Add(pHYDROIDField, pHYDROIDField.TagName)
                End With
                pPointLayers.Add(pCUApLayer, pCUApLayer.TagName)
            End If

            ' Carries the tool name, help file path and topic, the use-XML-name flag, the working
            ' map name and the active config node. The framework uses these, keyed by its resource
            ' strings, when it resolves the layers.
            Dim dLayers As dCollection = New dCollection
            dLayers.Add(Me.Caption, apProgMgr.GetResString(ApKeyConstants.SCB_TOOLNAME))
            dLayers.Add(ApHydro.ApConfig.AppPath & ApHydro.ApConfig.helpFileName, apProgMgr.GetResString(ApKeyConstants.SCB_HELPTOOL))  'helpfile
            dLayers.Add(m_helpTopic, apProgMgr.GetResString(ApKeyConstants.SCB_HELPTOOLTOPIC)) 'helptopic
            dLayers.Add(1, apProgMgr.GetResString(ApKeyConstants.SCB_USEXMLNAME)) ' use the nodename in case you need a particular menu item to work as a particular case
            dLayers.Add(m_map.Name, apProgMgr.GetResString(ApKeyConstants.SCB_WORKINGMAP))
            dLayers.Add(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), apProgMgr.GetResString(ApKeyConstants.SCB_ACTIVEXMLFILE))
            ' The framework returns Nothing on outright failure. Otherwise item 0 is the resolved
            ' ApLayers, or Nothing with an ApError in item 1.
            dLayers = apProgMgr.GetApLayersByCollection(pPointLayers, dLayers)
            If dLayers Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(sMsg)
            End If
            pPointLayers = CType(dLayers.GetValue(0), ApLayers)
            If pPointLayers Is Nothing Then
                Dim DE As ApError = dLayers.GetValue(1)
                If Not DE Is Nothing Then
                    sMsg = "Problem with input themes.  Operation cancelled!"
                    ' An ApError whose message is the string 20000 is ignored quietly, matching
                    ' the check in OnClick; any other error is raised with its details.
                    If DE.Message <> CStr(20000) Then
                        sMsg = DE.ToString & " " & sMsg
                        Throw New ApplicationException(sMsg)
                    End If
                End If
            Else
                If pPointLayers.Count = 0 Then
                    sMsg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(sMsg)
                End If
                sOut = ComputePointParamsWk(pPointLayers, Caption, m_paramApFields, pPointIndexedLayers)

                If sOut <> "" AndAlso silent = 0 Then
                    MsgBox(sOut, MsgBoxStyle.Information, Caption)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "ComputePointParameterWp")
        End Try
    End Sub

    ''' <summary>
    ''' Runs the computation over the resolved layers and returns a status text: a success message,
    ''' an exception's full text, or an empty string when the user cancels. When the data-path
    ''' prompt is abandoned, the result is left unset, which compares equal to an empty string in
    ''' the caller. ApLayersIndexed is only consulted when m_bHasIndexedLayer is set.
    ''' </summary>
    Function ComputePointParamsWk(ByVal apLayers As ApLayers, ByVal title As String, ByVal cApFields As ApFields, Optional ByVal ApLayersIndexed As ApLayers = Nothing) As String
        ' returns a string if error
        Dim pPointLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pPointClass As IFeatureClass
        Dim pPointCursor As IFeatureCursor = Nothing
        Dim pPointFeature As IFeature

        Dim sOpName As String
        Dim pPointApLayer As ApLayer
        Dim pCatchmentApLayer As ApLayer
        Dim pHYDROIDField As ApField
        Dim lPointRowNum As Long
        Dim lRecordCount As Long

        Dim sLayerName As String

        Dim pApLayerAnalysis As ApLayers

        Dim pHUCIndexLayer As IFeatureClass
        Dim pHUC4Field As ApField

        Dim sHUCIndex As String
        Dim sDataPath As String
        Dim sDCPath As String
        Dim sGDBName As String
        Dim sWorkingLayerName As String

        Dim bReprojected As Boolean
        Dim pPointGeometry As IPoint
        Dim pProjectedPointGeometry As IPoint
        Dim m_pSpatialReference As ISpatialReference
        Dim pHUCSpatialReference As ISpatialReference

        Dim pCommand As dCollection

        Dim dParams As New dCollection 'these will be the input parameters

        Dim pExtractParams As New ExtractParams
        Dim pApField As ApField

        Dim pWshParam As WshParam

        Dim pSelectionSet As ISelectionSet
        Dim bSelectionSetIsEmpty As Boolean
        Dim pWorkspace As IWorkspace
        Dim sMsg As String
        Dim sOut As String
        Dim sValue As String
        Dim sFormat As String
        Dim bModifiedFeature As Boolean
        Dim pOneExtractionSource As ApLayer

        Try
            pPointApLayer = apLayers.GetApLayerByTagName("Point")
            pPointLayer = pPointApLayer.pLayer
            pPointClass = pPointLayer.FeatureClass

            ' Resolves the field positions of the Point layer's ApFields against the actual table
            ' so index values refer to real columns.
            pPointApLayer.Fields.UpdateFieldsIndex(CType(pPointClass, ITable))
            pHYDROIDField = pPointApLayer.Fields.GetApFieldByTagName("HYDROID")

            m_pSpatialReference = CType(pPointClass, IGeoDataset).SpatialReference

            ' Falls back to the map's spatial reference when the point class has none, so the
            ' reprojection comparison below still has a source system.
            If m_pSpatialReference Is Nothing Then
                m_pSpatialReference = m_map.SpatialReference
            End If

            If m_bHasIndexedLayer Then
                pCatchmentApLayer = apLayers.GetApLayerByTagName("CUPolygon")
                pHUCIndexLayer = CType(pCatchmentApLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass

                pCatchmentApLayer.Fields.UpdateFieldsIndex(CType(pHUCIndexLayer, ITable))
                pHUC4Field = pCatchmentApLayer.Fields.GetApFieldByTagName("NAME")

                pHUCSpatialReference = CType(pHUCIndexLayer, IGeoDataset).SpatialReference
                bReprojected = False

                ' need to make sure the index layer reference system does not differ from the point layer
                If Not m_pSpatialReference Is Nothing And Not pHUCSpatialReference Is Nothing Then
                    ' Systems are compared by name only. If the names differ, each point is
                    ' projected into the index layer's system before its unit is looked up.
                    If m_pSpatialReference.Name <> pHUCSpatialReference.Name Then
                        bReprojected = True
                    End If
                End If

                ' The data root is read from the GlobalPointDelineation DataPath setting. When it
                ' is missing, the user picks a folder, and the choice is written back so later
                ' runs skip the prompt. A cancelled browser leaves the path empty and ends the
                ' function before any editing starts.
                m_globaldatapath = apProgMgr.GetFunctionParam(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "GlobalPointDelineation", "DataPath", "", "")
                If m_globaldatapath = "" Then
                    Dim oFolderBrowser As New FolderBrowserDialog()
                    oFolderBrowser.Description = "Select the data path to the preprocessed cataloging units"
                    oFolderBrowser.ShowNewFolderButton = False

                    oFolderBrowser.ShowDialog()
                    m_globaldatapath = oFolderBrowser.SelectedPath
                    oFolderBrowser.Dispose()
                    oFolderBrowser = Nothing

                    apProgMgr.SetFunctionParam(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "GlobalPointDelineation", "DataPath", m_globaldatapath, "")
                End If

                If m_globaldatapath = "" Then
                    Exit Function
                End If

                ' Normalises the root, for example D:\cu becomes D:\cu\, so a unit name can be
                ' appended directly.
                m_globaldatapath = IIf(Right(m_globaldatapath, 1) = "\", m_globaldatapath, m_globaldatapath & "\")
            End If

            ' Copies the resolved map layers into each parameter's own source entries by TagName.
            ' The shared layer is used when present, otherwise the standalone table, because
            ' operators read the sources from the field objects.
            For Each pApField In cApFields.Values
                If pApField.Required Then
                    If Not pApField.ApLayers Is Nothing Then
                        If pApField.ApLayers.Count > 0 Then
                            ' need to copy the layer  addressing table to the ApLayer variables
                            pApLayerAnalysis = pApField.ApLayers
                            For Each pOneExtractionSource In pApLayerAnalysis.Values
                                pCatchmentApLayer = apLayers.GetApLayerByTagName(pOneExtractionSource.TagName)
                                If Not pCatchmentApLayer Is Nothing Then
                                    If Not pCatchmentApLayer.pLayer Is Nothing Then
                                        pOneExtractionSource.pLayer = pCatchmentApLayer.pLayer
                                    Else
                                        pOneExtractionSource.pTable = pCatchmentApLayer.pTable
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            'Convert the input Arguments for computing layers to WshParam objects to evalute
            Dim pApField2Operator As New dCollection


            ' Builds one WshParam per required field. A missing CUSTOPNAME or an operator that
            ' cannot be created sets Required to False, so later loops and ExtParametersByPoint
            ' ignore that field instead of failing.
            For Each pApField In cApFields.Values
                If pApField.Required Then
                    pWshParam = New WshParam
                    pCommand = pApField.GetAdditionalParams("", ";", "=", False)
                    If Not pCommand Is Nothing Then
                        sOpName = pCommand.GetValueString("COMPMETHOD", "")
                    End If
                    pWshParam.init(pApField.Name, sOpName)
                    sLayerName = pCommand.GetValueString("CUSTOPNAME", "")
                    If Trim(sLayerName) = "" Then
                        pApField.Required = False
                        MsgBox("Custom operation CUSTOPNAME not defined in the XML for the parameter " & pApField.TagName & ". This parameter will not be computed.", , m_caption)
                        GoTo cont
                    End If
                    Dim pOperator As IWSHParamOp
                    Try
                        ' CUSTOPNAME is used as a COM ProgID. If creation fails and the name
                        ' contains WSHPTOOLS9, one retry is made with the renamed library prefix.
                        pOperator = CreateObject(sLayerName)
                    Catch ex As Exception
                        pOperator = Nothing
                        If UCase(sLayerName).Contains("WSHPTOOLS9") Then
                            Try
                                ' ProgIDs are compared in upper case, so the retry swaps
                                ' WSHPTOOLS9 for ESRI.PRIREFEN.WSHPTOOLS whatever its casing.
                                sLayerName = Replace(UCase(sLayerName), "WSHPTOOLS9", "ESRI.PRIREFEN.WSHPTOOLS")
                                pOperator = TryToCreateObject(sLayerName)
                            Catch exx As Exception
                                pOperator = Nothing
                            End Try
                        End If
                    End Try

                    If pOperator Is Nothing Then
                        pApField.Required = False
                        MsgBox("Custom operation " & sLayerName & " used to compute parameter " & pApField.TagName & " not found. This parameter will not be computed.", , m_caption)
                        GoTo cont
                    Else
                        pWshParam.pOperator = pOperator
                    End If



                    ' The map, program manager and field list are passed to every operator through
                    ' dParams; PFEATURE is added per feature in the loop.
                    dParams.Add(m_map, "MAP")
                    dParams.Add(apProgMgr, "PROGMGR")
                    dParams.SetValue(cApFields, "CAPFIELDS")


                    ' ExtParametersByPoint looks each operator up by the field's Name, so every
                    ' required field needs an entry here.
                    pApField2Operator.Add(pWshParam, pWshParam.sKeys)
                End If
cont:
            Next

            ' get the selection set of the point layer
            If ApHydro.ApConfig.GetSelectionFeatureLayer(pPointLayer, pPointCursor, lRecordCount, pSelectionSet, bSelectionSetIsEmpty) <> "" Then
                ComputePointParamsWk = "Could not get the selection set for " & pPointApLayer.Name & "."
                Exit Function
            End If

            If bSelectionSetIsEmpty = True Then
                ' With no selection the user may process all features. On OK the cursor from the
                ' call above is used as it is; Cancel returns an empty string, so no message
                ' follows.
                If MsgBox("There are no selected features in the layer " & pPointApLayer.Name & "." & vbCrLf & _
                          "Do you want to process all the features?", vbOKCancel, m_caption) = MsgBoxResult.Cancel Then
                    ComputePointParamsWk = ""
                    Exit Function
                End If
            End If

            pWorkspace = CType(pPointClass, IDataset).Workspace

            ApConfigWork.Editor.StartEditing(pWorkspace)
            'need to stop the operation after the specific case handled otherwise the undo/redo isn't consolidated to one operation

            ApConfigWork.Editor.StartOperation()

            ' Counts stored features since the last save so edits are committed in batches.
            lPointRowNum = 0

            pPointFeature = pPointCursor.NextFeature
            Do While Not pPointFeature Is Nothing
                bModifiedFeature = False
                ' With indexed sources, each point may fall in a different unit. The unit is
                ' looked up from the point, and the indexed layers are re-pointed at that unit's
                ' data before the operators run.
                If m_bHasIndexedLayer Then
                    'Need to reproject the feature locally if the data frame is different from the HUC reference
                    pPointGeometry = pPointFeature.ShapeCopy
                    pProjectedPointGeometry = Nothing
                    If Not ApLayersIndexed Is Nothing Then
                        If Not pHUCIndexLayer Is Nothing Then
                            If bReprojected = True Then
                                ' Projects a fresh point rather than the feature's geometry. The
                                ' point is given the point layer's system first, which Project
                                ' needs to know what it converts from.
                                pProjectedPointGeometry = New PointClass
                                ' Make a temp copy of the geometry
                                pProjectedPointGeometry.PutCoords(pPointGeometry.X, pPointGeometry.Y)
                                pProjectedPointGeometry.SpatialReference = m_pSpatialReference
                                pProjectedPointGeometry.Project(pHUCSpatialReference)
                            End If
                            If pProjectedPointGeometry Is Nothing Then
                                pProjectedPointGeometry = pPointGeometry
                            End If

                            sHUCIndex = ApConfigImpact.getHucIndex(pProjectedPointGeometry, pHUCIndexLayer, pHUC4Field.index)
                        End If
                        If sHUCIndex <> "" Then
                            ' For root D:\cu\ and unit A1 this gives folder D:\cu\A1 and
                            ' geodatabase D:\cu\A1\A1.gdb, falling back to D:\cu\A1\A1.mdb when no
                            ' such folder exists.
                            sDataPath = m_globaldatapath & sHUCIndex
                        End If
                        ' using a geodatabase
                        sGDBName = sDataPath & "\" & sHUCIndex & ".gdb"
                        If Not IO.Directory.Exists(sGDBName) Then
                            sGDBName = sDataPath & "\" & sHUCIndex & ".mdb"
                        End If
                        If Not IO.File.Exists(sGDBName) AndAlso Not IO.Directory.Exists(sGDBName) Then MsgBox("sDataPathLocalV = " & sGDBName & " does not exist.")
                        ' Loads the indexed layers from the chosen unit's workspace. The loop
                        ' after it copies their pLayer into each parameter's matching source
                        ' entries, overwriting the previous point's unit.
                        ApConfigImpact.SetpLayer4ApLayers(ApLayersIndexed, m_map, sDataPath, sDCPath, sGDBName, sWorkingLayerName, Nothing, Nothing, Nothing, Nothing, Nothing)
                        For Each pApField In cApFields.Values
                            If pApField.Required Then
                                If Not pApField.ApLayers Is Nothing Then
                                    If pApField.ApLayers.Count > 0 Then
                                        ' need to copy the layer  addressing table to the ApLayer variables
                                        pApLayerAnalysis = pApField.ApLayers
                                        For Each pOneExtractionSource In pApLayerAnalysis.Values
                                            pCatchmentApLayer = ApLayersIndexed.GetApLayerByTagName(pOneExtractionSource.TagName)
                                            If Not pCatchmentApLayer Is Nothing Then
                                                pOneExtractionSource.pLayer = pCatchmentApLayer.pLayer
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If

                End If
                dParams.SetValue(pPointFeature, "PFEATURE")
                ' ExtParametersByPoint returns a Boolean, which is stored in the string as True or
                ' False; CBool turns it back, so any failed evaluation aborts the whole run.
                sOut = ExtParametersByPoint(apProgMgr, cApFields, sMsg, pApField2Operator, dParams)
                If Not CBool(sOut) Then
                    Throw New ApplicationException("Point parameters could not be computed for feature " & pPointFeature.OID & ".")
                End If
                For Each pApField In cApFields.Values
                    If pApField.Required Then
                        ' A field's column index is resolved once from the feature's fields and
                        ' cached on the ApField; a negative value means it has not been looked up
                        ' yet.
                        If pApField.index < 0 Then
                            pApField.index = pPointFeature.Fields.FindField(pApField.Name)
                        End If
                        If pApField.index > 0 Then
                            bModifiedFeature = True
                            ' have something to store
                            If Trim(pApField.Value) <> "" Then
                                sValue = pApField.Value
                                If IsNumeric(sValue) Then
                                    sFormat = ""
                                    pCommand = pApField.GetAdditionalParams("", ";", "=", False)
                                    If Not pCommand Is Nothing Then
                                        sFormat = pCommand.GetValueString("FORMAT", "")
                                    End If
                                    If sFormat <> "" Then
                                        sValue = Format(CDbl(sValue), sFormat)
                                    End If
                                End If
                                pPointFeature.Value(pApField.index) = sValue
                            End If
                        End If
                    End If
                Next
                ' After every 1000 stored features, the operation and edit session are closed with
                ' saving and reopened, and a garbage collection runs. For 2500 modified points,
                ' saves happen at 1000 and 2000, and the final 500 are saved after the loop.
                If bModifiedFeature Then
                    pPointFeature.Store()
                    lPointRowNum = lPointRowNum + 1
                    If lPointRowNum = 1000 Then
                        ApConfigWork.Editor.StopOperation("")
                        ApConfigWork.Editor.StopEditing(True)

                        ApConfigWork.Editor.StartEditing(pWorkspace)

                        ApConfigWork.Editor.StartOperation()
                        lPointRowNum = 0

                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()

                    End If
                End If
                pPointFeature = pPointCursor.NextFeature

            Loop
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)

            ' dParams is handed to every operator as supporting data; any MSG entry present
            ' afterwards is shown once, after all points are done.
            sMsg = CType(dParams.GetValueString("MSG", ""), String)
            If Not sMsg = "" Then
                MsgBox(sMsg)
            End If

            ' The cursor is released here and set to Nothing so the Finally block does not release
            ' it a second time.
            If Not pPointCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pPointCursor)
                pPointCursor = Nothing
            End If
            ' Restores the user's original selection only when one existed; otherwise all features
            ' were processed and there is nothing to restore.
            If bSelectionSetIsEmpty = False Then
                'reselect the selected features
                ApHydro.ApConfig.ReAssignSelectionSet(m_map, pPointLayer, pSelectionSet)
            End If


            m_activeView.Refresh()

            ComputePointParamsWk = "Compute Point Parameters successfully completed!"

        Catch ex As Exception
            ' On failure the open operation is stopped and the current edit session is discarded.
            ' Batches already saved at each 1000-feature boundary stay committed.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            ComputePointParamsWk = ex.ToString
        Finally
            ' Releases the COM references held by this call, whether it succeeded or not.
            If Not pPointCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pPointCursor)
                pPointCursor = Nothing
            End If

            If Not pWorkspace Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If

            If Not pPointClass Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pPointClass)
                pPointClass = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Returns Nothing instead of raising when the ProgID cannot be created, so the caller treats a
    ''' missing operator the same way as a failed first attempt.
    ''' </summary>
    Function TryToCreateObject(ByVal sOpName As String) As Object
        Try
            TryToCreateObject = CreateObject(sOpName)
        Catch ex As Exception
            TryToCreateObject = Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Clears every field value first so results from the previous feature cannot be written again.
    ''' It then evaluates the operator of each required field, and each operator writes its result
    ''' into cApFields. Any exception makes it return False, which the caller turns into an error
    ''' for the current feature.
    ''' </summary>
    Function ExtParametersByPoint(ByVal pProgmgr As ApProgworkMgr, ByVal cApFields As ApFields, Optional ByVal strMsg As String = "", Optional ByVal dWshParams As dCollection = Nothing, Optional ByVal dSupportingData As dCollection = Nothing) As Boolean
        ' cApFields receives the field values computed by the WshParam extraction operations
        Dim pApField As ApField
        Try
            For Each pApField In cApFields.Values

                pApField.Value = ""
            Next pApField
            If Not dWshParams Is Nothing Then
                For Each pApField In cApFields.Values

                    If pApField.Required Then
                        Dim pWshParams As WshParam
                        ' The operator is found by the field's Name, matching the keys used when
                        ' pApField2Operator was built. The raster, clip geometry and message
                        ' arguments are passed empty because the operators take their input from
                        ' the supporting data.
                        pWshParams = dWshParams.GetValue(pApField.Name)
                        Dim pParamRaster As IRaster = Nothing
                        Dim silent As Boolean = False
                        Dim strErrMsg As String = ""
                        Dim pClipFeatureGeoData As IGeometry = Nothing
                        Dim pMessages As IGPMessages = Nothing
                        pWshParams.Evaluate(pParamRaster, cApFields, silent, strErrMsg, dSupportingData, pClipFeatureGeoData, pMessages)
                    End If
                Next pApField

            End If

            ExtParametersByPoint = True
        Catch ex As Exception
            ExtParametersByPoint = False
        Finally
            pApField = Nothing
        End Try

    End Function

End Class
