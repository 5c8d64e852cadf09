' Adds an ArcMap command that deletes the selected features of the layer configured under the
' FORUSERREMOVE tag, or all of its features once the user confirms. For each deleted feature it
' also deletes the features in configured related layers whose key matches it. OnClick reads the
' FORUSERREMOVE node from the NSSParams section of ArcHydroTools.xml and resolves the main layer
' through FindLayersR. It then resolves the related layers the same way and hands both to
' RemoveWatersheds. The related lookup runs only after the main lookup returns 0. RemoveWatersheds
' copies the resolved map layers onto the configured related layers, asks for confirmation, and
' does every delete inside one workspace edit session, which is saved only when the whole loop
' finishes without an exception.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF


<Guid("77320fe4-6d4c-4693-87de-159d5b5dff68"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNSSRemoveWatershed")> _
Public Class CmdNSSRemoveWatershed
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    ''' <summary>
    ''' Set from the hooked application at the start of every OnClick, together with the focus map
    ''' below.
    ''' </summary>
    Public m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Public m_pMap As ESRI.ArcGIS.Carto.IMap
    Public m_pEditor As ESRI.ArcGIS.Editor.IEditor
    Public m_pProgmgr As ApProgworkMgr
    Private m_sHelpTopic As String
    Public K_FUNCTIONNAME As String
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.

    Public Const ClassId As String = "77320fe4-6d4c-4693-87de-159d5b5dff68"
    Public Const InterfaceId As String = "21722d2a-de2c-4ddc-80f9-3448b1c596eb"
    Public Const EventsId As String = "721060a1-2c41-44d2-90f3-bc9c332ea85b"
#End Region

#Region "COM Registration Function(s)"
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
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces in the format string emit literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid} with the class GUID inside; MxCommands then files the
        ' command under ArcMap's command category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' The hook saved by OnCreate; OnClick reads the document from it, so a click with no hook set
    ''' raises an exception that OnClick's Catch shows in a message box.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    ''' <summary>
    ''' The caption set here doubles as the title of every message box this command shows.
    ''' </summary>
    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools"
            MyBase.m_caption = "Remove User Selected Watershed"
            MyBase.m_message = MyBase.m_caption
            MyBase.m_toolTip = MyBase.m_caption
            MyBase.m_name = MyBase.GetType.Name


        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Enables the command only inside ArcMap; a Nothing hook returns at once, leaving
    ''' m_application unset and the enabled state as the base class left it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Exit Sub
        m_application = hook
        If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
            MyBase.m_enabled = True
        Else
            MyBase.m_enabled = False
        End If


    End Sub
    ''' <summary>
    ''' Refreshes the document and map, loads the framework and config, resolves the main layer and
    ''' then its related layers, and passes both to RemoveWatersheds; any exception ends in a
    ''' message box with the full exception text.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim pApLayer As ApLayer
        Dim pCbxNode As System.Xml.XmlNode
        Dim pApLayers4Remove As ApLayers
        Dim pApLayers4ToBeRemoved As ApLayers
        Dim pApLayer4ToBeRemoved As ApLayer
        Dim nRtn As Integer
        Try

            m_pMxDoc = m_application.Document
            m_pMap = m_pMxDoc.FocusMap


            ' Without the framework the command ends quietly; the config file is loaded only when
            ' XMLLoaded reports it is not yet loaded, so repeated clicks reuse it.
            If ApConfig.ApFrameworkLoaded(m_application, False, MyBase.GetType.ToString) Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
            Else
                Exit Sub
            End If





            ' Only bit 2 of the debug level enables this log line: a level of 2, 3 or 6 logs,
            ' while 1, 4 or 5 does not.
            If ApConfigBasic.ProgDebugLevel And 2 Then
                ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If

            ' The node is the ApLayer element tagged FORUSERREMOVE under NSSParams; without it
            ' there is nothing to delete, so the command reports the missing path and stops.
            pCbxNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApLayer[@TagName='FORUSERREMOVE']", "", "")
            If pCbxNode Is Nothing Then
                MsgBox("Configuration layer node ApLayer[@TagName='FORUSERREMOVE'] is not found under " & ApConfig.ConfigNodeName("ArcHydroTools.xml"), MsgBoxStyle.OkOnly, MyBase.m_caption)
                Exit Sub
            End If

            ' The ApLayer built from the node carries the related layers in its own ApLayers
            ' collection, and RemoveWatersheds walks that collection both to list and to delete
            ' them.
            pApLayer4ToBeRemoved = ApConfigWork.pApProgMgr.GetApLayer(pCbxNode, "TagName")
            pApLayers4Remove = New ApLayers

            ' Every layer is flagged ForInput before any lookup, but only the main layer goes into
            ' this first collection, keyed by its tag, so the first FindLayersR call resolves it
            ' alone.
            pApLayer4ToBeRemoved.ForInput = True
            For Each pApLayer In pApLayer4ToBeRemoved.ApLayers.Values
                pApLayer.ForInput = True
            Next pApLayer
            pApLayers4Remove.Add(pApLayer4ToBeRemoved, pApLayer4ToBeRemoved.TagName)

            nRtn = FindLayersR(pApLayers4Remove, sMsg)

            ' 1 ends quietly, 0 goes on to the related layers, and any other code, including 2
            ' from an exception inside FindLayersR, shows sMsg.
            Select Case nRtn
                Case 1
                Case 0
                    ' Related layers are resolved in a second collection with AllowNull set;
                    ' RemoveWatersheds skips any related layer whose pLayer is still Nothing or
                    ' not valid.
                    pApLayers4ToBeRemoved = New ApLayers
                    For Each pApLayer In pApLayer4ToBeRemoved.ApLayers.Values
                        pApLayer.ForInput = True
                        pApLayer.AllowNull = True
                        pApLayers4ToBeRemoved.Add(pApLayer, pApLayer.TagName)
                    Next pApLayer
                    nRtn = FindLayersR(pApLayers4ToBeRemoved, sMsg)
                    ' As for the main layer: 1 ends quietly, any other value but 0 shows sMsg.
                    If nRtn <> 0 Then
                        If nRtn <> 1 Then ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                        Exit Sub
                    End If
                    ' The resolved main layer is copied into the related collection because
                    ' RemoveWatersheds looks up both FORUSERREMOVE and the related tags in that
                    ' single collection.
                    pApLayer = pApLayers4Remove.GetApLayerByTagName("FORUSERREMOVE")
                    pApLayers4ToBeRemoved.Add(pApLayer, pApLayer.TagName)
                    If RemoveWatersheds(pApLayers4ToBeRemoved, pApLayer4ToBeRemoved) Then

                    End If
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
            End Select

        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly, MyBase.m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Hands cApLayers to ApConfig.FindApLayers with the ArcHydroTools.xml config node, the command
    ''' caption as title and the tools' help file path, and returns its code. sMsg carries the text
    ''' for OnClick to show. An exception returns 2 with a message prefixed "FindLayers,-192".
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim nRtn As Integer = 0


        Dim pApParams As ApParams
        Dim TryCounter As Integer = 0
        Dim iUseCustForm As Integer
        '-----------------------------------------------------------------

        Try
            Dim pApLayer As ApLayer, pApLayers As ApLayers
            Dim pApProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr

            Dim sHelpFilename As String = ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName

            Dim sCaption As String = MyBase.m_caption


            nRtn = ApHydro.ApConfig.FindApLayers(cApLayers, ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, _
            sCaption, sHelpFilename, sCaption, 0, _
            iUseCustForm, _
            1, 5, _
            100, 60, 0.8, 1, Nothing, 1)
            '------------------------------------------------------
        Catch ex As Exception
            nRtn = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return nRtn

    End Function
    ''' <summary>
    ''' For each feature of the FORUSERREMOVE layer, deletes the related features whose FROMKEY
    ''' field equals the feature's TOKEY value, then the feature itself; the Finally block assigns
    ''' bEditing as the function's result.
    ''' </summary>
    Private Function RemoveWatersheds(ByRef cApLayers As ApLayers, ByRef pLayerSrcApLayer As ApLayer) As Boolean
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim pApLayer0 As ApLayer
        Dim pApLayer4Remove As ApLayer
        Dim bEditing As Boolean
        Dim pCursor As IFeatureCursor
        Dim pCursor1 As IFeatureCursor
        Dim pWorkspace As IWorkspace
        Dim pWorkspaceEdit As IWorkspaceEdit


        Try
            ' Only cApLayers holds the layers found in the map, so their pLayer is copied by tag
            ' onto the configured related layers; a tag missing from cApLayers leaves that layer's
            ' pLayer untouched.
            For Each pApLayer In pLayerSrcApLayer.ApLayers.Values
                pApLayer0 = cApLayers.GetApLayerByTagName(pApLayer.TagName)
                If pApLayer0 Is Nothing Then Continue For
                pApLayer.pLayer = pApLayer0.pLayer
            Next pApLayer




            ' Get Selected Catchments and delete related features
            Dim nOriSelection As Long
            Dim pFClass As IFeatureClass
            Dim pFClassRelated As IFeatureClass
            Dim pSelSet As ISelectionSet
            Dim pFeatLayer As IFeatureLayer
            Dim pFeature As IFeature
            Dim pFeature1 As IFeature
            Dim pFilter As IQueryFilter
            Dim sProgmgrMsg As String
            Dim nCntr As Long
            Dim nCntrSmall As Long
            Dim pDataset As IDataset
            Dim pApParams As ApParams
            Dim sFromKey As String
            Dim sTokey As String
            Dim nFromField As Long
            Dim nToField As Long
            Dim sValue As String
            Dim sDelimiter As String
            Dim sMsg As String
            Dim bIsEditing As Boolean
            Dim sMsg0 As String
            Dim lFeatCounter0 As Long
            Dim nField As Integer

            Dim pAppLayer4Delete As ApLayer = cApLayers.GetApLayerByTagName("FORUSERREMOVE")
            pFeatLayer = pAppLayer4Delete.pLayer
            pFClass = pFeatLayer.FeatureClass
            pSelSet = CType(pFeatLayer, IFeatureSelection).SelectionSet
            Dim sCaption As String = pFClass.AliasName
            ' An empty selection switches to the whole class once the user clicks OK, so
            ' nOriSelection becomes the class's feature count and the cursor spans every feature;
            ' an empty class stops with a message.
            nOriSelection = pSelSet.Count
            ' we want to have selected features
            If nOriSelection = 0 Then
                nOriSelection = pFClass.FeatureCount(Nothing)
                If nOriSelection > 0 Then
                    If MsgBox("No features are selected in layer " & sCaption & vbCrLf & "OK       = Delete all features in layer " & sCaption & vbCrLf & _
                              "Cancel = Exit", MsgBoxStyle.OkCancel, MyBase.m_caption) = MsgBoxResult.Ok Then
                        pCursor = pFClass.Search(Nothing, False)
                    Else
                        Return False
                    End If
                Else
                    MsgBox("No feature to remove in layer: " & pFClass.AliasName & ".", MsgBoxStyle.OkOnly, MyBase.m_caption)
                    Return False
                End If
            Else
                pSelSet.Search(Nothing, False, pCursor)

            End If
            ' Lists the related layers for the confirmation, numbered from 1: with two layers
            ' sCaption becomes "1. Name as [TAG]", a line break, then "2. Name as [TAG]".
            If nOriSelection > 0 Then
                sCaption = ""
                Dim nCounter As Integer = 1
                For Each pApLayer In pLayerSrcApLayer.ApLayers.Values
                    If nCounter = 1 Then
                        sCaption = nCounter & ". " & pApLayer.Name & " as [" & pApLayer.TagName & "]"
                    Else
                        sCaption = sCaption & vbCrLf & nCounter & ". " & pApLayer.Name & " as [" & pApLayer.TagName & "]"
                    End If
                    nCounter = nCounter + 1
                Next pApLayer

                If MsgBox("Please confirm to delete " & CStr(nOriSelection) & " feature(s) in " & pFClass.AliasName & " layer" & vbCrLf & _
                          "and the related features in the following layers:" & vbCrLf & sCaption, MsgBoxStyle.YesNo, MyBase.m_caption) = MsgBoxResult.No Then
                    ' Answering No returns before any edit session starts, so no data changes.
                    Return True
                End If
            End If



            pDataset = pFClass
            pWorkspace = pDataset.Workspace
            pWorkspaceEdit = pWorkspace
            ' Try2RegisterAsVersioned is called on the dataset before the session opens.
            ' StartEditing(False) starts the session without undo/redo. The whole run is a single
            ' edit operation, so all deletes are saved or discarded together in Finally.
            ApConfigWork.pApUtilsGen.Try2RegisterAsVersioned(pDataset, True)
            pWorkspaceEdit.StartEditing(False)
            pWorkspaceEdit.StartEditOperation()
            bEditing = True

            ' nCntr numbers the main features and nCntrSmall totals the related deletes; the
            ' progress text is built before this feature's related deletes, so it shows the total
            ' up to the previous feature.
            pFeature = pCursor.NextFeature
            nCntrSmall = 0
            sProgmgrMsg = ""
            Do While pFeature IsNot Nothing
                nCntr = nCntr + 1
                sProgmgrMsg = nCntr & " of " & nOriSelection & " delete from " & pFClass.AliasName & ". " & nCntrSmall & " related features. "
                For Each pApLayer In pLayerSrcApLayer.ApLayers.Values
                    pFeatLayer = pApLayer.pLayer
                    If pFeatLayer Is Nothing Then Continue For
                    If Not pFeatLayer.Valid Then Continue For
                    sProgmgrMsg = sProgmgrMsg & " [" & pFeatLayer.Name & "]"
                    pFClassRelated = pFeatLayer.FeatureClass


                    ' The key names come from the layer's additional parameters, split on ";" with
                    ' "=" between key and value; a missing or empty FROMKEY defaults to DRAINID on
                    ' the related layer, and TOKEY to HYDROID on the main layer.
                    pApParams = pApLayer.GetAdditionalParams("", ";", "=", False)
                    sFromKey = ""
                    sTokey = ""
                    If pApParams IsNot Nothing Then
                        sFromKey = pApParams.GetValueString("FROMKEY", "")
                        sTokey = pApParams.GetValueString("TOKEY", "")
                    End If

                    If sFromKey = "" Then sFromKey = "DRAINID"
                    If sTokey = "" Then sTokey = "HYDROID"


                    nFromField = pFClassRelated.Fields.FindField(sFromKey)
                    nToField = pFClass.Fields.FindField(sTokey)


                    ' Both field indexes must be above 0; a missing field (FindField gives -1) or
                    ' one at index 0 skips this related layer without deleting anything from it.
                    If nFromField > 0 And nToField > 0 Then
                        ' The quote choice follows the related field's type: a main value of 17
                        ' gives DRAINID=17 for a numeric field, and a text value A'B gives
                        ' DRAINID='A''B', with the inner quote doubled.
                        If pFClassRelated.Fields.Field(nFromField).Type = esriFieldType.esriFieldTypeString Then
                            sDelimiter = "'"
                        Else
                            sDelimiter = ""
                        End If
                        sValue = CStr(pFeature.Value(nToField))
                        If sDelimiter = "'" Then sValue = Replace(sValue, "'", "''")
                        pFilter = New QueryFilter
                        pFilter.WhereClause = sFromKey & "=" & sDelimiter & sValue & sDelimiter

                        pCursor1 = pFClassRelated.Search(pFilter, False)
                        pFeature1 = pCursor1.NextFeature
                        Do While pFeature1 IsNot Nothing
                            nCntrSmall = nCntrSmall + 1
                            pFeature1.Delete()
                            pFeature1 = pCursor1.NextFeature
                        Loop
                        ' The cursor and filter are released after each related layer, so no
                        ' search cursor stays open while the next layer is queried.
                        If pCursor1 IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor1)
                            pCursor1 = Nothing
                        End If

                        If pFilter IsNot Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFilter)
                            pFilter = Nothing
                        End If
                        ApConfigWork.pApProgMgr.SetMsg(sProgmgrMsg)
                    End If

                Next pApLayer
                ' The main feature is deleted after all of its related features, within the same
                ' edit operation.
                pFeature.Delete()
                pFeature = pCursor.NextFeature

            Loop
            Return True
        Catch ex As Exception
            ' Any failure clears bEditing, so the Finally block stops editing without saving and
            ' every delete of this run is discarded.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, MyBase.m_caption)
            bEditing = False


        Finally
            ' An open session is always closed here, with StopEditing saving only when bEditing is
            ' still True; the early returns before the session leave pWorkspaceEdit as Nothing and
            ' skip this.
            If pWorkspaceEdit IsNot Nothing Then
                If pWorkspaceEdit.IsBeingEdited Then
                    pWorkspaceEdit.StopEditOperation()
                    pWorkspaceEdit.StopEditing(bEditing)
                End If
            End If
            If pCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If pCursor1 IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor1)
                pCursor1 = Nothing
            End If
            If pWorkspace IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If

            ' bEditing is True only when the session was started and the loop finished without an
            ' exception.
            RemoveWatersheds = bEditing
        End Try

    End Function
End Class
