' Adds the ArcMap Data Management command for terrain preprocessing. After a saved-document check
' and a checked configuration load, it reads the CONTROLLAYERS layers for DataManagementMainView.
' Their tag names are used first to copy their configuration entries from the hydro node into the
' GeoHMS node for the current map. Only after that are the layers made optional inputs and passed
' to HMSConfig.FindLayers. OnCreate sets captions and help and loads the configuration a first
' time.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices

Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.System
Imports System.Xml

<ComClass(DataMgtTerrainPreprocessing.ClassId, DataMgtTerrainPreprocessing.InterfaceId, DataMgtTerrainPreprocessing.EventsId)> _
Public Class DataMgtTerrainPreprocessing
  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
  Public Const ClassId As String = "cba59984-fc6a-4140-94ca-fa1c803f3c69"
  Public Const InterfaceId As String = "0b20b61c-a379-4837-9ade-ca70d68a83c5"
  Public Const EventsId As String = "85a6c963-6f40-4ab7-947f-062417165bd5"

#End Region

  Private m_app As IApplication
  Private m_helpTopic As String


  Public Sub New()

  End Sub
  Public Overrides Sub OnCreate(ByVal hook As Object)

    ' The hook is stored without a type test; OnClick uses it for the saved-document check.
    m_app = CType(hook, IApplication)
    m_bitmap = Nothing
    m_category = HMSConfig.ToolsCategory
    m_caption = "Data Management"
    m_message = "Data Management Terrain Preprocessing"
    m_name = m_category & "_" & m_caption
    m_toolTip = m_caption


    ' Its result is ignored here; OnClick reloads and stops on failure.
    ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")

    m_helpFile = ApConfig.helpFileName
    ' The same function name, DataManagementMainView, is used here for help and in OnClick for the
    ' layer list.
    m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DataManagementMainView", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.helpFileContents), "", "")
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
      xnd = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "DataManagementMainView", "ApLayers[@TagName='CONTROLLAYERS']", "", "")
      If Not xnd Is Nothing Then 'check layers in this node
        pColl = ApConfigWork.apProgMgr.GetApLayers(xnd, "TagName")
        ' Tag names are gathered because the copy below works on names rather than on layer
        ' objects.
        Dim layersList As List(Of String) = New List(Of String)
        For Each aLayer In pColl.Values
          layersList.Add(aLayer.TagName)
        Next
        ' copy terrain preprocessing nodes
        Dim pMap As IMap = ApConfigWork.pApProgMgr.pMap
        ' Copies the entries for those tags from the hydro configuration node to the fixed GeoHMS
        ' node under the current map's name, and does so before the search below runs.
        HMSConfig.CopyApLayerConfigNodes(layersList, pMap.Name, HMSConfig.C_HydroConfigNodeName, HMSConfig.HMSConfigNodeName, False)
        For Each aLayer In pColl.Values
          ' Each layer is marked as an input that may be left empty.
          aLayer.ForInput = True
          aLayer.AllowNull = True
        Next
        ' The search gets the collection and the caption once the copy has finished.
        Call HMSConfig.FindLayers(pColl, m_caption, curLayer)
      End If

    Catch exc As Exception
      ' An exception whose message is exactly 20000, ignoring case, is dropped silently; any other
      ' message is shown.
      If StrComp(exc.Message, CStr(20000), CompareMethod.Text) <> 0 Then
        MsgBox(exc.Message, MsgBoxStyle.Information, m_caption)
      End If
    Finally
    End Try
  End Sub
End Class
