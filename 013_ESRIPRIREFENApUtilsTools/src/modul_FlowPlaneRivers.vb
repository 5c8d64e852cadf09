' An ArcMap command, registered through COM, checks on click that the framework is loaded, that
' the ArcHydroTools config XML is loaded and that the document is saved, then walks the current
' map's layers. A private helper requests one existing map service layer through the framework's
' layer-selection dialog and shows its name. FPRiverMgr only declares data holders: river records
' with linked IDs, points and a line, plus junction nodes whose arcs carry point lists.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
''' <summary>
''' The attributes bind the class to the three GUID constants and a ProgID, so COM and ArcGIS can
''' create the command by name.
''' </summary>
<ComClass(ApMapServiceLayer2XML.ClassId, ApMapServiceLayer2XML.InterfaceId, ApMapServiceLayer2XML.EventsId), ProgId("ESRI.PRIREFEN.ApUtilsTools.ApMapServiceLayer2XML")> Public Class ApMapServiceLayer2XML
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The CLSID registry key is built from these GUIDs, so changing them registers the command
    ''' under a different key.
    ''' </summary>
    Public Const ClassId As String = "de98e636-3ace-4238-b3a7-16fe35a5cf83"
    Public Const InterfaceId As String = "56c9ea3e-bb08-4a89-b7cc-aa612e9ab91d"
    Public Const EventsId As String = "a630546f-b019-4054-b3cf-17ac93af1450"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces in the format string give literal braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid} for MxCommands to file the command under ArcMap's
        ' commands category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Uses the same key format as registration so that the same entry is removed.
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Set in OnCreate from the hook and passed to the framework checks in OnClick; it stays
    ''' Nothing when the hook is Nothing.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    Public Sub New()

        MyBase.New()
        Try

            ' The category comes from framework config, and the caption, message, tooltip and name
            ' all use the class name; errors are only traced, so construction does not fail.
            m_category = ApConfigGPT.CATName 'localizable text 
            m_caption = MyBase.GetType.Name 'localizable text 
            m_message = m_caption 'localizable text 
            m_toolTip = m_caption 'localizable text 
            m_name = MyBase.GetType.Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' With a Nothing hook, m_enabled keeps the base class value.
        If Not hook Is Nothing Then
            ' CType raises an exception if the hook is not an IApplication, before the ArcMap test
            ' runs.
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()

        ' The guards run in order: framework loaded, then config loaded only if it is missing,
        ' then document saved; a failed check exits without a message here.
        If Not ApConfig.ApFrameworkLoaded(Me.m_application, False, MyBase.GetType.ToString) Then Exit Sub
        If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
            ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
        End If
        If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(Me.m_application, "", m_caption, False) Then Exit Sub
        ' Bit 2 of the debug level turns this log on, so level 3 (binary 11) logs and level 1 does
        ' not.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1, True, "", Nothing)

        Dim sMsg As String = MyBase.GetType.Name & ".Click() is to be implemented."
        Dim AllLayers As ArrayList = ApConfig.getLayersInMap(ApConfigWork.apProgMgr.pMap, False, False)

        Dim sLayersString As String = String.Empty
        Dim sLayerTypeString As String = String.Empty
        For Each pLayer As ILayer In AllLayers
            ' Each pass overwrites sMsg, so after the loop it holds the latest layer's name and
            ' type UID.
            sMsg = pLayer.Name & ", uid=" & ApConfigGPT.GetLayerTypeUID(pLayer)
        Next pLayer

    End Sub

    ''' <summary>
    ''' Returns the framework's status, or 2 on an exception, with sMsg set to a tagged error text;
    ''' cApLayers is ByRef, so a collection created here reaches the caller.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApFramework.ApLayers, ByRef sMsg As String) As Integer
        Dim retValue As Integer = 0
        Dim pApLayer As ApFramework.ApLayer
        Dim iFind As Integer = 0
        Try
            If cApLayers Is Nothing Then cApLayers = New ApFramework.ApLayers

            ' Asks for an existing AGS map service layer tagged "MapServiceLayer"; the point and
            ' simple-feature arguments are passed as they stand.
            pApLayer = cApLayers.Create("MapServiceLayer", True, ApLayer.ApLayerType.AGSMapServiceLayer, ApLayer.ApLayerCreation.ApSelectExisting, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False)
            ' It is stored under its tag so that GetApLayerByTagName can find it again after the
            ' dialog.
            cApLayers.Add(pApLayer, pApLayer.TagName)
            Dim sCaption As String = "Select a Map Service Layer."
            Dim sHelpFile As String = ApConfigGPT.getExePath & ApConfig.helpFileName
            Dim sWindTitle As String = MyBase.m_caption
            Dim bAllowLayerSelection As ApConfig.eAllowLayerSelection = True
            Dim iLayerSelection As ApConfig.eLayerselection = ApConfig.eLayerselection.SingleLayerSelection
            ' Dialog layout: one column, a gap of 5, minimum input and label widths of 100 and 60,
            ' and a character-to-width factor of 0.8.
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pForm As ApForm
            pForm = Nothing
            Dim iVerifyWhenNull As Integer = 1

            retValue = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, sCaption, sHelpFile, sWindTitle, bAllowLayerSelection, iLayerSelection, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm, iVerifyWhenNull)
            ' It is read back by tag, so the layer chosen in the dialog is the one whose name is
            ' shown.
            pApLayer = cApLayers.GetApLayerByTagName("MapServiceLayer")

            MsgBox(pApLayer.pLayer.Name)
        Catch ex As Exception
            retValue = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return retValue
    End Function

End Class


Public Class FPRiverMgr
    Public Class FPRiver
        ''' <summary>
        ''' Upstream and downstream links are kept as integer ID lists.
        ''' </summary>
        Public UpStreamIDs As New System.Collections.Generic.List(Of Integer)
        Public DownStreamIDs As New System.Collections.Generic.List(Of Integer)
        Public FPPoints As New System.Collections.Generic.List(Of ESRI.ArcGIS.Geometry.IPoint)
        Public RiverLine As ESRI.ArcGIS.Geometry.IPolyline
        Public HydroID As Integer
        Public NextDownID As Integer
        Public IsDone As Boolean
        Public Order As Integer
        Public OID As Integer
        Public ZFrom As Double
        Public ZTo As Double
        Public HasObsPoint As Boolean

    End Class
    ''' <summary>
    ''' An arc records whether it starts at the from node, its OID and its own point list.
    ''' </summary>
    Public Structure JArc
        Public IsFromNode As Boolean
        Public OID As Integer
        Public lPoints As System.Collections.Generic.List(Of ESRI.ArcGIS.Geometry.IPoint)
    End Structure
    Public Structure JNode
        Public NodeID As Integer 'The OID of the River in which the arc has been created
        Public Levels As System.Collections.Generic.List(Of Double) 'A List of Flood Plane Levels in which it intersects
        Public JArcs As System.Collections.Generic.List(Of JArc)
    End Structure
End Class
