' An ArcMap command that delineates watersheds in batch for polygon features. On click it first
' confirms that the framework is loaded, loads ArcHydroTools.xml if needed, and checks that the
' document is saved and that a Spatial Analyst license is available. FindLayersR then resolves the
' flow direction grid, the polygon layer and the watershed output layer. The command adds any
' missing integer tracking fields to the polygon layer, runs
' ArcHydroOp.DelineateBatchWatershedforPolygons behind a cancellable progress dialog, refreshes
' the map and reports the result. OnClick depends on the m_application value that OnCreate stores.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


''' <summary>
''' This Guid must match ClassId below, because the registration helpers build the registry key from
''' registerType.GUID.
''' </summary>
<Guid("7f979257-313c-438f-aa90-9a7bfd6326e4"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdBatchWatershedDelineationforPolygons")> _
Public Class CmdBatchWatershedDelineationforPolygons
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    'Registry Functions
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The doubled braces in the format string produce literal braces, so the key reads
    ''' HKEY_CLASSES_ROOT\CLSID\{7f979257-...}. That key is registered under the ArcMap commands
    ''' category, which lets ArcMap list the command.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Reverses ArcGISCategoryRegistration and removes the same CLSID key from the ArcMap commands
    ''' category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "7f979257-313c-438f-aa90-9a7bfd6326e4"
    Public Const InterfaceId As String = "cb027f76-9d62-4a0f-af3e-deca169fa9fe"
    Public Const EventsId As String = "60728ce6-8673-48f1-b7d2-d2dd47adffb0"
#End Region

    ''' <summary>
    ''' OnCreate sets the host application. OnClick passes it to the framework, document-saved and
    ''' field checks, so OnClick assumes OnCreate received a non-null hook.
    ''' </summary>
    Private m_application As IApplication

#Region "class constructor"
    ''' <summary>
    ''' Fills the BaseCommand display fields, and the message and tooltip reuse the caption. An
    ''' exception here is only traced, so construction itself never throws.
    ''' </summary>
    Public Sub New()
        Try

            m_category = "Arc Hydro Tools"
            m_caption = "Batch Watershed Delineation for Polygons"
            m_message = m_caption

            m_toolTip = m_caption
            m_name = Me.GetType.Name

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' If the hook is Nothing, neither m_application nor m_enabled changes. Otherwise the command
    ''' is enabled only when the host is an IMxApplication.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If (Not hook Is Nothing) Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim Msg As String
        Dim cApLayers As ApLayers
        Dim progressDlg As IProgressDialog2 = Nothing

        Try
            ' The command goes on only when the framework reports it is loaded. The XML config is
            ' initialised once on first use, and the run stops when IsDocumentSaved returns False.
            If (ApHydro.ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString())) Then

                If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApHydro.ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")

                End If
                If Not (ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False)) Then
                    Return
                End If

            Else
                Return
            End If
            ' Bit 2 of the debug level turns on this log line. For example, level 3 (binary 11)
            ' logs it and level 1 does not.
            If ((ApConfigBasic.ProgDebugLevel And 2) = 2) Then ApHydro.ApConfig.Write2Log(Me.GetType().ToString() & " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)


            ' CheckSpatialAnalystLicense fills Msg by reference. Any non-empty text ends the
            ' command after it is shown.
            RasterHelper.CheckSpatialAnalystLicense(Msg)
            If Msg <> "" Then
                MsgBox(Msg, MsgBoxStyle.Information, m_caption)
                Return
            End If


            Dim sMsg As String = ""
            Dim sReturn As Integer
            ' The return code from FindLayersR sets the path: 1 ends quietly, 0 continues, and any
            ' other value shows sMsg and ends.
            sReturn = FindLayersR(cApLayers, sMsg)
            Select Case sReturn
                Case 1
                    Return
                Case 0
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                    Return
            End Select

            ' The dialog and the delineation share the same cancel tracker, so pressing Cancel in
            ' the dialog reaches the running operation through pTrackCancel.
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim progressDlgFact As IProgressDialogFactory = New ProgressDialogFactory
            progressDlg = progressDlgFact.Create(pTrackCancel, 0)
            With progressDlg
                .Description = "Generating watershed(s) for polygons..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With


            'set up the necessary field
            Dim outFlds As ApFields

            Dim oFld As ApField
            ' This is the polygon layer that FindLayersR resolved under the batch-polygon tag. Its
            ' feature class workspace is where missing fields are created.
            Dim aplyr As ApLayer = cApLayers.GetApLayerByTagName("BatchPolygon")
            Dim pLayer As IFeatureLayer = aplyr.pLayer
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = pLayer.FeatureClass

            ' outFlds gathers only the fields that the feature class lacks, since FindField
            ' returns -1 for a name that is absent.
            outFlds = New ApFields

            'add the needed field (if missing) for deleting the selected features after watershed creation
            oFld = outFlds.Create("DRAINID", ApField.ApFieldMustExist.SystemGenerated, esriFieldType.esriFieldTypeInteger)
            If pLayer.FeatureClass.Fields.FindField(oFld.Name) < 0 Then outFlds.Add(oFld, oFld.Name)

            oFld = outFlds.Create("BATCHDONE", ApField.ApFieldMustExist.SystemGenerated, esriFieldType.esriFieldTypeInteger)
            If pLayer.FeatureClass.Fields.FindField(oFld.Name) < 0 Then outFlds.Add(oFld, oFld.TagName)

            Dim sReturns As String
            ' AllFieldsOk is called only when at least one field is missing. When both fields
            ' already exist, the schema is left as it is.
            If outFlds.Count > 0 Then
                ApConfigWork.apProgMgr.pUtils.AllFieldsOk(m_application, aplyr, outFlds, pDataset.Workspace, "")
            End If

            Dim pGPMessages As IGPMessages = Nothing
            ' Returns the text for the final message, and sets Msg by reference when the operation
            ' fails.
            sReturns = ArcHydroOp.DelineateBatchWatershedforPolygons(cApLayers, _
                                                                        ApConfigBasic.ProgDebugLevel, _
                                                                        pTrackCancel, _
                                                                        pGPMessages, _
                                                                        Msg _
                                                                        )

            ' The dialog is hidden before any message box so it does not stay on screen over the
            ' result.
            progressDlg.HideDialog()
            pTrackCancel = Nothing
            Call ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()

            If Msg <> "" Then
                MsgBox(Msg, MsgBoxStyle.OkOnly, m_caption)
                Return
            End If


            If Msg <> "" Then
                MsgBox(Msg, MsgBoxStyle.OkOnly, m_caption)
            Else
                ' An empty return from the operation is shown as the default success text.
                If sReturns = "" Then sReturns = "Batch Watershed Delineation for Polygons successfully completed."
                MsgBox(sReturns, MsgBoxStyle.OkOnly, m_caption)
            End If


        Catch ex As Exception
            ' progressDlg starts as Nothing, which lets this handler hide the dialog only if it
            ' was created before the exception.
            If progressDlg IsNot Nothing Then progressDlg.HideDialog()
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub
    ''' <summary>
    ''' Declares the layers the command needs: the flow direction grid, the polygon layer (with
    ''' HydroID as required-unique plus two system-generated integer fields) and the watershed layer
    ''' (with HydroID and ParentID). It then lets FindApLayers resolve them against the map and
    ''' config. The returned code drives OnClick's Select Case, and sMsg carries any error text.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        FindLayersR = 0

        Dim pApLayer As ApLayer
        Dim pField As ApField


        Try

            Dim pApp As ApProgworkMgr = ApConfigWork.apProgMgr

            ' A new collection is created only when the caller passes Nothing. An existing
            ' collection is added to rather than replaced.
            If cApLayers Is Nothing Then cApLayers = New ApLayers


            pApLayer = cApLayers.Create(AhTags.FlowDirGrid, True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create(AhTags.BatchPolyToProcess, True)
            With pApLayer.Fields 'different then below
                pField = .Create(ApZHydro.HydroID, ApField.ApFieldMustExist.RequiredUnique, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
                pField = .Create(AhTags.batchDrainID, ApField.ApFieldMustExist.SystemGenerated, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
                pField = .Create(AhTags.batchDone, ApField.ApFieldMustExist.SystemGenerated, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create(AhTags.Watershed)
            With pApLayer.Fields
                pField = .Create(ApZHydro.HydroID, ApField.ApFieldMustExist.SystemGenerated, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
                pField = .Create(ApZHydro.ParentID, ApField.ApFieldMustExist.SystemGenerated, esriFieldType.esriFieldTypeInteger)
                .Add(pField, pField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)


            ' The FindApLayers result is returned unchanged. The value 0 is the only one that lets
            ' OnClick continue to the delineation.
            Return ApHydro.ApConfig.FindApLayers(cApLayers, _
                                            ApConfigWork.GetConfigNodeName(XMLFILE), _
                                            sMsg, _
                                            m_caption, _
                                            ApHydro.ApConfig.getExePath & helpFileName, _
                                            m_caption, _
                                            apConst.RunBatch_GenerateResults_Batch, _
                                            apConst.conModalityReq)


        Catch ex As Exception
            ' When an exception occurs, the function returns cQuit and prefixes the message with a
            ' fixed location tag for the caller to display.
            FindLayersR = apConst.cQuit
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

    End Function
End Class
