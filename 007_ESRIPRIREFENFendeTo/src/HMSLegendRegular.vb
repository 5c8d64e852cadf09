Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ComCategories
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' The Guid attribute and ClassId hold the same value and, with the interface and events IDs,
''' identify this command in COM registration, so they must be kept in step.
''' </summary>
<ComClass(HMSLegendRegular.ClassId, HMSLegendRegular.InterfaceId, HMSLegendRegular.EventsId)> _
Public Class HMSLegendRegular
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region " GUID "
    'COM Registration
    Public Const ClassId As String = "37865F54-9E9C-4C78-A7CF-7CEDB0633027"
    Public Const InterfaceId As String = "EF607D43-0CA9-4589-8F2B-89D69BA88287"
    Public Const EventsId As String = "B6E5A040-7362-4C10-AC82-6DC798CB0F39"
#End Region

#Region "Member Variables"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApUtilsGen
    Private m_progMgr As ApProgworkMgr
#End Region


#Region "Class Constructor"

#End Region

#Region "Overridden Class Methods"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook

        'Add Create code
        m_bitmap = Nothing
        ' m_caption is set before m_name because the name is built as category, underscore,
        ' caption.
        m_category = HMSConfig.ToolsCategory
        m_caption = "Regular Legend"

        m_message = "Regular Legend"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption

        'These are set for the help file name
        'And the help topic ID
        'used to call the legend help topic file.
        ApConfig.initConfig("BrinoDor.xml", False)
        ' helpFileName is read only after initConfig has loaded BrinoDor.xml.
        m_helpFile = ApConfig.helpFileName

        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "RegularLegend", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.HelpTopicIdST))
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

        ' The configured or fallback topic is always overwritten here, so this command's help
        ' anchor is "HMS_Legend", the same as the HMS Legend command's.
        m_helpTopic = "HMS Legend"
    End Sub

    Public Overrides Sub OnClick()
        '-------------------------------------------------------------
        'OnClick: Fired when the command is clicked
        '-------------------------------------------------------------
        Dim tickBefore As Long = System.DateTime.Now.Ticks
        Dim hmsNodeLayer, hmsLinkLayer As ApLayer
        Dim hmsNodeFLayer, hmsLinkFLayer As IFeatureLayer
        Dim cApLayers As ApLayers
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            'Change the MousePointer
            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)


            ' The shared manager is used first, and the ArcMap extension lookup happens only when
            ' it is Nothing. Without either, the click stops before any layer is touched.
            m_progMgr = ApConfigWork.apProgMgr
            If m_progMgr Is Nothing Then
                Dim uid As New ESRI.ArcGIS.esriSystem.UIDClass
                uid = New UIDClass
                uid.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                m_progMgr = m_app.FindExtensionByCLSID(uid)
            End If
            If m_progMgr Is Nothing Then
                ' This command reports through MsgBox, whereas the HMS Legend command uses
                ' ApConfig.ShowMsg.
                MsgBox("ApFramework.ApProgWorkMgr is not loaded.", vbOKOnly)
                Exit Sub
            End If

            cApLayers = New ApLayers
            ' FindLayers returns 0 on success, 1 when ApLayers has already shown its error, and 2
            ' on any other failure. Every nonzero value ends the click with no message from here. It also
            ' replaces cApLayers with the collection it fills.
            If FindLayers(cApLayers) <> 0 Then
                Exit Sub
            Else
                'Get the feature layers
                hmsNodeLayer = cApLayers.GetApLayerByTagName("HMSNode")
                ' These tag names must match the ones given in FindLayers.
                hmsLinkLayer = cApLayers.GetApLayerByTagName("HMSLink")
                hmsNodeFLayer = CType(hmsNodeLayer.pLayer, IFeatureLayer)
                hmsLinkFLayer = CType(hmsLinkLayer.pLayer, IFeatureLayer)
                ' False as the second argument selects the regular legend; the HMS Legend command
                ' passes True here.
                HMSConfig.toggleHMSLegend(cApLayers, False, True)
            End If

        Catch ex As Exception
            ' 20000 is reserved by using the error generated to pass the error message from ApLayers
            ' This will get suppressed at bottom, because ApLayers already gave the error
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(Me.GetType.ToString & ", " & ex.ToString)
            End If
        Finally
            ' Finally also runs after the early Exit Sub paths. The log entry uses the same text
            ' as the HMS Legend command and is written only when bit 1 of the debug level is set.
            If (ApConfig.ProgDebugLevel And 1) = 1 Then ApConfig.Write2Log("HMSLegend completed. ", True, tickBefore, True, "")
            cApLayers = Nothing
        End Try
    End Sub

    Private Function FindLayers(ByRef cApLayers As ApLayers) As Integer
        Dim cApLayer As ApLayer
        Dim dArgs As dCollection
        Dim vRtn As dCollection
        FindLayers = 0
        Try
            cApLayers = New ApLayers
            ' Both layers are created cache-only, with polyline geometry for links and point
            ' geometry for nodes.
            cApLayer = cApLayers.Create("HMSLink", True, ApLayer.ApLayerType.featureLayer, ApLayer.ApLayerCreation.layerCacheOnly, Nothing, esriGeometryType.esriGeometryPolyline)
            cApLayers.Add(cApLayer, cApLayer.TagName)
            cApLayer = cApLayers.Create("HMSNode", True, ApLayer.ApLayerType.featureLayer, ApLayer.ApLayerCreation.layerCacheOnly, Nothing, esriGeometryType.esriGeometryPoint)
            cApLayers.Add(cApLayer, cApLayer.TagName)
            dArgs = New dCollection
            dArgs.Add(Me.m_caption, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.FuncNameST))
            ' Because OnCreate fixes the topic to "HMS Legend", this anchor is always
            ' "...Version_10.1.htm#HMS_Legend".
            dArgs.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(Me.m_helpTopic), " ", "_"), m_progMgr.GetResString(ApConfigWork.ApKeyConstants.HelpUrlST))
            dArgs.Add(m_helpTopic, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.HelpTopicIdST))
            dArgs.Add(ApConfig.ProgDebugLevel, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.DebugLevelST))
            dArgs.Add(m_map.Name, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.MapNameST))
            dArgs.Add(HMSConfig.HMSConfigNodeName, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ConfigNameST))
            vRtn = m_progMgr.GetApLayersByCollection(cApLayers, dArgs)
            ' Slot 0 of the result holds the filled collection; when that is Nothing, slot 1 holds
            ' the ApError.
            cApLayers = CType(vRtn.GetValue(0), ApLayers)
            If cApLayers Is Nothing Then
                Dim cErr As ApError = CType(vRtn.GetValue(1), ApError)
                If Not cErr Is Nothing Then
                    If cErr.Message = CStr(20000) Then ' 20000 is reserved by using the error generated to pass the error message from ApLayers
                        FindLayers = 1
                    Else
                        Throw New ApplicationException(cErr.GetErrMsg)
                    End If
                Else
                    Throw New ApplicationException("")
                End If
            End If
        Catch ex As Exception
            ' Every exception in this block, including the two raised above, ends here as return
            ' value 2, after its text is shown, so the caller shows no further message for them.
            MsgBox(Me.GetType.ToString & ", " & ex.Message)
            FindLayers = 2
        End Try
    End Function

#End Region


#Region "Class Finalize"

#End Region

End Class
