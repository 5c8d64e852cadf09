Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

<ComClass(CmdStreamSegmentLinePro.ClassId, CmdStreamSegmentLinePro.InterfaceId, CmdStreamSegmentLinePro.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdStreamSegmentLinePro")> _
Public Class CmdStreamSegmentLinePro
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class and its COM interfaces.
    Public Const ClassId As String = "c9d2c8c6-e000-4282-819c-0e30b79d5a42"
    Public Const InterfaceId As String = "bdf5c7fe-81fa-40d5-9a40-7d2d2d77eba5"
    Public Const EventsId As String = "d047f724-6fda-426e-ad7f-2a071124d690"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by COM registration so the class is entered in ArcMap's command category as well as
    ''' registered as a COM class.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so a GUID g yields the
        ' key HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Host application received in OnCreate; it stays Nothing until the framework calls OnCreate
    ''' with a non-null hook.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Drainage Line Processing"
            m_message = "Determine streams based on a stream link grid"
            m_toolTip = "Drainage Line Processing"
            ' Taken from the runtime type, so the command name always equals the class name.
            m_name = Me.GetType.Name
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing hook leaves both m_application and m_enabled untouched.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not Map
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            If m_enabled Then
                ' The XMLLoaded guard means the shared configuration is read once, whichever Arc
                ' Hydro command is created first.
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()
        ' The check is repeated so the configuration settings shown below are available even if
        ' nothing was loaded at creation.
        If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
        ' Tests bit 2 of the debug level: a level of 6 (binary 110) logs, but a level of 4 does
        ' not.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

        Dim stemp As String = ""
        stemp = Me.GetType.Name & ".Click() is to be implemented."
        ' Only a Yes answer builds and shows the details; No ends the click with no further
        ' action.
        If MsgBox(stemp & vbNewLine & "More info?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            stemp = "ApFramework.AppPath=" & ApConfig.AppPath()
            stemp = stemp & vbNewLine & "ExePath=" & ApConfig.getExePath
            ' Each value is placed on its own line with vbNewLine, so the settings list follows
            ' the two path lines.
            stemp = stemp & vbNewLine & "Configuration=" & ApConfigWork.apProgMgr.ListConfigSettings()
            ApConfigWork.apProgMgr.pUtils.ShowMsgBox(stemp, "", Nothing, 1)
        End If
    End Sub
    'This function replaces the existing FindLayers function and will enable the User to add the layers in the TOC
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        ' Return codes for FindLayersR follow the comments below, and the result comes straight
        ' from FindApLayers unless an exception occurs.
        Dim iMmilisec = System.DateTime.Now.Ticks
        'Initialize the FindLayers Methods with ApLayers objClass that was declared externally	
        'Return Values: 0 = No errors ; 1 = do not show anything ; 2 = Give error
        '0 = it finds every layer it just needs to know its available.
        '1 = by selecting only limited layers it can add them to the map
        '2 = can create necessary layer.

        Dim pApLayer As ApLayer
        ' Held at 0, this value decides both that Subbasin is added below and that no custom form
        ' is built.
        Dim iUseCustForm As Integer = 0

        Try
            'Continue with the main body of the function
            Dim pApProgM As ApProgressMgr = ApConfigWork.apProgMgr
            ' Because the parameter is ByRef, a collection created here replaces a Nothing
            ' argument for the caller too.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            'now set the layers
            Dim apFld As ApField

            'required layers
            pApLayer = cApLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.Lyr, ApLayer.ApLayerCreation.CanNotCreate,
                                       Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            ' Each layer is keyed by its TagName, so the same tag cannot be added to the
            ' collection twice.
            cApLayers.Add(pApLayer, pApLayer.TagName)
            ' Unlike ProjectPoint, this point layer is created with the Centroid layer type.
            pApLayer = cApLayers.Create("Centroid", True, ApLayer.ApLayerType.Centroid, ApLayer.ApLayerCreation.CanNotCreate,
                                       Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = cApLayers.Create("River", True, ApLayer.ApLayerType.Lyr, ApLayer.ApLayerCreation.CanNotCreate,
                                       Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)

            ' The field list belongs to the River layer, so the two fields below are checked as
            ' part of that layer.
            Dim apFlds As ApFields = pApLayer.Fields

            ' ISHEAD and ISDONE are both small-integer fields declared with
            ' ApFieldMustExist.CanNot.
            apFld = apFlds.Create("ISHEAD", ApField.ApFieldMustExist.CanNot, esriFieldType.esriFieldTypeSmallInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("ISDONE", ApField.ApFieldMustExist.CanNot, esriFieldType.esriFieldTypeSmallInteger)
            apFlds.Add(apFld, apFld.TagName)

            ' River is added only after its fields are attached, so the collection receives the
            ' layer together with its field list.
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' The terrain input uses the Terrain layer type, and AllowNull is set to False for it.
            pApLayer = cApLayers.Create("TerrainLayer", True, ApLayer.ApLayerType.Terrain)
            pApLayer.AllowNull = False
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' With iUseCustForm fixed at 0, this branch always runs, so Subbasin is always part of
            ' the lookup.
            If iUseCustForm = 0 Then
                pApLayer = cApLayers.Create("Subbasin", True, ApLayer.ApLayerType.Lyr, ApLayer.ApLayerCreation.CanNotCreate, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
                cApLayers.Add(pApLayer, pApLayer.TagName)
            End If

            'Set up layers for HMS
            'Stream link
            pApLayer = cApLayers.Create("HMSLink", False, ApLayer.ApLayerType.Lyr, _
                    ApLayer.ApLayerCreation.CanCreateW, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, True, "HMSLink")
            ' The HMS layers are created with False and CanCreateW, and each is given its own tag
            ' string as the last argument.
            cApLayers.Add(pApLayer, pApLayer.TagName)
            'streamnode
            pApLayer = cApLayers.Create("HMSNode", False, ApLayer.ApLayerType.Lyr, _
                    ApLayer.ApLayerCreation.CanCreateW, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, True, "HMSNode")
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Unlike the other commands, this passes a fixed text as the find-all message rather
            ' than the caption.
            Const sFindAllMsg = "Testing Input Layers."
            Dim sConfigXMLFile As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sProcess2Msg As String = m_caption

            ' These fixed layout values go to FindApLayers unchanged; nothing in this method
            ' varies them.
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8

            Dim iUseDescName As Integer = 1
            Dim cfUserForm As ApForm = Nothing
            ' With iUseCustForm at 0, no ApUserForm is built and iUseDescName keeps its value of
            ' 1.
            If iUseCustForm = 0 Then
                'do not display UserDlg
                cfUserForm = Nothing
            Else
                'display UserDlg
                cfUserForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' sMsg is passed ByRef, so any message FindApLayers produces reaches the caller
            ' together with the return code.
            FindLayersR = ApConfig.FindApLayers(cApLayers, sConfigXMLFile, sMsg, sFindAllMsg, sHelpFile, sProcess2Msg,
                                                iVerify, iUseCustForm,
                                                nCols, iGap,
                                                iMinInputWidth, iMinLabelWidth,
                                                dChar2Width, iUseDescName, cfUserForm, 1)

        Catch ex As Exception
            ' Maps any exception to code 2 and prefixes the message with "FindLayers,-192 ".
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

    End Function

End Class
