' Adds the ArcMap Data Management command for project setup. A click first requires a saved map
' document and a successful load of the GeoHMS configuration. It then reads the CONTROLLAYERS
' layers set for DataManagementProjectSetup, makes each one an optional input and passes them to
' HMSConfig.FindLayers. OnCreate prepares the captions and help file and loads the configuration a
' first time.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.System
Imports System.Xml

<ComClass(DataMgtProjectSetup.ClassId, DataMgtProjectSetup.InterfaceId, DataMgtProjectSetup.EventsId)> _
Public Class DataMgtProjectSetup
  Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
  Public Const ClassId As String = "21685231-621e-461c-9341-0bb6116117ca"
  Public Const InterfaceId As String = "c9986180-da71-4aa7-95af-d4bb70b420b4"
  Public Const EventsId As String = "2a1db155-aab2-4b7d-b5bc-1c255333afb2"

#End Region

  Private m_app As IApplication
  Private m_helpTopic As String


  Public Sub New()

  End Sub
  Public Overrides Sub OnCreate(ByVal hook As Object)

    ' The hook is stored as is; OnClick hands it to the saved-document check.
    m_app = CType(hook, IApplication)
    m_bitmap = Nothing
    m_category = HMSConfig.ToolsCategory
    m_caption = "Data Management"
    m_message = "Data Management Project Setup"
    m_name = m_category & "_" & m_caption
    m_toolTip = m_caption


    ' A failed load is not caught here; OnClick loads again and stops with a message on failure.
    ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")

    m_helpFile = ApConfig.helpFileName
    m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DataManagementProjectSetup", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.helpFileContents), "", "")
    ' An empty help entry is replaced by the message text.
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
      ' The configuration is reloaded on each click, and nothing is read from it unless the load
      ' succeeds.
      If ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") = False Then
        mes = "Could not load GeoHMS configuration. Please check the installation and try again!"
        MsgBox(mes, MsgBoxStyle.Information, m_caption)
        Exit Sub
      End If
      ' The function name DataManagementProjectSetup selects the entry, and without a
      ' CONTROLLAYERS node the click does nothing more.
      xnd = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "DataManagementProjectSetup", "ApLayers[@TagName='CONTROLLAYERS']", "", "")
      If Not xnd Is Nothing Then 'check layers in this node
        pColl = ApConfigWork.apProgMgr.GetApLayers(xnd, "TagName")
        For Each aLayer In pColl.Values
          ' Every layer becomes an input that may be left empty.
          aLayer.ForInput = True
          aLayer.AllowNull = True
        Next
        Call HMSConfig.FindLayers(pColl, m_caption, curLayer)
      End If

    Catch exc As Exception
      ' An exception carrying exactly the message 20000, without regard to case, is not shown; any
      ' other is shown with the caption as its title.
      If StrComp(exc.Message, CStr(20000), CompareMethod.Text) <> 0 Then
        MsgBox(exc.Message, MsgBoxStyle.Information, m_caption)
      End If
    Finally
    End Try
  End Sub
End Class
