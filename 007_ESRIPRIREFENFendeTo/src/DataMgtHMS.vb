' Adds an ArcMap command that, once the map document is saved and the GeoHMS configuration loads,
' reads the CONTROLLAYERS layer list set for the DataManagementHMS function and passes it to
' HMSConfig.FindLayers. OnCreate sets the captions and help file and loads the configuration.
' OnClick loads it again and checks the result before reading from it. Each configured layer is
' made an optional input before the search.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.System
Imports System.Xml

<ComClass(DataMgtHMS.ClassId, DataMgtHMS.InterfaceId, DataMgtHMS.EventsId)> _
Public Class DataMgtHMS
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    Public Const ClassId As String = "F6835239-A984-477E-9578-D16CBD201D0E"
    Public Const InterfaceId As String = "06C4E411-003D-4B3D-9DA5-A3A31CCF9E6B"
    Public Const EventsId As String = "EF1E3674-37CD-4165-A484-5F432A617DB6"
#End Region


  Private m_app As IApplication
  Private m_helpTopic As String

  Public Sub New()

  End Sub
  Public Overrides Sub OnCreate(ByVal hook As Object)
    ' The hook is stored as it comes; OnClick passes it to the saved-document check.
    m_app = CType(hook, IApplication)
    m_bitmap = Nothing
    m_category = HMSConfig.ToolsCategory
    m_caption = "Data Management"
    m_message = "Data Management HMS"

    m_name = m_category & "_" & m_caption
    m_toolTip = m_caption


    ' The load result is not checked here; OnClick reloads the configuration and stops if that
    ' fails.
    ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")

    m_helpFile = ApConfig.helpFileName
    m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DataManagementHMS", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.helpFileContents), "", "")
    ' An empty help lookup falls back to the message text.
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
      xnd = ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "DataManagementHMS", "ApLayers[@TagName='CONTROLLAYERS']", "", "")
      If Not xnd Is Nothing Then 'check layers in this node
        ' The layers are gathered into a collection keyed by their TagName attribute.
        pColl = ApConfigWork.apProgMgr.GetApLayers(xnd, "TagName")
        For Each aLayer In pColl.Values
          ' Each layer is marked as an input that may be left empty before the search.
          aLayer.ForInput = True
          aLayer.AllowNull = True
        Next
        ' The collection and the caption are the only inputs FindLayers gets from this command.
        Call HMSConfig.FindLayers(pColl, m_caption, curLayer)
      End If
    Catch exc As Exception
      ' An exception whose message is exactly the text 20000, ignoring case, is dropped without a
      ' message box; any other message is shown.
      If StrComp(exc.Message, CStr(20000), CompareMethod.Text) <> 0 Then
        MsgBox(exc.Message, MsgBoxStyle.Information, m_caption)
      End If
    Finally
    End Try
  End Sub
End Class
