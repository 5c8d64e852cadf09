' A toolbar command that, when clicked, makes sure the ArcHydroTools.xml configuration is loaded,
' looks up the HEPDataEntry function's ApLayers node, and opens frmHydraulicElementID modally on
' the layers read from that node. The form is kept in the shared ApConfigLANVANEX.FRM_HEID field.
' OnCreate must have received an ArcMap hook first, because OnClick passes m_app on to
' ApConfig.init.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Xml
Imports ESRI.ArcGIS.ADF.BaseClasses

''' <summary>
''' The Connectivity menu's "Assign SubElementID" command: opens frmHydraulicElementID on the HEP layer and the
''' sub element tables of the HEPDataEntry configuration.
''' </summary>
<ComClass(HydraulicElementID.ClassId, HydraulicElementID.InterfaceId, HydraulicElementID.EventsId)> _
Public Class HydraulicElementID
    Inherits BaseCommand

#Region "Class Constants"
    ''' <summary>
    ''' COM registration identifiers for the class, its interface and its events, which the ComClass
    ''' attribute on the class uses.
    ''' </summary>
    Public Const ClassId As String = "1a740771-8d81-4377-a8c7-801ca765c41a"
    Public Const InterfaceId As String = "b05fd5dc-b09b-4bc3-a263-c17f9c07c047"
    Public Const EventsId As String = "84b06c0a-a075-47b8-a1ff-470defbe8200"
#End Region

    Private m_app As IApplication

    Public Sub New()
        m_caption = "Assign SubElementID"
        m_category = "AHConnectivity"
        m_message = "Assign SubElementID"
        m_toolTip = "Assign SubElementID"
        m_name = "HydraulicElementID"
    End Sub

    ''' <summary>
    ''' The hook is kept only when it is an ArcMap application; for any other host m_app stays
    ''' Nothing and no help file is set.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If TypeOf hook Is IMxApplication Then
            m_app = hook
            m_helpFile = ApConfigLANVANEX.helpFileName
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The configuration is loaded only on the first click; later clicks find it loaded and
            ' skip init.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_app, "ArcHydroTools.xml", True, "ApR", "")
            Dim apLayersNode As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']", "", "")
            ' Without this node there are no layers to show, so the command stops with a message
            ' instead of opening an empty form.
            If apLayersNode Is Nothing Then
                MsgBox("HEPDataEntry/ApLayers Node not defined!", MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            ApConfigLANVANEX.FRM_HEID = New frmHydraulicElementID(ApConfigWork.apProgMgr.GetApLayers(apLayersNode, "TagName"))
            ApConfigLANVANEX.FRM_HEID.ShowDialog()
        Catch ex As Exception
            ApConfigBasic.ShowMsg("HydraulicElementID activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub
End Class
