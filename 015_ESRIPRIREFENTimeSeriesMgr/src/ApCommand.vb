Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.PRIREFEN.ApUniqueIDMgr.UIDMgr
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework.ApConfig

Namespace ESRI.PRIREFEN.TimeSeriesMgr
''' <summary>
''' The ClassId, InterfaceId and EventsId constants below give the command its COM identity, and
''' registerType.GUID in registration comes from ClassId, so changing them registers a different
''' command.
''' </summary>
<ComClass(ApCommand.ClassId, ApCommand.InterfaceId, ApCommand.EventsId), _
 ProgId("ESRI.PRIREFEN.TimeSeriesMgr.ApCommand")> _
Public Class ApCommand
    Inherits BaseCommand


#Region "Class Members"
	Public Const ClassId As String = "2b2f7ee1-f579-429e-aa3a-3b13ff24d086"
	Public Const InterfaceId As String = "3252e6f8-5aaa-4007-bb22-ea96438f6a6c"
	Public Const EventsId As String = "1c8481ce-2742-488f-8951-54cc4328826b"
	''' <summary>
	''' Set only in OnCreate from the hook, and stays Nothing if the hook was Nothing; OnClick and
	''' the diagnostics pass it to ApConfig and the utilities.
	''' </summary>
	Private m_application As IApplication
#End Region

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub


    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so a GUID g yields HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as registration so the category entry that was added is the one
        ' removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

    ''' <summary>
    ''' m_name takes the short type name ("ApCommand"), while the message and tooltip take the full
    ''' name ("ESRI.PRIREFEN.TimeSeriesMgr.ApCommand").
    ''' </summary>
    Public Sub New()
        Try
            m_category = "TimeSeries Management Tools" 'localizable text 
            m_caption = "ApCmd"  'localizable text 
            m_message = Me.[GetType]().ToString() 'localizable text 
            m_toolTip = Me.[GetType]().ToString() 'localizable text 
            m_name = Me.[GetType]().Name 'unique id, non-localizable 

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            ' The hook is cast to IApplication before the ArcMap test, so a hook that is not an
            ' IApplication fails here rather than merely disabling the command.
            m_application = CType(hook, IApplication)
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            ' Configuration is loaded only in ArcMap, and the XMLLoaded check keeps repeated
            ' command creation from reinitialising it.
            If m_enabled Then
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                    ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        ' When the framework is not loaded the click does nothing at all.
        If ApConfig.ApFrameworkLoaded(m_application) Then
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If

            ' Tests bit value 2 of the debug level: a level of 2 or 3 logs the line, 1 or 4 does
            ' not.
            If ApConfig.ProgDebugLevel And 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1)
            End If
            Dim sMsg As String = ""

            sMsg = Me.GetType().Name & ".Click() is to be implemented."
            ' The diagnostic message is built only when the user answers Yes.
            If MsgBox(sMsg & vbCrLf & "More info?", vbYesNo) = vbYes Then
                sMsg = "ApFramework.AppPath=" & ApConfig.AppPath()
                sMsg = sMsg & vbCrLf & "ExePath=" & ApConfig.getExePath
                sMsg = sMsg & vbCrLf & "ConfigFileName=" & "ArcHydroTools.xml"
                sMsg = sMsg & vbCrLf & "ConfigNodeName("")=" & ApConfig.ConfigNodeName
                sMsg = sMsg & vbCrLf & "ConfigNodeName(ApConfigTSMgr.ConfigNodeName(""ArcHydroTools.xml"")=" & ApConfig.ConfigNodeName("ArcHydroTools.xml")
                sMsg = sMsg & vbCrLf & "ApConfigTSMgr.apProgMgr.pUtils.GetMxdFullName(m_application)=" & apProgMgr.pUtils.GetMxdFullName(m_application)
                sMsg = sMsg & vbCrLf & "ApConfigTSMgr.apProgMgr.pUtils.GetMxdPath(m_application)=" & apProgMgr.pUtils.GetMxdPath(m_application)
                sMsg = sMsg & vbCrLf & "ApConfigTSMgr.apProgMgr.pUtils.GetMxdName(m_application)=" & apProgMgr.pUtils.GetMxdName(m_application)
                sMsg = sMsg & vbCrLf & "Configuration=" & apProgMgr.ListConfigSettings
                apProgMgr.pUtils.ShowMsgBox(sMsg)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns 2 with sMsg set if anything throws, otherwise whatever FindApLayers returns;
    ''' cApLayers is ByRef so a collection created here reaches the caller.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim retValue As Integer = 0
        Try
            ' RunMode is read late-bound through CObj.
            Dim qaMode As Integer = CObj(apProgMgr).RunMode
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            Dim cApLayer As ApLayer
            Dim cApFields As ApFields
            Dim cApField As ApField
            ' Each layer definition is created and then added to the collection keyed by its
            ' TagName.
            cApLayer = cApLayers.Create("ProjectPoint", True, Nothing, Nothing, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            cApLayers.Add(cApLayer, cApLayer.TagName)
            cApLayer = cApLayers.Create("Centroid", True, ApLayer.ApLayerType.FeatureLayer, Nothing, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            cApLayers.Add(cApLayer, cApLayer.TagName)
            cApLayer = cApLayers.Create("River", True, Nothing, Nothing, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            ' The ISHEAD and ISDONE fields are attached to River's field set before River itself
            ' is added.
            cApFields = cApLayer.Fields
            cApField = cApFields.Create("ISHEAD", ApField.ApFieldMustExist.E_Yes)
            cApFields.Add(cApField, cApField.TagName)
            cApField = cApFields.Create("ISDONE", ApField.ApFieldMustExist.E_Yes)
            cApFields.Add(cApField, cApField.TagName)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("TerrainLayer", True, ApLayer.ApLayerType.RasterLayer)
            ' The terrain raster is marked as not allowed to be null.
            cApLayer.AllowNull = False
            cApLayers.Add(cApLayer, cApLayer.TagName)


            ' Subbasin is requested only in run mode 0.
            If qaMode = 0 Then
                cApLayer = cApLayers.Create("Subbasin", True, Nothing, Nothing, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
                cApLayers.Add(cApLayer, cApLayer.TagName)
            End If
            ' HMSLink and HMSNode are passed False where the other layers pass True, use
            ' E_CanCreateOrAppend, and take an extra name argument equal to their tag.
            cApLayer = cApLayers.Create("HMSLink", False, Nothing, ApLayer.ApLayerCreation.E_CanCreateOrAppend, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, True, "HMSLink")
            cApLayers.Add(cApLayer, cApLayer.TagName)
            cApLayer = cApLayers.Create("HMSNode", False, Nothing, ApLayer.ApLayerCreation.E_CanCreateOrAppend, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, True, "HMSNode")
            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim sUserMsg As String = "Testing Input Layers."
            Dim sConfigNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath + ApConfigTSMgr.helpFileName
            Dim sTitle As String = Me.m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim pApForm As ApForm

            Dim iUseDescName As Integer = 1
            ' Mode 0 passes no form; mode 1 uses an ApUserForm with iUseDescName 1; any other
            ' mode, for example 2, uses the form with iUseDescName 0.
            If qaMode = 0 Then
                pApForm = Nothing
            Else
                pApForm = New ApUserForm
                If qaMode = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            retValue = ApConfig.FindApLayers(cApLayers, sConfigNodeName, sMsg, sUserMsg, sHelpFile, sTitle, iVerify, qaMode, nCols, iGap, iMinInputWidth, _
                             iMinLabelWidth, dChar2Width, iUseDescName, apForm:=pApForm)
        Catch ex As Exception
            ' Any exception maps to return code 2, and sMsg carries the exception text after a
            ' fixed prefix.
            retValue = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return retValue
    End Function

End Class
End Namespace
