' Three ArcMap commands live in this file. Two of them set a pair of shared bridge flags on
' ApConfigLANVANEX. The third fills the DAJnConn table with one row for each HydroJunction
' contained in each DrainageArea, pairing their HYDROID values. Each command takes the application
' from the hook in OnCreate and sets its help file there. For the connectivity command, OnClick
' refreshes the document and map and loads ArcHydroTools.xml if needed. CatJunctionConnectivityWp
' then asks the framework's progress manager for the three layers and hands them to
' CatJunctionConnectivityWk, which empties the table and refills it in editor sessions saved in
' batches.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

#Region "Class BridgeCancel"
''' <summary>
''' A toolbar command that asks a Yes/No question and records the answer in the shared
''' ApConfigLANVANEX flags. Its only state is the application and document captured in OnCreate.
''' </summary>
<ComClass(BridgeCancel.ClassId, BridgeCancel.InterfaceId, BridgeCancel.EventsId)> _
Public Class BridgeCancel
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "8a014974-7a48-4087-924b-0b04c9ecd5e4"
    Public Const InterfaceId As String = "1db93d73-61ac-4f65-a51d-492a591393a4"
    Public Const EventsId As String = "4a8e2ec5-298f-470d-beff-3bb519b22ecf"
#End Region

    ''' <summary>
    ''' Assigned in OnCreate only when the hook is an ArcMap application; for any other hook it
    ''' stays Nothing.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String

    Public Sub New()
        Try
            'Define the properties of the tool
            MyBase.m_caption = "Cancel"
            MyBase.m_category = "AHConnectivity" ' localizable text 
            MyBase.m_message = "Cancel" ' localizable text 
            MyBase.m_toolTip = "Cancel" ' localizable text 
            MyBase.m_name = "Cancel"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then

                m_app = hook
                m_doc = m_app.Document
                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = "Bridge Cancel"
                ' The literal on the previous line is not empty, so IIf keeps it; the caption is
                ' used only if that literal becomes an empty string.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False)
        End Try

    End Sub

    Public Overrides Sub OnClick()
        Try

            ' Yes raises Cancel. No clears both flags, so a Cancel or Finish request set by an
            ' earlier click does not remain.
            If MsgBox("Digitized HEPs will be deleted. Do you want to continue?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ApConfigLANVANEX.BOOL_BRIDGE_CANCEL = True
                ' Finish is forced to False here, so after any click of this command the two flags
                ' are never both True.
                ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False

            Else
                ApConfigLANVANEX.BOOL_BRIDGE_CANCEL = False
                ApConfigLANVANEX.BOOL_BRIDGE_FINISH = False
            End If

        Catch ex As Exception
            ' An exception whose message is exactly the text 20000 is ignored, compared
            ' case-insensitively. Any other message is shown with the command caption as title.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled, whatever the state of the map or editor.
            Return True
        End Get
    End Property

End Class
#End Region
#Region "Class BridgeFinish"
''' <summary>
''' The counterpart of BridgeCancel without a prompt: a click raises Finish and clears Cancel.
''' </summary>
<ComClass(BridgeFinish.ClassId, BridgeFinish.InterfaceId, BridgeFinish.EventsId)> _
Public Class BridgeFinish
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "441f4c16-3cf5-4be4-92bc-b45fbd89c084"
    Public Const InterfaceId As String = "96b73f9a-5146-4580-9869-7df02c22eb44"
    Public Const EventsId As String = "71d5b795-dc43-4015-92d0-8280da3993e0"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String

    Public Sub New()
        Try
            'Define the properties of the tool
            MyBase.m_caption = "Finish"
            MyBase.m_category = "AHConnectivity" ' localizable text 
            MyBase.m_message = "Finish" ' localizable text 
            MyBase.m_toolTip = "Finish" ' localizable text 
            MyBase.m_name = "Finish"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then

                m_app = hook
                m_doc = m_app.Document
                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = "Bridge Finish"
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False)
        End Try

    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Setting Finish True and Cancel False together keeps the pair exclusive, the mirror
            ' of the Yes branch in BridgeCancel.
            ApConfigLANVANEX.BOOL_BRIDGE_FINISH = True
            ApConfigLANVANEX.BOOL_BRIDGE_CANCEL = False

        Catch ex As Exception
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
#End Region

