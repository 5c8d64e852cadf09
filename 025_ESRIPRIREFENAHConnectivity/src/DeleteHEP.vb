' Provides an ArcMap command that drives a floating dockable window for deleting HEPs. Under
' ArcMap, OnCreate finds the window by its UID and hides it, and each click refreshes the focus
' map and runs DeleteHEPWp. That routine finds the HEP layer whose description matches the
' FRM_HEPLAYERSLIST combo box text and gathers it with every layer its fields reference. It asks
' the framework to resolve them against the map. On success, it initialises the window's form
' once, fills its grids, and shows the window unless the grid load returned a message.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
<ComClass(DeleteHEP.ClassId, DeleteHEP.InterfaceId, DeleteHEP.EventsId)> _
Public Class DeleteHEP
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "f92ff1f4-327c-4fa7-8611-dbc9f5f7b6d5"
    Public Const InterfaceId As String = "cdbbbb56-4280-46a8-a0b1-d44b1163752e"
    Public Const EventsId As String = "27a618da-70da-4ed4-9fb3-839b781d9571"
#End Region

#Region "Class members"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_utilsGen As ApUtilsGen
    Private m_helpTopic As String

    Private m_pDockWinMgr As IDockableWindowManager
    Private m_pDockWin As IDockableWindow
    ''' <summary>
    ''' Taken from the dockable window's UserData on the first successful run and reused on later
    ''' clicks.
    ''' </summary>
    Private m_frmDeleteHEP As frmDeleteHEPs

#End Region

