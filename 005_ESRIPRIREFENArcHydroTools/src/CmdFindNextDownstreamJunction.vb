' An ArcMap command that fills a NEXTDOWNID integer field on junction feature classes the user
' picks, using the current geometric network of the utility network analysis extension. OnCreate
' enables it only when hooked to ArcMap and loads the ArcHydroTools.xml configuration. OnClick
' repeats that load if needed, checks the extension and its network, and shows a form built from
' that network. It then wraps each selected junction layer in an ApLayer that requests NEXTDOWNID
' in add mode, and passes the collection to ArcHydroOp.FindNextDownstreamJunction under a
' cancellable progress dialog. Outcomes are reported by message boxes, and the map view is
' refreshed in a Finally block however the click ends.
Imports System.Runtime.InteropServices



Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.esriSystem


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The Guid attribute must equal ClassId, because registration builds the CLSID registry key from
''' registerType.GUID, which comes from this attribute.
''' </summary>
<Guid("fda74348-c1e3-4aa9-b72e-e9c0acfd9e37"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdFindNextDownstreamJunction")> _
Public Class CmdFindNextDownstreamJunction
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "fda74348-c1e3-4aa9-b72e-e9c0acfd9e37"
    Public Const InterfaceId As String = "62b8a3e3-65df-489b-8891-535fcf07e5f5"
    Public Const EventsId As String = "ea354a09-c552-44cc-8eb5-140c0d25eac2"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; ComVisible False keeps this helper out of the
    ''' exposed COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string yield literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{fda74348-...}, which MxCommands.Register places in the ArcMap
        ' command category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as registration so unregistering removes exactly the entry that was
        ' added.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "Class Members"
    ''' <summary>
    ''' Hook saved by OnCreate and later handed to ApConfig.init; it stays Nothing if OnCreate
    ''' received no hook.
    ''' </summary>
    Private m_application As IApplication
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Sets the BaseCommand text fields shown in the ArcMap customize dialog; any exception is only
    ''' traced, so construction itself never fails from here.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try

            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Find Next Downstream Junction" 'localizable text
            m_message = "Determine NextDownID in a junction feature class (requires network)" 'localizable text
            m_toolTip = "Find Next Downstream Junction" 'localizable text
            m_name = Me.GetType.Name '(unique id, non-localizable e.g. "MyCategory_MyCommand")


        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub
#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a Nothing hook, neither m_application nor m_enabled is touched.
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If m_enabled Then

                ' XMLLoaded guards init so the shared configuration is read once, not on every
                ' command creation.
                If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")


            End If

        End If

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()

        Dim findForm As FormFindNextDownstreamJunction
        Dim layername As String
        Dim pFeatLayer As IFeatureLayer
        Dim pApLayer As ApLayer
        Dim pFeatCls As IFeatureClass
        Dim pUID As UID
        Dim geometricnetwork As IGeometricNetwork
        Dim networkanalystext As INetworkAnalysisExt
        Dim pApLayers As ApLayers
        Dim pApField As ApField
        Dim i As Integer
        Dim sMsg As String

        Try
            ' The check repeats here because OnCreate skips init when the hook is missing or is
            ' not ArcMap.
            If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            ' Masks bit value 2 of the debug level, so levels 2, 3 or 6 write the log line and 4
            ' does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApHydro.ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If


            pUID = New UID
            pUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
            ' The extension is found through apProgMgr.pApp, not m_application; if it is absent
            ' the method returns and only the Finally refresh runs.
            networkanalystext = ApConfigWork.apProgMgr.pApp.FindExtensionByCLSID(pUID)
            If networkanalystext Is Nothing Then
                MsgBox("NetworkAnalysisExt is not loaded!", , m_caption)
                Return
            End If


            ' A zero network count and a Nothing current network both end with the same message.
            If (networkanalystext.NetworkCount > 0) Then
                geometricnetwork = networkanalystext.CurrentNetwork
                If geometricnetwork Is Nothing Then
                    MsgBox("No current network found, please add a network and try again!!", , m_caption)
                    Return
                End If
            Else
                MsgBox("No current network found, please add a network and try again!!", , m_caption)
                Return
            End If


            ' The form receives the network so it can fill its lists from it; ShowDialog blocks
            ' until the user closes it, and bCancelled then decides whether to continue.
            findForm = New FormFindNextDownstreamJunction(geometricnetwork)
            findForm.ShowDialog()

            If findForm Is Nothing Then Exit Sub
            If findForm.bCancelled = True Then
                findForm = Nothing
                Exit Sub
            End If

            pApLayers = New ApLayers

            ' Each selected item is a feature class alias name, which is resolved back to a map
            ' layer; if the lookup gives Nothing, reading FeatureClass throws and the outer Catch
            ' shows the error.
            For i = 0 To findForm.lstJunctionLayers.SelectedItems.Count - 1

                layername = CStr(findForm.lstJunctionLayers.SelectedItems(i))

                pFeatLayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(ApHydro.ApConfig.pMap, layername)
                pFeatCls = pFeatLayer.FeatureClass
                pApLayer = New ApLayer
                With pApLayer
                    .pLayer = pFeatLayer
                    .Name = pFeatCls.AliasName
                    With .Fields
                        ' NEXTDOWNID is declared as an integer field in add mode, so the operation
                        ' has a target column for the downstream junction id.
                        pApField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.ehtFieldAdd, esriFieldType.esriFieldTypeInteger)
                        .Add(pApField, pApField.TagName)
                    End With
                End With
                ' The layer is keyed by its alias name in the collection.
                pApLayers.Add(pApLayer, pApLayer.Name)
            Next

            ' The count is zero when the user selected no junction layers in the form.
            If pApLayers.Count = 0 Then
                MsgBox("No junction layers have been found", , m_caption)
                Return
            End If

            Dim hydroIDField As String
            Dim CoincidentJunction As Boolean
            ' The chosen HydroID field name and the coincident-junction option are read from the
            ' form before the dialog work starts.
            hydroIDField = findForm.cboHydroIDField.Text
            CoincidentJunction = findForm.radCoincidentYes.Checked


            ' The same cancel tracker is given to both the progress dialog and the operation, so
            ' the dialog's cancel button can stop the run.
            Dim pTrkcan As ITrackCancel = New CancelTracker
            Dim pProgDialog2 As IProgressDialog2 = New ProgressDialogFactory().Create(pTrkcan, 0)
            pProgDialog2.Description = "Populating NextDownID field for junctions..."
            pProgDialog2.Title = m_caption
            pProgDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgDialog2.CancelEnabled = True


            Try
                ' The output and identifier field names are passed as fixed strings; problems come
                ' back as text in sMsg rather than as a return code.
                ArcHydroOp.FindNextDownstreamJunction(pApLayers, hydroIDField, "NextDownID", "FeatureID", CoincidentJunction, pTrkcan, Nothing, sMsg)
            Finally
                ' HideDialog sits in Finally so the progress window closes even when the operation
                ' throws.
                pProgDialog2.HideDialog()
            End Try
            pTrkcan = Nothing


            ' sMsg starts as Nothing, and VB's string comparison treats Nothing as equal to "", so
            ' an untouched sMsg leads to the success message.
            If sMsg <> "" Then
                MsgBox(sMsg, , m_caption)
                Exit Sub
            End If

            MsgBox(m_caption & " successfully completed.", , m_caption)


        Catch exp As Exception
            ' Any exception from the steps above, including a failed layer lookup, is shown with
            ' the command caption as title.
            MsgBox(exp.Message, , m_caption)
        Finally
            ' Finally also runs on the early Returns above. There findForm is still Nothing, so only
            ' the refresh happens.
            If Not findForm Is Nothing Then
                findForm.Close()
                findForm = Nothing
            End If

            ' Refreshes the active view so the map redraws after the run, on success, error or
            ' early return alike.
            ApHydro.ApConfig.pDoc.ActiveView.Refresh()
        End Try
    End Sub


