' Provides an ArcMap command that makes sure the ArcHydroTools.xml configuration is loaded,
' requires the map document to be saved, and resolves a help topic. It then reads the
' CONTROLLAYERS layer list under the DataMgtConnectivity function node and passes it to
' ApConfig.FindApLayers as input layers. OnCreate must run before OnClick, because it stores the
' application hook that OnClick reads the document and focus map from.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework


<ComClass(DataManagement.ClassId, DataManagement.InterfaceId, DataManagement.EventsId)> _
Public Class DataManagement

    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "ad83c7bb-18ca-4071-9097-c8f3daf5c4ab"
    Public Const InterfaceId As String = "ec4e9626-406a-42d5-beea-3fd6cefe1fb3"
    Public Const EventsId As String = "241bb1c5-8849-47b5-8514-4ac990aa44d2"
#End Region

#Region "Class members"
    ''' <summary>
    ''' Set from the hook in OnCreate; each click reads the current document through it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_helpTopic As String
    Private progMgr As ApProgworkMgr
#End Region

#Region "Class construction"
    Public Sub New()


    End Sub
#End Region

#Region "Overridden class methods"

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim apXEml As System.Xml.XmlNode
        Dim controlLayers As ApLayers
        Dim tL As ApLayer
        Dim retStr As String
        Try


            ' Refreshed on every click, so the command acts on whichever document and focus map
            ' are current at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            ' Initialises the configuration only when that XML is not yet loaded, so later clicks
            ' reuse it.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_app, "ArcHydroTools.xml", True, "ApR", "")

            progMgr = ApConfigWork.apProgMgr
            If progMgr Is Nothing Then
                MsgBox("ESRI.PRIREFEN.ApFramework.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If
            ' The helper returns False for an unsaved document, using the given prompt, and the
            ' command then stops before any layer work.
            If Not progMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.m_toolTip) Then
                Exit Sub
            End If

            m_helpFile = ApConfigLANVANEX.helpFileName
            m_helpID = 204
            ' The help topic comes from the DataManagement function parameters; when the
            ' configuration yields an empty string, the next line falls back to the caption.
            m_helpTopic = progMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "DataManagement", progMgr.GetResString(ApConfigWork.ApKeyConstants.K_HelpTopic))
            m_helpTopic = IIf(m_helpTopic = "", Me.m_caption, m_helpTopic)


            ' preset the control layers
            apXEml = progMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "DataMgtConnectivity", "ApLayers[@TagName='CONTROLLAYERS']")
            ' When the configuration has no CONTROLLAYERS node, the click ends here without any
            ' message.
            If Not apXEml Is Nothing Then
                controlLayers = progMgr.GetApLayers(apXEml)
                ' Sets ForInput and AllowNull on every control layer before the lookup, so
                ' FindApLayers receives them with those flags.
                For Each tL In controlLayers.Values
                    tL.ForInput = True
                    tL.AllowNull = True
                Next
                ApConfig.FindApLayers(controlLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), retStr, m_caption, ApConfig.AppPath() & m_helpFile, m_helpTopic, 1, 0, 1, 5, 100, 110, 0.8, 1, Nothing, 1)
            End If
        Catch ex As Exception
            ' StrComp returns 0 only on a case-insensitive match, so an exception whose message
            ' equals the cancel code ends silently, and any other message is shown.
            If StrComp(ex.Message, ApConfigWork.ApErrorNumber.K_ERROR_CANCEL, vbTextCompare) Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        End Try


    End Sub

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Me.m_app = hook
        Me.m_caption = "Data Management Connectivity"
        Me.m_category = "AHConnectivity"  'localizable text
        Me.m_message = "Data Management Connectivity"
        Me.m_name = "DataManagement" 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
        Me.m_toolTip = "Data Management"
        Me.m_helpFile = ApConfigLANVANEX.helpFileName
        Me.m_helpTopic = ApConfigBasic.ConstructHelpTopic(Me.m_helpTopic)

    End Sub

#End Region
End Class