#Region "Class construction"
    Public Sub New()
        m_utilsGen = New ApUtilsGen
        Try
            Me.m_caption = "Delete HEPs"
            Me.m_category = "AHConnectivity"
            Me.m_message = "Delete HEPs"
            Me.m_toolTip = "Delete HEPs"
            Me.m_name = "DeleteHEPs"
            ' Starts as the caption; OnCreate then passes it through ConstructHelpTopic.
            m_helpTopic = m_caption
            Me.m_helpID = 284
        Catch ex As Exception
            MsgBox("DeleteHEP construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
#End Region
#Region "Overriden ESRI Class Methods"
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Under any other host nothing is set and m_app stays Nothing, so a later OnClick
            ' fails on m_app.Document and is reported by its Catch.
            If TypeOf hook Is IMxApplication Then 'DO NOT enable the tool if App is ArcCatalog
                m_pDockWinMgr = hook
                Dim DocumentFilterUID As New UID
                DocumentFilterUID.Value = "{24bb5409-a96a-4e94-98d8-5b30832a2f4e}"
                m_pDockWin = m_pDockWinMgr.GetDockableWindow(DocumentFilterUID)
                m_app = hook
                m_doc = m_app.Document

                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
                ' The window starts floating and hidden; DeleteHEPWp shows it only after the input
                ' layers resolve.
                m_pDockWin.Dock(esriDockFlags.esriDockFloat)
                m_pDockWin.Show(False)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("DeleteHEP creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub



    Public Overrides Sub OnClick()
        Try

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeView = m_map
            m_mouseCursor = New MouseCursorClass
            DeleteHEPWp()
        Catch ex As Exception
            ApConfigBasic.ShowMsg("DeleteHEP activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try


    End Sub


    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled, whatever the host or state.
            Return True

        End Get
    End Property
#End Region

#Region "Class functions"
    ''' <summary>
    ''' A nonzero silent value suppresses the message from the grid load; OnClick uses the default
    ''' 0.
    ''' </summary>
    Private Sub DeleteHEPWp(Optional ByVal silent As Integer = 0)
        Dim inputLayers As ApLayers
        Dim apLayersTemp As ApLayers
        Dim asGrpParam As dCollection
        Dim asGrpParamReturn As dCollection
        Dim layerError As ApError
        Dim msg As String
        Dim layerName As String
        Dim invalidFields As Integer
        Dim retStr As String
        Dim apXNode As XmlNode
        Dim hepLayer As ApLayer
        Dim fLayer As ApLayer
        Dim fld As ApField


        Try
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            inputLayers = New ApLayers
            ' The combo box text must equal the Desc of an ApLayer under HEPDelete/ApLayers, or
            ' the routine stops at the Nothing check below.
            layerName = ApConfigLANVANEX.FRM_HEPLAYERSLIST.cboHEPLayers.Text
            apXNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDelete", "ApLayers[@TagName='ApLayers']")
            If apXNode Is Nothing Then
                msg = "HEPDelete/ApLayers Node not defined!"
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            hepLayer = ApConfigWork.apProgMgr.GetApLayers(apXNode).GetApLayerByDesc(layerName)
            If hepLayer Is Nothing Then
                msg = "HEPDelete/ApLayers/ApLayer associated to Desc " & layerName & " is not defined in the configuration XML."
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            hepLayer.ForInput = True
            inputLayers.Add(hepLayer, hepLayer.TagName)

            ' Layers referenced by the HEP layer's fields are also required inputs. For example, a
            ' HEP layer with one field that references one layer gives inputLayers two entries,
            ' each keyed by TagName.
            For Each fld In hepLayer.Fields.Values
                If Not fld.ApLayers Is Nothing Then
                    For Each fLayer In fld.ApLayers.Values
                        fLayer.ForInput = True
                        inputLayers.Add(fLayer, fLayer.TagName)
                    Next
                End If

            Next

            ' Passes title, help file path, help topic, verify flag 0, map name and config node
            ' name as a keyed collection to the framework.
            asGrpParam = New dCollection
            asGrpParam.Add(m_caption, ApConfigWork.K_Title)
            asGrpParam.Add(ApConfig.AppPath() & ApConfigLANVANEX.helpFileName, ApConfigWork.K_HelpFileName)
            asGrpParam.Add(m_helpTopic, ApConfigWork.K_HelpTopic)
            asGrpParam.Add(0, ApConfigWork.K_Verify)
            asGrpParam.Add(m_map.Name, ApConfigWork.K_MapName)
            asGrpParam.Add(ApConfig.ConfigNodeName(""), ApConfigWork.K_ConfigNodeName)

            ' The returned collection holds the resolved layers at index 0 and, when they are
            ' missing, an ApError at index 1.
            asGrpParamReturn = ApConfigWork.apProgMgr.GetApLayersByCollection(inputLayers, asGrpParam)
            apLayersTemp = asGrpParamReturn.GetValue(0)

            If apLayersTemp Is Nothing Then
                layerError = CType(asGrpParamReturn.GetValue(1), ApError)
                If Not layerError Is Nothing Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    ' A cancellation ends without a message; any other error is shown with the
                    ' error text before the generic message.
                    If layerError.Message <> CStr(ApConfigWork.ApErrorNumber.K_ERROR_CANCEL) Then
                        msg = layerError.ToString + " " + msg
                        ApConfigG.ShowMessage(msg)
                    End If
                End If
                Exit Sub
            Else
                ' An empty resolved set is treated as a failure, just like a missing one.
                If apLayersTemp.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    ApConfigG.ShowMessage(msg)
                    Exit Sub
                End If
            End If

            ' The form is set up only once and is bound to the dockable window through init; later
            ' clicks reuse it.
            If m_frmDeleteHEP Is Nothing Then
                m_frmDeleteHEP = New frmDeleteHEPs
                m_frmDeleteHEP = m_pDockWin.UserData
                m_frmDeleteHEP.init(ApConfigWork.pApProgMgr, m_pDockWin)
            End If
            If m_frmDeleteHEP.Visible = False Then m_frmDeleteHEP.Show()


            ' retStr is checked after the call: when silent is 0, a non-empty value hides the
            ' window and is shown as a message instead of the grids.
            m_frmDeleteHEP.LoadDataGrids(inputLayers, apLayersTemp, invalidFields, retStr)
            If silent = 0 Then
                If Not retStr = "" Then
                    m_pDockWin.Show(False)
                    MsgBox(retStr, MsgBoxStyle.Information, m_caption)
                    Exit Sub
                End If
            End If
            ' Docking and showing happen only while the window is hidden, so a click with the
            ' window already open just reloads its grids.
            If Not m_pDockWin.IsVisible Then
                m_pDockWin.Dock(esriDockFlags.esriDockFloat)
                m_pDockWin.Show(True)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "DeleteHEP")
        End Try
    End Sub
#End Region

End Class
