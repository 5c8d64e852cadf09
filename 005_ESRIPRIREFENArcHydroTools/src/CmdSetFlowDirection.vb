' Adds an ArcMap command that sets flow direction on the edges of the current geometric network.
' OnCreate enables the command only when the host is ArcMap, and it loads the ArcHydroTools.xml
' configuration if needed. OnClick finds the utility network analysis extension and its current
' network, then shows FormSetFlowDirection for that network. It gathers the chosen edge layers
' into an ApLayers collection and passes them, with the chosen constant or field, to
' ArcHydroOp.SetFlowDirection while a cancellable progress dialog is shown. On every path the
' outer Finally disposes the form and refreshes the active view.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApHydro
Imports ApConfig = ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
#End Region

''' <summary>
''' ComClass exposes the command to COM under these three identifiers, and ProgId gives the name it
''' is created by.
''' </summary>
<ComClass(CmdSetFlowDirection.ClassId, CmdSetFlowDirection.InterfaceId, CmdSetFlowDirection.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdSetFlowDirection")> _
Public Class CmdSetFlowDirection : Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Changing any of these constants makes COM see a different class and interfaces, so the
    ''' command would need registering again.
    ''' </summary>
    Public Const ClassId As String = "be9597ec-399f-4b98-93be-57e6796f7c33"
    Public Const InterfaceId As String = "401470e1-2a3b-4009-9367-5aab17dd7e47"
    Public Const EventsId As String = "a6c9f187-0f60-44bc-8d5e-2ce3571a61ce"
#End Region

    ''' <summary>
    ''' Set from the hook in OnCreate and passed to ApConfig.init whenever the configuration is not
    ''' yet loaded.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    ''' <summary>
    ''' Mirrors RegisterFunction, so unregistering the assembly also removes the command from the
    ''' ArcMap command category.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces emit literal braces, so a type GUID g gives the key
        ' "HKEY_CLASSES_ROOT\CLSID\{g}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering under MxCommands is what lets ArcMap list this class among its available
        ' commands.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' These BaseCommand fields supply the category, caption, status-bar message and tooltip;
    ''' m_name becomes the runtime type name, "CmdSetFlowDirection".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Set Flow Direction"
            m_message = "Assign flow direction based on a selected esriFlowDirection constant or an attribute in the edge table"
            m_toolTip = "Set Flow Direction"
            m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If m_enabled Then
                ' The XMLLoaded guard keeps later commands from initialising the shared
                ' configuration a second time.
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim form As FormSetFlowDirection = Nothing
        Try
            ' Repeated here because OnCreate skips init when the host is not ArcMap.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            ' Bit-mask test: the diagnostic log line is written only when the dlShowDiagnostics
            ' flag is set in ProgDebugLevel, whatever other flags are also set.
            If CInt(ApConfigBasic.ProgDebugLevel And ApConfig.DebugLevels.dlShowDiagnostics) = ApConfig.DebugLevels.dlShowDiagnostics Then
                ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If

            ' The extension is looked up by its ProgID through a UID, using the application held
            ' by apProgMgr rather than m_application.
            Dim ueaUid As New UIDClass
            'get the uid of the Network Analyst Extension
            ueaUid.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
            Dim ueExt As ESRI.ArcGIS.EditorExt.INetworkAnalysisExt
            ueExt = ApConfigWork.apProgMgr.pApp.FindExtensionByCLSID(ueaUid)

            ' An Exit Sub inside this Try still runs the outer Finally, so the view is refreshed
            ' even when the command stops here.
            If ueExt Is Nothing Then
                MsgBox("NetworkAnalysisExt is not loaded!", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            Dim inetwork As IGeometricNetwork
            ' Both failure branches show the same message: either no networks are loaded, or some
            ' are loaded but none is current.
            If ueExt.NetworkCount > 0 Then
                inetwork = ueExt.CurrentNetwork
                If inetwork Is Nothing Then
                    MsgBox("No current network found, please add a network and try again!!", MsgBoxStyle.OkOnly, m_caption)
                    Exit Sub
                End If
            Else
                MsgBox("No current network found, please add a network and try again!!", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            ' ShowDialog blocks until the user closes the form; bCancelled then decides whether to
            ' continue.
            form = New FormSetFlowDirection(inetwork)
            form.ShowDialog()
            If form Is Nothing Then
                Exit Sub
            ElseIf form.bCancelled Then
                ' Setting form to Nothing after disposing it makes the outer Finally skip a second
                ' Close and Dispose.
                form.Dispose()
                form = Nothing
                Exit Sub
            End If

            Dim cApLayers As New ApLayers
            Dim iSelectedEdge As Integer
            Dim pfLyr As IFeatureLayer
            Dim pApLayer As ApLayer
            Dim pfClass As IFeatureClass
            ' Each selected list item is a feature class alias name. It is resolved to its map
            ' layer and wrapped in an ApLayer that is named and keyed by that alias.
            For iSelectedEdge = 0 To form.lstEdgeLayers.SelectedItems.Count - 1
                Dim sFname As String = form.lstEdgeLayers.SelectedItems(iSelectedEdge)
                pfLyr = ApConfigAHT.ReturnLayerByFeatureClassAliasName(ApConfig.pMap, sFname)
                pfClass = pfLyr.FeatureClass
                pApLayer = New ApLayer
                pApLayer.pLayer = pfLyr
                pApLayer.Name = pfClass.AliasName
                cApLayers.Add(pApLayer, pApLayer.Name)
            Next iSelectedEdge
            ' Reached when the user selected no edge layers in the form.
            If cApLayers.Count() = 0 Then
                MsgBox("No edge layers have been found", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            Dim scase As String = form.cboFlowDirType.Text 'the flow constant or attribute field name
            Dim edgetablefield As String = form.cboFlowDirField.Text 'the edge attribute field name

            ' The same tracker is given to the progress dialog and to SetFlowDirection, so the
            ' dialog's Cancel button can signal the running operation.
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            Dim pProDlgFact As ESRI.ArcGIS.Framework.IProgressDialogFactory = New ESRI.ArcGIS.Framework.ProgressDialogFactory
            Dim frequency As Integer
            Dim pStepPro As ESRI.ArcGIS.Framework.IProgressDialog2 = pProDlgFact.Create(pTrackCancel, 0)

            pStepPro.Description = "Setting flow direction..."
            pStepPro.Title = m_caption
            pStepPro.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
            pStepPro.CancelEnabled = True

            Dim pOutMsgs As IGPMessages = Nothing
            Dim sMsg As String
            ' The inner Finally hides the progress dialog even if SetFlowDirection throws; the
            ' exception then reaches the outer Catch.
            Try
                Call ArcHydroOp.SetFlowDirection(cApLayers, scase, edgetablefield, frequency, pTrackCancel, pOutMsgs, sMsg)
            Finally
                pStepPro.HideDialog()
            End Try
            pTrackCancel = Nothing
            ' A non-empty sMsg from the operation is shown as its result; only an empty one counts
            ' as success.
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        Finally
            ' Closes and disposes the form on every path where it still exists, including errors
            ' raised after the dialog returned.
            If Not form Is Nothing Then
                form.Close()
                form.Dispose()
                form = Nothing
            End If
            ApConfig.pDoc.ActiveView.Refresh()
        End Try
    End Sub

End Class
