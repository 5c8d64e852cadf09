' An ArcMap command that opens the impact analysis layer selection for whichever dataset the
' configuration marks as active. OnCreate keeps the ArcMap application, loads the
' ArcHydroTools.xml configuration and the help file name. OnClick needs that stored application,
' so OnCreate must run first. OnClick then reads the ActiveNode attribute and uses its value to
' build the XPath to that dataset's control layers. Those layers are passed to
' ApConfig.FindApLayers.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Xml
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApConfigDataTypes
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ApConfig

''' <summary>
''' The ComClass attribute exposes the command to COM with the three GUIDs below, so changing any of
''' them gives the command a new COM identity.
''' </summary>
<ComClass(DataManagement.ClassId, DataManagement.InterfaceId, DataManagement.EventsId)> _
Public Class DataManagement
	Inherits BaseCommand
    '
    ' Member variables
    '
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeView As ESRI.ArcGIS.Carto.IActiveView
    Private m_mouseCursor As IMouseCursor

    Private m_utilsGen As New ApUtilsGen
    Private m_helpTopic As String   '  Help topic name (blank if none)
    Private m_activenode As String

#Region "GUID"
    Public Const ClassId As String = "ea82b49c-ca5c-46c3-8a05-9c0c36a30d5a"
	Public Const InterfaceId As String = "45b50b72-c6a5-43ac-8c65-0d53307d6663"
    Public Const EventsId As String = "d0f2e316-115c-4ee8-87fa-60d547248a24"
#End Region

    '
    '  Class constructor
    '
	Public Sub New()
		MyBase.New()

        Try
            Me.m_caption = "Data Management"
            Me.m_category = "ImpactAnalysis"
            Me.m_message = "Data Management"
            Me.m_toolTip = "Data Management"
            Me.m_name = "DataManagementImpactAnalysisTools"

            m_helpTopic = "Data Management Impact Analysis Tools"
            Me.m_helpID = 220

        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

	End Sub

    Public Overrides Sub OnClick()
        Try
            Me.m_doc = CType(m_app.Document, IMxDocument)
            Me.m_map = m_doc.FocusMap
            m_activeView = CType(m_map, ESRI.ArcGIS.Carto.IActiveView)
            m_mouseCursor = New ESRI.ArcGIS.Framework.MouseCursorClass

            ' The command stops here when the document has not been saved; the tooltip text is
            ' passed along with the prompt.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app,
                "Please save the ArcMap document before continuing.", m_toolTip, False) Then
                Exit Sub
            End If

            m_helpFile = ApConfig.helpFileName
            Dim nodeName As String = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") &
            "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"
            Dim activeNode As XmlNode
            activeNode = apProgMgr.XMLMgr.GetNodeByName(nodeName, Nothing)
            ' The attribute value names the active dataset and is inserted as a TagName filter in
            ' the XPath below, so it must match an ApFunctionDataset TagName exactly.
            m_activenode = apProgMgr.XMLMgr.GetAttributeValue(activeNode, "ActiveNode", Nothing)

            Dim xpath As String = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") &
            "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='DataMgtImpactAnalysis']/ApLayers[@TagName='ControlLayers']"
            Dim baseNode As XmlNode = apProgMgr.XMLMgr.GetNodeByName(xpath, Nothing)
            ' When the active dataset has no ControlLayers node, the command returns without a
            ' message.
            If baseNode IsNot Nothing Then
                Dim pApLayers As ApLayers = apProgMgr.GetApLayers(baseNode, "TagName")
                For Each pApLayer As ApLayer In pApLayers.Values
                    ' Every configured control layer is flagged as an input that may be left empty
                    ' before it reaches FindApLayers.
                    pApLayer.ForInput = True
                    pApLayer.AllowNull = True
                Next
                ApConfig.FindApLayers(pApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), "", Me.m_caption, ApConfig.AppPath & Me.m_helpFile, m_helpTopic, 1, 0, 1, 5, 100, 110, 0.8, 1, Nothing, 1)
            Else
                Exit Sub
            End If

            Exit Sub
        Catch ex As Exception 
            ' StrComp returns nonzero when the strings differ, so every error is shown except one
            ' whose message equals "20000" under text comparison.
            If StrComp(ex.Message, 20000, CompareMethod.Text) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' Only an ArcMap hook is accepted; for any other hook m_app stays Nothing, and OnClick
            ' then fails on its first line and reports the error through its Catch.
            If (TypeOf (hook) Is IMxApplication) Then

                m_app = CType(hook, IApplication)
                Me.m_doc = CType(m_app.Document, IMxDocument)
                ApConfig.init(m_app, "ArcHydroTools.xml")
                m_helpFile = ApConfig.helpFileName

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg(("Data Management creation failure: " & ex.Message), MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub
End Class
