' Adds an ArcMap command that writes flow direction into a FLOWDIR field on chosen edge layers of
' the current geometric network. OnClick takes the network from the utility network analysis
' extension, shows a modal form built on that network, and wraps each selected edge layer with a
' request for the field. It then runs ArcHydroOp.StoreFlowDirection under a cancellable progress
' dialog. Exceptions are shown in a message box, and the Finally block closes the form if it is
' still referenced and refreshes the active view on every path.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports System.Diagnostics
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.PRIREFEN.ApFramework


<Guid("3e4848ba-4c88-4da8-a797-f4518f8a8fb3"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdStoreFlowDirection")> _
Public Class CmdStoreFlowDirection
    Inherits BaseCommand

#Region "COM Registration Function(s)"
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
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Formats the class GUID, wrapped in literal braces, into the path of its CLSID key for
        ' the category registrar.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands registration is what makes ArcMap list this class as a command.
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Public Const ClassId As String = "3e4848ba-4c88-4da8-a797-f4518f8a8fb3" 'Change this GUID to something unique to your class
    Public Const InterfaceId As String = "faa189c7-f280-4814-9109-ab7f24454246" 'Change this GUID to something unique to your class interface
    Public Const EventsId As String = "72f5dea9-1377-449d-bccb-44411cbc2e56" 'Change this GUID to something unique to your class events interface


    ''' <summary>
    ''' Set from the hook in OnCreate and used only for the framework and document checks in
    ''' OnClick.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        MyBase.New()

        Try
            m_category = "Arc Hydro Tools" '<=== localizable text
            m_caption = "Store Flow Direction" '<== MUST BE LOCALIZED
            ' Message and tooltip both reuse the caption, so they show the same text.
            m_message = m_caption
            m_toolTip = m_caption
            m_name = Me.GetType.Name '<== unique name
        Catch ex As System.Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As [Object])
        If hook Is Nothing Then
            Return
        End If
        ' CType throws for a hook that is not an IApplication; m_enabled then limits the command
        ' to ArcMap.
        m_application = CType(hook, IApplication)
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim pForm As FormStoreFlowDirection
        Dim edgeFeatureLayer As IFeatureLayer
        Dim apEdgeLayer As ApFramework.ApLayer
        Dim edgeFClass As IFeatureClass
        Try
            If Not ApConfig.ApFrameworkLoaded(Me.m_application, False, Me.GetType.ToString) Then
                Return
            End If
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel)
            End If
            ' When IsDocumentSaved returns False, OnClick returns before the network is looked up;
            ' the Finally still refreshes the view.
            If Not apProgMgr.pUtils.IsDocumentSaved(Me.m_application, "", m_caption, False) Then
                Return
            End If

            ' Writes this log line only when bit 2 of the debug level is set, for example at level
            ' 2 or 6 but not at level 4.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"))
            End If

            '' get the NetworkExt
            Dim pUID As UID = New UID
            pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
            Dim pNetExt As INetworkAnalysisExt
            ' FindExtensionByCLSID returns Nothing when the extension is not loaded, and the next
            ' check stops on that.
            pNetExt = apProgMgr.pApp.FindExtensionByCLSID(pUID)
            If pNetExt Is Nothing Then
                MsgBox("NetworkAnalysisExt is not loaded!", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            Dim pGeoNet As IGeometricNetwork
            ' A zero network count and a Nothing current network both end in the same message, so
            ' pGeoNet is always set before the form is built.
            If pNetExt.NetworkCount > 0 Then
                pGeoNet = pNetExt.CurrentNetwork
                If pGeoNet Is Nothing Then
                    MsgBox("No current network found, please add a network and try again!!", MsgBoxStyle.OkOnly, m_caption)
                    Return
                End If
            Else
                MsgBox("No current network found, please add a network and try again!!", MsgBoxStyle.OkOnly, m_caption)
                Return
            End If

            ' The form is built from the current network, and ShowDialog blocks until the user
            ' closes it.
            pForm = New FormStoreFlowDirection(pGeoNet)
            pForm.ShowDialog()
            If pForm Is Nothing Then
                Return
            End If
            If pForm.bCancelled Then
                ' Clearing pForm here means the Finally skips Close and only refreshes the view.
                pForm = Nothing
                Return
            End If

            ' make apLayers
            Dim edgeLayerName As String
            Dim apEdgeLayers As New ApFramework.ApLayers
            Dim apField As ApFramework.ApField
            ' With nothing selected, the loop bound is Count - 1 = -1, so the loop does not run
            ' and the empty check below stops the command.
            For i As Integer = 0 To pForm.lstEdgeLayers.SelectedItems.Count() - 1
                edgeLayerName = pForm.lstEdgeLayers.SelectedItems.Item(i)
                ' Each selected item is used as a feature class alias name to find the map layer;
                ' the ApLayer is then named and keyed by that class's alias.
                edgeFeatureLayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(ApConfig.pMap, edgeLayerName)
                edgeFClass = edgeFeatureLayer.FeatureClass
                apEdgeLayer = New ApFramework.ApLayer
                apEdgeLayer.pLayer = edgeFeatureLayer
                apEdgeLayer.Name = edgeFClass.AliasName
                With apEdgeLayer.Fields
                    ' FLOWDIR is requested as a small integer field to be added if missing;
                    ' StoreFlowDirection below is given the same name, so the two strings must
                    ' change together.
                    apField = .Create("FLOWDIR", ApFramework.ApField.ApFieldMustExist.ftAdd, esriFieldType.esriFieldTypeSmallInteger)
                    .Add(apField, apField.TagName)
                End With
                apEdgeLayers.Add(apEdgeLayer, apEdgeLayer.Name)
            Next
            If apEdgeLayers.Count = 0 Then
                MsgBox("No edge layers have been found", MsgBoxStyle.OkOnly, m_caption)
                Return
            End If

            'store flow direction
            Dim pTrackCancel As ITrackCancel
            Dim pProgDialog2 As IProgressDialog2
            Dim sMsg As String
            Dim pProgDlgF As IProgressDialogFactory

            ' The tracker is shared by the progress dialog and StoreFlowDirection, so pressing
            ' Cancel in the dialog reaches the operation.
            pTrackCancel = New CancelTracker
            pProgDlgF = New ProgressDialogFactory
            pProgDialog2 = pProgDlgF.Create(pTrackCancel, 0)

            With pProgDialog2
                .Description = "Storing flow direction..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            ' The dialog is hidden even if StoreFlowDirection throws; that exception then reaches
            ' the outer Catch.
            Try
                ArcHydroOp.StoreFlowDirection(apEdgeLayers, "FLOWDIR", 0, pTrackCancel, Nothing, sMsg)
            Finally
                pProgDialog2.HideDialog()
            End Try
            pTrackCancel = Nothing

            '' show results
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                Return
            End If
            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            ' Any exception in OnClick, including one from the operation or the layer lookup, is
            ' shown to the user here instead of leaving the command.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)

        Finally
            ' Runs on every path; the active view is refreshed even when OnClick returned before
            ' the form was created.
            If pForm IsNot Nothing Then
                pForm.Close()
                pForm = Nothing
            End If
            ApConfig.pDoc.ActiveView.Refresh()
        End Try

    End Sub

End Class
