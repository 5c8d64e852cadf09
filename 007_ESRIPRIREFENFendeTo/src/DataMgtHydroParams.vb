' Adds the ArcMap Data Management command for hydrologic parameters. After checking that the map
' document is saved and that the GeoHMS configuration loads, it reads the CONTROLLAYERS layer list
' for its function from that configuration. It marks every layer as an optional input and hands
' the collection to HMSConfig.FindLayers. OnCreate sets the captions and help file and does a
' first load of the same configuration.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.System
Imports System.Xml

<ComClass(DataMgtHydroParams.ClassId, DataMgtHydroParams.InterfaceId, DataMgtHydroParams.EventsId)> _
Public Class DataMgtHydroParams
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    Public Const ClassId As String = "CBC26DB3-E2BA-403D-BFA0-CD185F4424FA"
    Public Const InterfaceId As String = "05946154-1C75-4866-A6C9-CF56B591492F"
    Public Const EventsId As String = "19E05B2B-C5A5-41CF-838F-0A27B61E953C"

#End Region

  Private m_app As IApplication
  Private m_helpTopic As String

  Public Sub New()

  End Sub
  Public Overrides Sub OnCreate(ByVal hook As Object)


    ' The hook is kept without a type test; OnClick uses it for the saved-document check.
    m_app = CType(hook, IApplication)
    m_bitmap = Nothing
    m_category = HMSConfig.ToolsCategory
    m_caption = "Data Management"
    m_message = "Data Management Hydrologic Parameters"
    m_name = m_category & "_" & m_caption
    m_toolTip = m_caption

    ' Its result is ignored here, because OnClick reloads the configuration and checks the result
    ' before any lookup.
    ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")

    m_helpFile = ApConfig.helpFileName
    m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DataManagementHydroParams", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.helpFileContents), "", "")
    ' When the configured help entry is empty, the message text is used instead.
    m_helpTopic = IIf(m_helpTopic = "", m_message, m_helpTopic)
    m_helpTopic = "Data Management"
  End Sub

  Public Overrides Sub OnClick()
    Dim aLayer As ApLayer, mes As String
    Dim pColl As ApLayers
    Dim xnd As XmlNode, curLayer As String
    Try
      mes = ""
      If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) = False Then
        mes = "Please add data with appropriate projection to the map, save and try again!"
        MsgBox(mes, MsgBoxStyle.Information, m_caption)
        Exit Sub
      End If
      If ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") = False Then
        mes = "Could not load GeoHMS configuration. Please check the installation and try again!"
        MsgBox(mes, MsgBoxStyle.Information, m_caption)
        Exit Sub
      End If
      ' This function name must match the entry in BrinoDor.xml; when no CONTROLLAYERS node is
      ' found, nothing more happens.
      xnd = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "DataManagementHydroParameters", "ApLayers[@TagName='CONTROLLAYERS']", "", "")
      If Not xnd Is Nothing Then 'check layers in this node
        ' The collection is keyed by each layer's TagName attribute.
        pColl = ApConfigWork.apProgMgr.GetApLayers(xnd, "TagName")
        For Each aLayer In pColl.Values
          ' Marks each layer as an input that is allowed to stay empty before the search runs.
          aLayer.ForInput = True
          aLayer.AllowNull = True
        Next
        ' Only the collection and the caption are passed on to FindLayers.
        Call HMSConfig.FindLayers(pColl, m_caption, curLayer)
      End If

    Catch exc As Exception
      ' An exception whose message is exactly 20000, compared without case, ends the click
      ' silently; any other message is shown in a box.
      If StrComp(exc.Message, CStr(20000), CompareMethod.Text) <> 0 Then
        MsgBox(exc.Message, MsgBoxStyle.Information, m_caption)
      End If
    Finally

    End Try
  End Sub


End Class