#End Region

    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim lTimeStart As Long
        lTimeStart = Date.Now.Ticks

        Dim iRes As Integer
        iRes = mdForm.Success
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        Dim iUseCustForm As Integer = 0
        Try
            Dim cApProgWork As ApProgworkMgr
            cApProgWork = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            'Project Point Layer
            cApLayer = cApLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.ehtNone, ApLayer.ApLayerCreation.ehtLayerBrowseFromMap, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'Centroid Layer
            cApLayer = cApLayers.Create("Centroid", True, ApLayer.ApLayerType.ehtCentroid, ApLayer.ApLayerCreation.ehtLayerBrowseFromMap, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'River Line Layer
            cApLayer = cApLayers.Create("River", True, ApLayer.ApLayerType.ehtNone, ApLayer.ApLayerCreation.ehtLayerBrowseFromMap, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            With cApLayer.Fields
                cApField = .Create("ISHEAD", ApField.ApFieldMustExist.ehtFieldAdd, esriFieldType.esriFieldTypeSmallInteger)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ISDONE", ApField.ApFieldMustExist.ehtFieldAdd, esriFieldType.esriFieldTypeSmallInteger)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'Terrain Layer
            cApLayer = cApLayers.Create("TerrainLayer", True, ApLayer.ApLayerType.ehtTerrain)
            cApLayer.AllowNull = False
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'Subbasin Layer
            If iUseCustForm = 0 Then
                cApLayer = cApLayers.Create("Subbasin", True, ApLayer.ApLayerType.ehtNone, ApLayer.ApLayerCreation.ehtLayerBrowseFromMap, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
                cApLayers.Add(cApLayer, cApLayer.TagName)
            End If

            'HMS Link Layer
            cApLayer = cApLayers.Create("HMSLink", False, ApLayer.ApLayerType.ehtNone, ApLayer.ApLayerCreation.ehtLayerMakeFromTemplate, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, True, "HMSLink")
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'HMS Node Layer
            cApLayer = cApLayers.Create("HMSNode", False, ApLayer.ApLayerType.ehtNone, ApLayer.ApLayerCreation.ehtLayerMakeFromTemplate, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, True, "HMSNode")
            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing
            ' With iUseCustForm at 0, no user form is passed and iUseDescName stays 1.
            If iUseCustForm = 0 Then
                pApForm = Nothing
            Else
                pApForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            iRes = ApHydro.ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, "Testing Input Layers.", ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pApForm, 1)

        Catch exp As Exception
            iRes = 2
            sMsg = "FindLayers,-192 " & exp.Message
        End Try
        Return iRes
    End Function

End Class
