' An ArcMap command that, once the user confirms, deletes every feature from the layers tagged
' GlobalWatershed and GlobalWatershedPoint in one edit session. OnClick first checks that the
' ApFramework is loaded, loads the ArcHydroTools.xml configuration if needed and makes sure the
' document is saved. It then passes an empty ApLayers collection ByRef to FindLayersR, which
' creates it and resolves both layers. DeleteAllWk reads the same collection and edits the
' workspace of the GlobalWatershed feature class. OnClick depends on m_application, which is set
' in OnCreate.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

<ComClass(CmdDeleteAll.ClassId, CmdDeleteAll.InterfaceId, CmdDeleteAll.EventsId)> _
<ProgId("ESRI.PRIREFEN.WshpTools.CmdDeleteAll")> _
Public Class CmdDeleteAll
    Inherits BaseCommand

    'Module const
    Public Const ClassId As String = "18d033c0-7b9f-45aa-91a5-6da91d27d943"
    Public Const InterfaceId As String = "fdcd0f1f-e650-40f2-b75f-ac3047ddea35"
    Public Const EventsId As String = "2f5cba42-56c1-4f5f-880b-cfc0defd9e2f"

    'A reference to the Hook passed in the OnCreate
    Private m_application As IApplication

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, so ArcMap can list this class among its
    ''' commands.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are escapes, so the GUID ends up wrapped in literal braces:
        ' 18d033c0-7b9f-45aa-91a5-6da91d27d943 gives
        ' HKEY_CLASSES_ROOT\CLSID\{18d033c0-7b9f-45aa-91a5-6da91d27d943}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Adds the CLSID key to the ArcMap commands component category, which is what makes the
        ' command appear in ArcMap.
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Builds the same key as the registration step, so the category entry that was added is
        ' the one removed.
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
        MyBase.New() 'm_category:Group name, m_caption:display name, m_toolTip:visible name 
        Try
            m_category = "ESRI.PRIREFEN.WSHPTools" 'localizable text
            m_caption = "Delete All" 'localizable text
            m_message = m_caption 'localizable text
            m_toolTip = m_caption ' localizable text
            m_name = Me.GetType().Name 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub
#Region "Module Overrides"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a Nothing hook, m_application stays Nothing and m_enabled keeps its base-class
        ' value.
        If hook IsNot Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim exMsg As String
        Dim cApLayers As ApLayers
        Dim msg As String = ""
        Try
            ' Passing the command's type name lets the framework check identify the caller; if the
            ' framework is not loaded, the click does nothing.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
                ' The command stops here unless IsDocumentSaved reports the document as saved.
                If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) = False Then Exit Sub
            Else
                Exit Sub
            End If
            ' Bit 2 of the debug level turns on this log line: level 3 logs it, level 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log((Me.GetType.ToString + " first time chking XMLFILE is loaded=" + CStr(ApConfig.XMLLoaded("ArcHydroTools.xml"))), False, -1L, True, "", Nothing)
            End If

            ' cApLayers is still Nothing here, and FindLayersR fills it ByRef. A return of 0
            ' continues, 1 exits silently, and any other code shows msg.
            Dim rtd As Integer = FindLayersR(cApLayers, msg)
            If rtd <> 0 Then
                If rtd = 1 Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(msg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub
                End If

            End If
            rtd = DeleteAllWk(ApConfigWork.apProgMgr, cApLayers, m_caption, exMsg)

            'Show message if there is exception message
            If exMsg <> "" Then
                ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(exMsg, m_caption, Nothing, 1) 'send only debug message(s)
            End If

        Catch ex As Exception
            ' Any exception not handled by the helpers ends the click with a plain message box.
            MsgBox(ex.Message, , m_caption)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns the code from ApConfig.FindApLayers, or 2 with a "FindLayers" prefixed message if an
    ''' exception occurs; OnClick branches on these codes.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        Dim rtd As Integer = 0
        Dim pApLayer As ApLayer
        Dim iUseCustForm As Integer = 0

        Try
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            ' The tag names registered here must match the ones DeleteAllWk looks up with
            ' GetApLayerByTagName.
            pApLayer = cApLayers.Create("GlobalWatershed", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = cApLayers.Create("GlobalWatershedPoint", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim sTitle As String = Me.m_caption
            Dim sConfigNode As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            ' The help path is the DllPath program parameter from the config node, then a
            ' backslash, then the WSHP help file name.
            Dim sHelpFile As String = ApConfigWork.pApProgMgr.GetProgramParam(sConfigNode, ApConfigWork.K_DllPath, "") & "\" & ApConfigWSHP.helpFileName
            Dim sToolName As String = Me.m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pForm As ApForm = Nothing
            ' iUseCustForm is 0 at this point, so no user selection form is passed to
            ' FindApLayers.
            If iUseCustForm = 0 Then
                pForm = Nothing
            Else
                'form to show the existing layers for user to select
                pForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If

            End If
            ' Both layers and the form layout values above are handed to the framework, which
            ' reports problems through sMsg.
            rtd = ApConfig.FindApLayers(cApLayers, sConfigNode, sMsg, _
                                                sTitle, sHelpFile, sToolName, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm, 1)
        Catch ex As Exception
            rtd = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return rtd

    End Function

    Private Function DeleteAllWk(ByVal pProgmgr As ApProgworkMgr, ByRef cApLayers As ApLayers, ByVal caption As String, Optional ByRef exMessage As String = "") As Long
        Dim rtd As Long
        Dim pWorkspace As IWorkspace
        Dim pFcWatershed As IFeatureClass, pFcWatershedPoint As IFeatureClass
        Dim bEditStarted As Boolean = False
        Try
            Call CType(New MouseCursorClass, IMouseCursor).SetCursor(2)
            ' Both lookups depend on FindLayersR having added layers under these exact tags; a
            ' missing tag or a non-feature layer throws into the catch below.
            pFcWatershed = CType(cApLayers.GetApLayerByTagName("GlobalWatershed").pLayer, IFeatureLayer).FeatureClass
            pFcWatershedPoint = CType(cApLayers.GetApLayerByTagName("GlobalWatershedPoint").pLayer, IFeatureLayer).FeatureClass
            Dim pDataset As IDataset = CType(pFcWatershed, IDataset)
            pWorkspace = pDataset.Workspace
            Dim pWorkspaceEdit As IWorkspaceEdit = CType(pWorkspace, IWorkspaceEdit)
            ' Because AndAlso short-circuits, the prompt appears only when Try2RegisterAsVersioned
            ' returns True. Deletion runs only on Yes, while No and Cancel just fall through to
            ' the refresh.
            If pProgmgr.pUtils.Try2RegisterAsVersioned(pDataset, True) AndAlso MsgBox("Do you want to delete all features in " & pFcWatershed.AliasName & " and " & pFcWatershedPoint.AliasName & " ?", MsgBoxStyle.YesNoCancel, caption) = MsgBoxResult.Yes Then
                ' Passing True turns on undo/redo for the session; bEditStarted tells the catch
                ' block that this method opened it.
                pWorkspaceEdit.StartEditing(True)
                bEditStarted = True
                pWorkspaceEdit.StartEditOperation()
                Dim pTable As ITable = CType(pFcWatershed, ITable)
                ' Rows are counted before deleting, so the message reports how many rows existed.
                ' A Nothing filter selects every row.
                Dim sMsg As String = CStr(pTable.RowCount(Nothing)) & " recs removed from " & pFcWatershed.AliasName
                pTable.DeleteSearchedRows(Nothing)
                pTable = CType(pFcWatershedPoint, ITable)
                sMsg = sMsg & vbCrLf & CStr(pTable.RowCount(Nothing)) & " recs removed from " & pFcWatershedPoint.AliasName
                pTable.DeleteSearchedRows(Nothing)
                MsgBox(sMsg, MsgBoxStyle.OkOnly, caption)
                ' The edit operation is closed before StopEditing(True) saves the session; if the
                ' save throws, the catch discards the edits.
                pWorkspaceEdit.StopEditOperation()
                pWorkspaceEdit.StopEditing(True)
            End If
            ' Runs on every path that does not throw, so the map redraws even when the user
            ' declined.
            ApConfig.pDoc.ActiveView.Refresh()
        Catch ex As Exception
            exMessage = ex.ToString
            Dim pWsEdit2 As IWorkspaceEdit2 = TryCast(pWorkspace, IWorkspaceEdit2)
            ' The edit operation is aborted first and then, on the next line, the session is
            ' stopped without saving. Both steps happen only if this method started the session.
            If bEditStarted AndAlso pWsEdit2 IsNot Nothing AndAlso pWsEdit2.IsInEditOperation Then pWsEdit2.AbortEditOperation()
            Dim pWsEdit As IWorkspaceEdit = TryCast(pWorkspace, IWorkspaceEdit)
            If bEditStarted AndAlso pWsEdit IsNot Nothing AndAlso pWsEdit.IsBeingEdited() Then pWsEdit.StopEditing(False)
        Finally
            ' The two feature classes and the workspace are released on every path, including when
            ' the user declined or an exception occurred.
            If pFcWatershed IsNot Nothing Then
                ReleaseComObject(pFcWatershed)
                pFcWatershed = Nothing
            End If
            If pFcWatershedPoint IsNot Nothing Then
                ReleaseComObject(pFcWatershedPoint)
                pFcWatershedPoint = Nothing
            End If
            If pWorkspace IsNot Nothing Then
                ReleaseComObject(pWorkspace)
                pWorkspace = Nothing
            End If
        End Try
        Return rtd
    End Function

End Class
