' Adds an ArcMap command that delineates floodplains for selected ICPR nodes. OnClick loads the
' ArcHydroTools.xml configuration on first use and runs FloodPlainDelineationR. That method calls
' FindLayersR, which declares the required input and output layers and their fields and shows a
' layer form. It then checks the layers, offers to process every node when none are selected, lets
' the user pick elevation fields, and prepares output folders and a temporary file geodatabase.
' Everything is passed to ApConfigGeoICPR.FloodPlainDelineation, and any text that call writes
' into exMessage comes back to OnClick for display.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geometry


''' <summary>
''' ComClass ties the COM identity to the three GUID constants below, and ProgId fixes the
''' registered name that ArcMap uses to find this command.
''' </summary>
<ComClass(FloodPlainDelineationNode.ClassId, FloodPlainDelineationNode.InterfaceId, FloodPlainDelineationNode.EventsId), _
 ProgId("ESRI.PRIREFEN.GeoICPR.FloodPlainDelineationNode")> _
Public NotInheritable Class FloodPlainDelineationNode
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, and adds the class to ArcMap's command
    ''' category.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    ''' <summary>
    ''' Mirror of RegisterFunction, run when the assembly is unregistered, so the command is removed
    ''' from the category.
    ''' </summary>
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)


    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escaped literal braces, so the key ends in the class GUID wrapped
        ' in single braces, e.g. CLSID\{6ea9fec1-6255-4276-993f-8bcfabc0184c}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering under MxCommands is what makes the command appear in ArcMap's list of
        ' available commands.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' These GUIDs identify the registered COM class and interfaces; changing them makes existing
    ''' registrations point to a class that no longer exists.
    ''' </summary>
    Public Const ClassId As String = "6ea9fec1-6255-4276-993f-8bcfabc0184c"
    Public Const InterfaceId As String = "7ec25d8c-c77d-447f-87dd-948e87f520bb"
    Public Const EventsId As String = "31c302c8-66ae-475b-b7d5-0410a1c1505f"

    Private m_helpTopic As String

    ''' <summary>
    ''' Set from the hook in OnCreate and handed to ApConfig.init on the first click.
    ''' </summary>
    Private m_application As IApplication

    ''' <summary>
    ''' The caption set here is reused as the title of every message box and as the title of the
    ''' layer form in FindLayersR.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        MyBase.m_category = "GeoICPR" 'localizable text 
        MyBase.m_caption = "Floodplain Delineation (Node)" 'localizable text
        MyBase.m_message = "Delineate floodplain for ICPR Nodes" 'localizable text 
        MyBase.m_toolTip = "Delineate floodplain for ICPR Nodes" 'localizable text
        ' Resolves to "FloodPlainDelineationNode", so the command's internal name follows the
        ' class name.
        MyBase.m_name = Me.GetType.Name 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub

    ''' <summary>
    ''' When the hook is Nothing, m_enabled keeps the BaseCommand default; otherwise the command is
    ''' enabled only inside ArcMap.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        m_helpTopic = "Floodplain Delineation Node"

        ' The configuration is loaded only once; later clicks reuse what is already loaded.
        If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
            ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
        End If

        ' sMsg is passed by reference as exMessage and is shown only if the delineation step
        ' leaves text in it; messages such as "Cancel" stay local to FloodPlainDelineationR.
        Dim sMsg As String
        sMsg = ""
        FloodPlainDelineationR(sMsg)
        If sMsg <> "" Then MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
    End Sub

    ''' <summary>
    ''' Each early exit jumps to TheExit inside the Try, so the Finally block always disposes the
    ''' form, restores the selection and releases the result table.
    ''' </summary>
    Private Function FloodPlainDelineationR(Optional ByRef exMessage As String = "") As Integer
        Dim sMsg As String = ""

        Dim cApLayers As ApLayers

        Dim cApLayer As ApLayer
        Dim cApLayerNode As ApLayer
        Dim cApLayerNodeResult As ApLayer
        Dim cApLayerFloodPlain As ApLayer
        Dim iRet As Integer

        Dim pICPR_Node As ITable
        Dim frmFldPicker As frmFieldPicker
        Dim cApFields As ApFields

        Dim pAlterDEM As IRasterLayer
        Dim pICPRbasin As IFeatureLayer
        Dim pFeatureLayer_ICPRNode As IFeatureLayer

        Dim pFeatureSelection As IFeatureSelection
        Dim pWorkspace As IWorkspace


        Dim bClearSelectionResult As Boolean
        Dim sTempOutputRasterWorkspace As String
        Dim sTempRasterWorkspace As String


        Dim bUseICPRField As Boolean

        Dim bIncludeDisconnected As Boolean

        Dim sTempGDB As String
        Dim bTempGDBExists As Boolean


        Try
            ' True means the user's selection is left alone; it becomes False only when this
            ' method selects all nodes itself, and Finally then clears that selection.
            bClearSelectionResult = True

            ' A missing or unparsable setting falls back to True: "false" gives False, while an
            ' empty string gives True. FindLayersR reads the same setting, so the two methods
            ' choose the same key field.
            If Not Boolean.TryParse(ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ICPR", "UseICPRField"), bUseICPRField) Then
                bUseICPRField = True
            End If
            '******************************************************
            iRet = FindLayersR(cApLayers, bIncludeDisconnected, sMsg)
            ' FindLayersR returns 0 to continue, 1 when the user cancelled the layer form (exit
            ' silently), or 2 after an exception (show its message).
            Select Case iRet
                Case 0

                Case 1
                    GoTo TheExit
                Case Else
                    ApConfigG.ShowMessage(sMsg)
                    GoTo TheExit
            End Select


            If Not cApLayers Is Nothing Then

                Dim bValid As Boolean = True
                For Each cApLayer In cApLayers.Values
                    Dim sTag As String = cApLayer.TagName
                    Dim sName As String = cApLayer.Name
                    ' A layer counts as found if it resolved to either a map layer or a table; the
                    ' first missing one stops the check and ends the run.
                    If cApLayer.pLayer Is Nothing And cApLayer.pTable Is Nothing Then
                        MsgBox("Dataset for layer " & sName & " is not found.")
                        bValid = False
                        Exit For
                    End If
                Next

                If bValid = False Then GoTo TheExit


                cApLayerNode = cApLayers.GetApLayerByTagName("ICPRNode")
                pFeatureLayer_ICPRNode = cApLayerNode.pLayer
                If pFeatureLayer_ICPRNode Is Nothing Then
                    MsgBox("ICPRNode layer is not specified.")
                    GoTo TheExit
                End If

                ' IFeatureLayer is cast to IFeatureSelection through the COM interface, so node
                ' selection is read and changed on the layer itself.
                pFeatureSelection = pFeatureLayer_ICPRNode

                ' With no selection the user may either cancel or process every node; choosing No
                ' sets sMsg to "Cancel" and skips the run.
                If pFeatureSelection.SelectionSet.Count = 0 Then
                    Dim iMsgUseAll As Integer
                    Dim strMsg As String = "There are no selected features in layer " & pFeatureLayer_ICPRNode.Name & "."
                    strMsg = strMsg & Chr(13) & Chr(10) & "Do you want to process all the features?"
                    iMsgUseAll = MsgBox(strMsg, MsgBoxStyle.YesNo, "Floodplain Delineation (Node)")
                    If iMsgUseAll = vbNo Then
                        sMsg = "Cancel"
                        GoTo TheExit
                    End If
                    ' A Nothing filter with esriSelectionResultNew selects every feature in the
                    ' layer.
                    pFeatureSelection.SelectFeatures(Nothing, esriSelectionResultEnum.esriSelectionResultNew, False)
                    Dim pSelectionSet As ISelectionSet = pFeatureSelection.SelectionSet
                    bClearSelectionResult = False
                End If

                ' Tag names here must match the ones created in FindLayersR, or the lookups find
                ' nothing.
                cApLayer = cApLayers.GetApLayerByTagName("RawDEM")
                pAlterDEM = cApLayer.pLayer

                cApLayerNodeResult = cApLayers.GetApLayerByTagName("ICPRNodeResult")
                pICPR_Node = cApLayerNodeResult.pTable


                cApLayer = cApLayers.GetApLayerByTagName("VariableDefinition")
                Dim pVariableDefinition As ITable = cApLayer.pTable

                cApLayer = cApLayers.GetApLayerByTagName("ICPRBasin")
                pICPRbasin = cApLayer.pLayer

                cApLayerFloodPlain = cApLayers.GetApLayerByTagName("ICPRFloodPlain")


                '*********************************************************************************************
                'Find the Field
                '*********************************************************************************************
                cApFields = ApConfigGeoICPR.GetApFieldsElev(pVariableDefinition)

                '*********************************************************************************************
                'Pick the depth(elevation) field names from the variable definitions
                '*********************************************************************************************
                Dim sFieldName As String

                ' The picker lists the elevation fields taken from the VariableDefinition table;
                ' cancelling ends the run before any output work.
                frmFldPicker = New frmFieldPicker
                frmFldPicker.init(cApFields)
                frmFldPicker.ShowDialog()
                If frmFldPicker.bCancelled Then
                    GoTo TheExit
                End If

                Dim cSelApFields As New ApFields
                Dim iItem As Integer
                Dim cApField As ApField
                ' Each selected list index is mapped back to its ApField by its display name, and
                ' the field is stored under that name.
                For Each iItem In frmFldPicker.ListBox1.SelectedIndices
                    sFieldName = frmFldPicker.ListBox1.Items(iItem)
                    cApField = cApFields.GetApFieldByName(sFieldName)
                    cSelApFields.Add(cApField, cApField.Name)
                Next


                ' The form is disposed here once its selection has been read; Finally disposes it
                ' only if an exit happened first.
                frmFldPicker.Close()
                frmFldPicker.Dispose()
                frmFldPicker = Nothing
                ' Picking no fields ends the run.
                If cSelApFields.Count = 0 Then GoTo TheExit
                ' The chosen fields are matched against the ICPRNodeResult table before
                ' delineation uses them.
                cSelApFields.UpdateFieldsIndex(pICPR_Node)
                '*********************************************************************************************
                'Set the TempOutputRasterWorkspace path
                '*********************************************************************************************
                sTempOutputRasterWorkspace = RasterHelper.GetTempRasterWorkspace("")

                ' Clears TMPX leftovers from earlier runs before a new geodatabase is made in the
                ' same folder.
                ApConfigWork.apProgMgr.pUtils.Try2RemoveTempFiles(sTempOutputRasterWorkspace, "TMPX")
                ' Plain string concatenation, so the workspace path must end with a separator:
                ' "D:\Tmp\" becomes "D:\Tmp\TMPR\".
                sTempRasterWorkspace = sTempOutputRasterWorkspace & "TMPR\"


                Dim sCurrentMapName As String
                Dim sFFRasterDir As String
                sCurrentMapName = ApConfigWork.apProgMgr.pMxDoc.ActiveView.FocusMap.Name
                ' The raster location is configured per map and gets the map name appended;
                ' "D:\Rasters" with map "Layers" and "D:\Rasters\" both give "D:\Rasters\Layers".
                sFFRasterDir = ApConfigWork.apProgMgr.GetRasterLocation(ApConfig.ConfigNodeName("ArcHydroTools.xml"), sCurrentMapName)
                ' If either the map name or the configured location is empty, nothing is appended
                ' and the base location is kept as is.
                If sCurrentMapName <> "" AndAlso sFFRasterDir <> "" Then
                    If Right(Trim(sFFRasterDir), 1) <> "\" Then
                        sFFRasterDir = sFFRasterDir & "\" & sCurrentMapName
                    Else
                        sFFRasterDir = sFFRasterDir & sCurrentMapName
                    End If
                End If


                ' When the location is empty, the output goes to C:\TEMP.
                If sFFRasterDir = "" Then sFFRasterDir = "C:\TEMP"
                ' Both folders are created before the delineation step writes rasters into them.
                ApConfigWork.MakeSureDirectoryPathExists(sFFRasterDir)
                ApConfigWork.MakeSureDirectoryPathExists(sTempRasterWorkspace)

                '*********************************************************************************************
                'Create the temporary file geodatabase
                '*********************************************************************************************
                sTempGDB = ApConfig.GetUniqueDirName(sTempOutputRasterWorkspace, "TMPX", "", ".gdb", False, 10000)
                ' Progress message naming the geodatabase path that is about to be created.
                ApConfigWork.apProgMgr.SetMsg("Create " & sTempOutputRasterWorkspace & sTempGDB)
                ' GetUniqueDirName picks a TMPX name with a .gdb extension that is not yet in use,
                ' and this call opens or creates that geodatabase for intermediate data.
                pWorkspace = ApConfigWork.apProgMgr.pUtils.Try2OpenOrCreateFileGDB(sTempOutputRasterWorkspace, sTempGDB, 0, bTempGDBExists, Nothing, True)
                ' bIncludeDisconnected comes from the checkbox on the layer form, and exMessage is
                ' passed through so errors from this step reach OnClick's message box.
                Call ApConfigGeoICPR.FloodPlainDelineation(ApConfigWork.apProgMgr, cApLayerNode, pAlterDEM, cApLayerNodeResult, pICPRbasin, _
                                                           cApLayerFloodPlain, cSelApFields, sFFRasterDir, sMsg, _
                                                           pWorkspace, sTempRasterWorkspace, _
                                                           bUseICPRField, bIncludeDisconnected, _
                                                           Nothing, exMessage)

            End If
' The label sits inside the Try, so each GoTo TheExit still runs the Finally block.
TheExit:
        Catch ex As Exception
            ' The full exception text, including the stack, is shown under the command's caption.
            MsgBox(Me.GetType.Name & ", " & ex.ToString, MsgBoxStyle.OkOnly, Me.m_caption)
        Finally
            If Not frmFldPicker Is Nothing Then
                frmFldPicker.Dispose()
                frmFldPicker = Nothing
            End If

            ' Only a selection this method made itself (all nodes) is cleared, and the map is
            ' refreshed so the display matches.
            If Not bClearSelectionResult Then
                If Not pFeatureSelection Is Nothing Then
                    pFeatureSelection.Clear()
                    ApConfig.pDoc.ActiveView.Refresh()
                End If
            End If

            ' Releases the COM reference to the ICPRNodeResult table held by this method.
            If Not pICPR_Node Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pICPR_Node)
                pICPR_Node = Nothing
            End If

        End Try
    End Function
    ''' <summary>
    ''' Declares each layer the command needs, with its tag, geometry and required fields, and shows
    ''' them on a custom form. It returns 0, 1 for a cancelled form or 2 on an exception with the
    ''' text in sMsg, and fills includedisconnected from the form.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef includedisconnected As Boolean, ByRef sMsg As String) As Integer


        Dim iRet As Integer = 0
        Dim cApLayer As ApLayer

        Dim cFields As ApFields
        Dim cField As ApField

        ' Fixed at 1, so the custom form is always created below and fields are listed by their
        ' descriptive names.
        Dim iUseCustForm As Integer = 1
        Dim frmForm As frmFloodplainDelineationNode


        Try


            Dim cApp As ApProgworkMgr = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If


            'Input layers
            cApLayer = cApLayers.Create("ICPRNode", True, ApLayer.ApLayerType.eFeatureClassLayer, ApLayer.ApLayerCreation.eCreateNever, Nothing, esriGeometryType.esriGeometryPoint)

            ' The ICPRNode point layer must already have HYDROID, NAME and TYPE fields, or it
            ' cannot be used.
            cFields = New ApFields
            cField = cFields.Create("HYDROID", ApField.ApFieldMustExist.eFieldMustExists)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("NAME", ApField.ApFieldMustExist.eFieldMustExists)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("TYPE", ApField.ApFieldMustExist.eFieldMustExists)
            cFields.Add(cField, cField.TagName)

            cApLayer.Fields = cFields

            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim bUseICPRField As Boolean
            ' Same setting and default as in FloodPlainDelineationR: the result table is keyed by
            ' NAME when True, or by FEATUREID when False.
            If Not Boolean.TryParse(ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ICPR", "UseICPRField"), bUseICPRField) Then
                bUseICPRField = True
            End If

            cApLayer = cApLayers.Create("ICPRNodeResult", True, ApLayer.ApLayerType.eTableView)
            cFields = New ApFields
            If bUseICPRField = False Then
                cField = cFields.Create("FEATUREID", ApField.ApFieldMustExist.eFieldMustExists)
                cFields.Add(cField, cField.TagName)
            Else
                cField = cFields.Create("NAME", ApField.ApFieldMustExist.eFieldMustExists)
                cFields.Add(cField, cField.TagName)
            End If
            cApLayer.Fields = cFields
            cApLayers.Add(cApLayer, cApLayer.TagName)


            ' The VariableDefinition table must have HYDROID and VARNAME; the elevation fields
            ' offered in the picker are taken from this table.
            cApLayer = cApLayers.Create("VariableDefinition", True, ApLayer.ApLayerType.eTableView)
            cFields = New ApFields
            cField = cFields.Create("HYDROID", ApField.ApFieldMustExist.eFieldMustExists)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("VARNAME", ApField.ApFieldMustExist.eFieldMustExists)
            cFields.Add(cField, cField.TagName)
            cApLayer.Fields = cFields
            cApLayers.Add(cApLayer, cApLayer.TagName)


            ' The basin polygon layer and the DEM raster are required inputs but are given no
            ' field rules.
            cApLayer = cApLayers.Create("ICPRBasin", True, ApLayer.ApLayerType.eFeatureClassLayer, ApLayer.ApLayerCreation.eCreateNever, Nothing, esriGeometryType.esriGeometryPolygon)
            cApLayers.Add(cApLayer, cApLayer.TagName)


            cApLayer = cApLayers.Create("RawDEM", True, ApLayer.ApLayerType.eRasterLayer)
            cApLayers.Add(cApLayer, cApLayer.TagName)


            'Output layer
            cApLayer = cApLayers.Create("ICPRFloodPlain", False, ApLayer.ApLayerType.eFeatureClassLayer, ApLayer.ApLayerCreation.eCreateAlways, Nothing, esriGeometryType.esriGeometryPolygon)

            ' The output floodplain polygon layer is always created, and any of these fields that
            ' is missing is added, with text lengths of 35, 50 and 100.
            cFields = New ApFields
            cField = cFields.Create("ICPR_NODE_NAME", ApField.ApFieldMustExist.eAddIfMissing, esriFieldType.esriFieldTypeString, "NAME", "Name", 35)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("FEATUREID", ApField.ApFieldMustExist.eAddIfMissing, esriFieldType.esriFieldTypeInteger)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("VARID", ApField.ApFieldMustExist.eAddIfMissing, esriFieldType.esriFieldTypeInteger)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("TSTYPEDESC", ApField.ApFieldMustExist.eAddIfMissing, esriFieldType.esriFieldTypeString, "TSTYPEDESC", "TSTYPEDESC", 50)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("TSVALUE", ApField.ApFieldMustExist.eAddIfMissing, esriFieldType.esriFieldTypeDouble)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("TSTIME", ApField.ApFieldMustExist.eAddIfMissing, esriFieldType.esriFieldTypeDate)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("RASTERPATH", ApField.ApFieldMustExist.eAddIfMissing, esriFieldType.esriFieldTypeString, "RASTERPATH", "RASTERPATH", 100)
            cFields.Add(cField, cField.TagName)

            cField = cFields.Create("DEPTHRASTERPATH", ApField.ApFieldMustExist.eAddIfMissing, esriFieldType.esriFieldTypeString, "DEPTHRASTERPATH", "DEPTHRASTERPATH", 100)
            cFields.Add(cField, cField.TagName)

            cApLayer.Fields = cFields
            cApLayers.Add(cApLayer, cApLayer.TagName)


            ' Caption, help location and layout values passed to FindApLayers to build the form:
            ' one column, a 5-pixel gap and minimum input and label widths.
            Dim sCaption As String = m_caption
            Dim sHelpTopicLocation As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sAppHelpFile As String = ApConfig.getExePath & ApConfig.helpFileName
            Dim sTitle As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1

            Dim frmApForm As frmFloodplainDelineationNode

            If iUseCustForm = 0 Then
                frmApForm = Nothing
            Else
                frmApForm = New frmFloodplainDelineationNode
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' Removing the parentheses turns "Floodplain Delineation (Node)" into "Floodplain
            ' Delineation Node", the same text OnClick stores as the help topic.
            sTitle = Replace(sTitle, "(", "", , , CompareMethod.Binary)
            sTitle = Replace(sTitle, ")", "", , , CompareMethod.Binary)

            ' FindApLayers receives the declared layers with the custom form and returns its own
            ' code and message.
            iRet = ApConfig.FindApLayers(cApLayers, sHelpTopicLocation, sMsg, sCaption, sAppHelpFile, sTitle, _
                                             iVerify, iUseCustForm, nCols, iGap, _
                                             iMinInputWidth, iMinLabelWidth, dChar2Width, _
                                             iUseDescName, frmApForm, 1)

            ' iUseCustForm is 1, so frmApForm is always created and bCancelled can be read here.
            If frmApForm.bCancelled Then
                ' A cancel becomes return code 1, which the caller treats as a silent exit.
                iRet = 1
                GoTo TheExit
            End If

            frmForm = frmApForm
            ' Read only when the form was not cancelled; otherwise the caller's variable keeps its
            ' prior value.
            includedisconnected = frmForm.chkIncludeDisconnected.Checked
TheExit:
        Catch ex As Exception
            ' Code 2 makes the caller show sMsg, prefixed here with the method name.
            iRet = 2
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            ' Drops this method's reference to the form on every path, including exceptions.
            frmForm = Nothing

        End Try

        Return iRet

    End Function

End Class
