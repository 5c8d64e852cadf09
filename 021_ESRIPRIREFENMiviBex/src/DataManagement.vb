' Provides an ArcMap command that opens the framework's layer selection for the "ControlLayers"
' group configured in the MiviBex section of ArcHydroTools.xml. OnCreate keeps the application and
' document when the hook is an ArcMap application, and OnClick reloads the document, map and view
' before it does anything else. The click continues only after the document has been saved; it
' then loads the configured layer list, flags the layers and passes them to ApConfig.FindApLayers.
' No bitmap is set, so the command has none unless its base class supplies one.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

<Guid("16b121bd-5747-4f35-a402-83a88b385453")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class DataManagement
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "16b121bd-5747-4f35-a402-83a88b385453"
    Public Const InterfaceId As String = "4d1853b4-cf34-444b-a711-d96f13d48fe8"
    Public Const EventsId As String = "f713b078-ea43-4f18-bda7-6e381468a074"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeView As ESRI.ArcGIS.Carto.IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_helpTopic As String


    Public Sub New()
        Try
            m_caption = "Data Management"
            m_category = "MiviBex"
            m_message = "Data Management"
            m_toolTip = "Data Management"
            m_name = "DataManagementMiviBex"
            m_helpTopic = "Data Management IXDEZO Aggregator"
            m_helpID = 220
        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, ESRI.ArcGIS.Carto.IActiveView)
            m_mouseCursor = New MouseCursor
            'let's check if the project has been saved before
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub

            ' The help file is set again on each click because FindApLayers receives the path
            ' built from it.
            m_helpFile = ApConfig.helpFileName

            'set the control layers
            Dim froot As Xml.XmlNode
            ' Reads the ControlLayers entry from the MiviBex section of ArcHydroTools.xml.
            ' When the entry is missing, the click does nothing.
            froot = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "MiviBex", "ApLayers[@TagName='ControlLayers']", "", "")
            Dim aplayers As ApLayers
            Dim ws As String
            If Not froot Is Nothing Then
                ' Layers are keyed by their TagName attribute taken from the XML node.
                aplayers = ApConfigWork.apProgMgr.GetApLayers(froot, "TagName")
                ' Every configured layer is flagged ForInput and AllowNull before FindApLayers
                ' receives them.
                For Each apLayer As ApLayer In aplayers.Values
                    apLayer.ForInput = True
                    apLayer.AllowNull = True
                Next

                ApConfig.FindApLayers(aplayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), ws, _
                           m_caption, ApConfig.AppPath + m_helpFile, m_helpTopic, _
                           1, 0, 1, 5, 100, 110, 0.8, 1, Nothing, 1)
            End If

        Catch ex As Exception
            ' A message equal to "20000", the value ClearDisplay treats as a cancelled operation,
            ' is compared without regard to case and suppressed; any other error is shown.
            If StrComp(ex.Message, 20000, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap hook fills m_app; with another hook OnClick fails on m_app.Document
            ' and ends in its Catch.
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_helpFile = ApConfig.helpFileName
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("Data Management creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

End Class
