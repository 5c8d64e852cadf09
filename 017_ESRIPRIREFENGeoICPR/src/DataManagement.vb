' Provides an ArcMap command that reads the layer list tagged CONTROLLAYERS from the
' DataMgtConnectivity section of the ArcHydroTools.xml configuration and passes it to
' ApConfig.FindApLayers. OnCreate must run before OnClick, because it stores the hosting
' application and loads that configuration if it is not yet loaded, and OnClick relies on both.
' OnClick stops early, without an error, if the shared progress manager is missing, the document
' has not been saved, or the configuration node is absent.
Option Explicit On

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Xml
#Region "Tool: Data Management Connectivity"
''' <summary>
''' Summary description for DataManagement.
''' </summary>
<ComClass(DataManagement.ClassId, DataManagement.InterfaceId, DataManagement.EventsId)> _
Public Class DataManagement
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These identifiers register the class through the ComClass attribute, so they must stay
    ''' unchanged for the command to keep its COM identity.
    ''' </summary>
    Public Const ClassId As String = "c05a420a-b1be-47a5-a610-5b530705fb3f"
    Public Const InterfaceId As String = "0e812383-ddaa-4382-90f6-49bf6f55ba9d"
    Public Const EventsId As String = "2c9c41f9-20f9-4026-9af3-44e81e362f3d"
#End Region

#Region "New Tool Procedures"
    ''' <summary>
    ''' Set from the hook in OnCreate; OnClick reads the current document through it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private apConfigGeoICPR As ApConfigGeoICPR
    Private m_helpTopic As String

    Private progMgr As ApProgworkMgr

    Public Sub New()
        MyBase.New()

    End Sub
    Public Overrides Sub OnClick()

        Dim nodNode As XmlNode
        Dim pAL As ApLayers
        Try
            ' Cast to MxDocument
            m_doc = m_app.Document

            'Get Focus Map
            m_map = m_doc.FocusMap

            m_activeview = m_map
            progMgr = ApConfigWork.apProgMgr
            If progMgr Is Nothing Then
                MsgBox("ESRI.PRIREFEN.ApFramework.ApProgWorkMgr is not loaded.")
                Exit Sub
            Else
                ' A False result means the user was prompted with the tooltip as title and the
                ' document is still unsaved, so the command does nothing.
                If Not (progMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip, False)) Then
                    Exit Sub
                End If
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = progMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "DataManagement", 102, "", "")
                ' When the configuration gives no help topic, the caption is used as the topic
                ' instead.
                m_helpTopic = IIf(m_helpTopic = "", Me.m_caption, m_helpTopic)

                'only select layers allow Null
                nodNode = progMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "DataMgtConnectivity", "ApLayers[@TagName='CONTROLLAYERS']", "", "")
                If nodNode Is Nothing Then
                    Exit Sub
                End If
                pAL = progMgr.GetApLayers(nodNode, "TagName")
                ' Every layer in the list is marked as an input that may be left unset, so the
                ' layer dialog accepts an empty choice for any of them.
                For Each ap As ApLayer In pAL.Values
                    ap.ForInput = True
                    ap.AllowNull = True
                Next
                ApConfig.FindApLayers(pAL, ApConfig.ConfigNodeName("ArcHydroTools.xml"), "", m_caption, ApConfig.AppPath() & m_helpFile, m_helpTopic, 1, 0, 1, 5, 100, 110, 0.8, 1, Nothing, 1)

            End If
        Catch ex As Exception
            ' StrComp compares the message with the text "20000" case-insensitively; an exception
            ' with exactly that message is swallowed, and any other is shown to the user.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, vbOKOnly + vbInformation, m_caption)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = CType(hook, IApplication)
        ' The configuration is loaded only once, and later clicks reuse it.
        If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_app, "ArcHydroTools.xml", True, "ApR", "")

        m_caption = "Data Management Connectivity"
        m_category = "GeoICPR"
        m_message = "Data Management Connectivity"
        m_name = "DataManagement"       'unique name for the button
        m_toolTip = "Data Management"

    End Sub
#End Region
End Class
#End Region