#Region "Class CatJunctionConnectivity"
<ComClass(CatJunctionConnectivity.ClassId, CatJunctionConnectivity.InterfaceId, CatJunctionConnectivity.EventsId), CLSCompliant(False)> _
Public Class CatJunctionConnectivity
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "FE0F1588-5E13-4ABF-8773-D0837EA1FC56"
    Public Const InterfaceId As String = "83C006D2-2634-40B2-AA33-002EAC95D963"
    Public Const EventsId As String = "19954E6B-A1A6-422F-A2B8-1B1C9508BA00"
#End Region

    ''' <summary>
    ''' m_app and m_doc come from OnCreate. m_map, m_activeView and m_mouseCursor are assigned on
    ''' each OnClick, so CatJunctionConnectivityWk needs an OnClick to have run first, because it
    ''' calls m_mouseCursor.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView

    Private m_mouseCursor As IMouseCursor

    Private m_apConfigLANVANEX As ApConfigLANVANEX

    Private m_utilsGen As New ApUtilsGen

    Private m_helpTopic As String

    Public Sub New()
        Try
            'Define the properties of the tool
            MyBase.m_caption = "Drainage Area Junction Connectivity"
            MyBase.m_category = "AHConnectivity" ' localizable text 
            MyBase.m_message = "Drainage Area Junction Connectivity" ' localizable text 
            MyBase.m_toolTip = "Drainage Area Junction Connectivity" ' localizable text 
            MyBase.m_name = "DAJunctionConnectivity"
            ' The constructor runs before OnCreate, so the topic starts as the caption and
            ' OnCreate later passes it through ConstructHelpTopic.
            m_helpTopic = m_caption
            m_helpID = 205
        Catch ex As Exception
            MsgBox("CatJunctionConnectivity construction failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If
        Catch ex As Exception
            Call ApConfigBasic.ShowMsg("DAJunctionConnectivity creation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False)
        End Try

    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The document and focus map are read again on every click, so the run always targets
            ' the map that is active at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursor
            ' Configuration is loaded once; later clicks skip init because XMLLoaded then returns
            ' True.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_app, "ArcHydroTools.xml", True, "ApR", "")
            ' A silent value of 0 lets the result message of the run be shown in a message box.
            CatJunctionConnectivityWp(0)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("DAJunctionConnectivity activation failure: " + ex.Message, MsgBoxStyle.Exclamation, "Warning", False)
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Private Sub CatJunctionConnectivityWp(ByVal silent As Integer)
        Try
            ' Without the progress manager no layer dialog can be shown, so the command stops
            ' here.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim sMsg As String = ""

            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField

            ' HydroJunction and DrainageArea are feature layers whose HYDROID field is marked
            ' ApFieldMustExist.True. The connectivity table's two fields are marked NotSure.
            pApLayer = pApLayers.Create("HydroJunction", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = pApLayers.Create("DrainageArea", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' The third entry is declared with ApLayerType.TableType, so Wk reads it through
            ' pTable instead of as a feature layer.
            pApLayer = pApLayers.Create("DAJnConn", False, ApLayer.ApLayerType.TableType)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("FEATUREID", ApField.ApFieldMustExist.NotSure, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("JUNCTIONID", ApField.ApFieldMustExist.NotSure, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' Title, help file and topic, verify mode, map name and configuration node are passed
            ' by key to the layer dialog.
            Dim pParams As New dCollection
            pParams.Add(m_caption, ApConfigWork.K_Title)
            pParams.Add(ApConfig.AppPath & ApConfigLANVANEX.helpFileName, ApConfigWork.K_HelpFileName)
            pParams.Add(m_helpTopic, ApConfigWork.K_HelpTopic)
            pParams.Add(ApConfigWork.ApVerify.StartWithDefaults, ApConfigWork.K_Verify)
            pParams.Add(m_map.Name, ApConfigWork.K_MapName)
            pParams.Add(ApConfig.ConfigNodeName, ApConfigWork.K_ConfigNodeName)

            ' The result holds the chosen ApLayers at index 0, or Nothing, and an ApError at index
            ' 1.
            Dim pResult As dCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(pApLayers, pParams)

            ' Get the output of the dialog: cancel or the set of bridge theme layers
            Dim pBridgeLayers As ApLayers = pResult.GetValue(0)

            ' Check the theme layers first
            If pBridgeLayers Is Nothing Then
                ' the bridge layers is not set
                Dim pErr As ApError = pResult.GetValue(1)
                ' If no error is returned, or its message is exactly 20000, the routine ends with
                ' no message at all. Only other errors are reported, prefixed to the cancel text.
                If Not pErr Is Nothing Then
                    sMsg = "Problem with input themes.  Operation cancelled!"
                    If StrComp(pErr.Message, CStr(20000)) <> 0 Then
                        sMsg = pErr.ToString & " " & sMsg
                        Call ApConfigG.ShowMessage(sMsg)
                        Exit Sub
                    End If
                End If
            Else
                ' the bridge layers are set but
                If pBridgeLayers.Count = 0 Then
                    ' empty set
                    sMsg = "Problem with input layers,Operation cancelled!"
                    Call ApConfigG.ShowMessage(sMsg)
                    Exit Sub
                End If

                ' The worker returns either a count summary or exception text, and both are shown
                ' on the next line.
                Dim sMessage As String = CatJunctionConnectivityWk(pBridgeLayers, m_caption)

                ' An empty string is never shown. Wk always returns text, so with silent set to 0
                ' a box appears after every run.
                If silent = 0 AndAlso sMessage <> "" Then MsgBox(sMessage, MsgBoxStyle.Information, m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "DAJunctionConnectivity")
        End Try

    End Sub
    ''' <summary>
    ''' Expects all three tags (HydroJunction, DrainageArea, DAJnConn) in apLayers. Errors inside
    ''' the Try are not rethrown; the exception text becomes the return value.
    ''' </summary>
    Public Function CatJunctionConnectivityWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim pPolyCursor As IFeatureCursor = Nothing
        Dim pJunctionCursor As IFeatureCursor = Nothing
        ' nbLinkEvents counts rows since the last save and is reset per batch. countInserts is the
        ' running total reported at the end.
        Dim nbLinkEvents As Long = 0
        Dim countInserts As Long = 0
        Dim sMsgs As Long
        ' Lets the Finally block tell apart a session opened by this call from one that never
        ' started.
        Dim startedEditing As Boolean = False
        Try
            'get the junction layer
            Dim pJunctionLayer As ApLayer = apLayers.GetApLayerByTagName("HydroJunction")
            Dim pHydroJunctionFC As IFeatureClass = CType(pJunctionLayer.pLayer, IFeatureLayer).FeatureClass
            ' Field positions are refreshed against the feature class; the loop below reads the
            ' index values of these ApFields.
            pJunctionLayer.Fields.UpdateFieldsIndex(pHydroJunctionFC)

            'get the catchment layer
            Dim pDrainageAreaLayer As ApLayer = apLayers.GetApLayerByTagName("DrainageArea")
            Dim pDrainageAreaFC As IFeatureClass = CType(pDrainageAreaLayer.pLayer, IFeatureLayer).FeatureClass
            pDrainageAreaLayer.Fields.UpdateFieldsIndex(pDrainageAreaFC)
            'get the catchment junction connectivity table
            Dim pConnLayer As ApLayer = apLayers.GetApLayerByTagName("DAJnConn")
            Dim pDajConnTable As ITable = pConnLayer.pTable
            Dim pWorkspace As IWorkspace = CType(pDajConnTable, IDataset).Workspace
            m_utilsGen.Try2RegisterAsVersioned(CType(pDajConnTable, IDataset), True)

            Dim juncID As ApField, hydroID As ApField
            Dim factID As ApField, junID As ApField
            '
            juncID = pJunctionLayer.Fields.GetApFieldByTagName("HYDROID")
            hydroID = pDrainageAreaLayer.Fields.GetApFieldByTagName("HYDROID")
            factID = pConnLayer.Fields.GetApFieldByTagName("FEATUREID")
            junID = pConnLayer.Fields.GetApFieldByTagName("JUNCTIONID")
            '
            Dim pPolyFC As IFeatureClass = pDrainageAreaFC
            ' A Nothing filter returns every drainage area feature, and False requests a
            ' non-recycling cursor.
            pPolyCursor = pPolyFC.Search(Nothing, False)
            Dim pPolyFeature As IFeature = pPolyCursor.NextFeature
            Dim pJunctionFeature As IFeature
            Dim pRowToStore As IRow
            '
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Establishing Drainage Area Junction Connectivity"
            '
            ApConfigWork.Editor.StartEditing(pWorkspace)
            ' Raised right after StartEditing succeeds, so a failure before this point does not
            ' trigger the cleanup in Finally.
            startedEditing = True
            ApConfigWork.Editor.StartOperation()
            ' The pairs of an earlier run are removed first, so a run on the same data does not
            ' append a second set.
            pDajConnTable.DeleteSearchedRows(Nothing)
            '
            Do Until pPolyFeature Is Nothing
                ' ShapeCopy gives the query its own geometry, separate from the feature being
                ' read.
                Dim pPolyGEO As IGeometry = pPolyFeature.ShapeCopy
                ' One junction cursor is opened per polygon, for junctions that the polygon
                ' contains.
                pJunctionCursor = ApConfig.SpatialQuery(pHydroJunctionFC, pPolyGEO, esriSpatialRelEnum.esriSpatialRelContains, sMsgs)
                pJunctionFeature = pJunctionCursor.NextFeature
                Do Until pJunctionFeature Is Nothing
                    pRowToStore = pDajConnTable.CreateRow
                    ' FEATUREID receives the drainage area's HYDROID and JUNCTIONID receives the
                    ' junction's HYDROID. A junction inside two overlapping polygons yields two
                    ' rows.
                    pRowToStore.Value(factID.index) = pPolyFeature.Value(hydroID.index)
                    pRowToStore.Value(junID.index) = pJunctionFeature.Value(juncID.index)
                    pRowToStore.Store()
                    countInserts = countInserts + 1
                    nbLinkEvents = nbLinkEvents + 1
                    pJunctionFeature = pJunctionCursor.NextFeature
                Loop
                ' Each per-polygon cursor is released before the next query, so COM cursors do not
                ' pile up over a large polygon set.
                If Not pJunctionCursor Is Nothing Then
                    Marshal.ReleaseComObject(pJunctionCursor)
                    pJunctionCursor = Nothing
                End If
                ' nbLinkEvents counts stored rows, so this block commits once 5000 or more are
                ' pending.
                If nbLinkEvents >= 5000 Then
                    ' The count is checked only between polygons, so a batch can exceed 5000. For
                    ' example, with 4998 rows pending and a polygon holding 3 junctions, 5001 rows
                    ' are saved together. A new session and operation are then opened for the
                    ' remaining polygons.
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(True)
                    ApConfigWork.Editor.StartEditing(pWorkspace)
                    ApConfigWork.Editor.StartOperation()
                    nbLinkEvents = 0
                End If
                pPolyFeature = pPolyCursor.NextFeature
            Loop
            ' Released here on the normal path and set to Nothing, so the Finally block does not
            ' release it a second time.
            If Not pPolyCursor Is Nothing Then
                Marshal.ReleaseComObject(pPolyCursor)
                pPolyCursor = Nothing
            End If
            ' Saves the last partial batch. For example, with one junction per polygon and 12300
            ' polygons, saves happen at 5000 and 10000, and this one saves the last 2300.
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)
            '
            Return countInserts & " connectivity established between Drainage Areas and HydroJunctions!"
        Catch ex As Exception
            ' The full exception text, stack included, becomes the message that
            ' CatJunctionConnectivityWp displays.
            Return ex.ToString
        Finally
            ' Each cursor is released here only if it is still set, which happens only when an
            ' exception left it open.
            If Not pPolyCursor Is Nothing Then
                Marshal.ReleaseComObject(pPolyCursor)
                pPolyCursor = Nothing
            End If
            If Not pJunctionCursor Is Nothing Then
                Marshal.ReleaseComObject(pJunctionCursor)
                pJunctionCursor = Nothing
            End If
            ' Only an exception inside the loop can leave the session open, because the normal
            ' path has already stopped editing. StopEditing(False) then discards every row stored
            ' since the last save.
            If startedEditing AndAlso ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            ' Forces a collection and waits for finalizers, so that COM wrappers left from the
            ' loop are finalized before the command returns.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try

    End Function

End Class
#End Region
