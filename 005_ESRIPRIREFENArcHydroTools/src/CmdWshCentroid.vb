' Adds an ArcMap command captioned Drainage Area Centroid under the Arc Hydro Tools category. The
' COM register and unregister hooks place it in the ArcMap commands category. OnCreate enables it
' only when the hook is an ArcMap application and then loads ArcHydroTools.xml if needed. OnClick
' repeats that configuration check, shows the command's type name and, on a Yes answer, the
' application path, executable path and configuration settings. FindLayersR describes the required
' point, river, terrain and subbasin layers plus optional HMS classes and hands the set to
' ApConfig.FindApLayers, returning its result code.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports Microsoft.VisualBasic.FileIO

<ComClass(CmdWshCentroid.ClassId, CmdWshCentroid.InterfaceId, CmdWshCentroid.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdWshCentroid")> _
Public Class CmdWshCentroid
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration; ComVisible(False) keeps the helper off the COM interface
    ''' while it adds the class to the ArcGIS command category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' String.Format turns the doubled braces into literal ones, so the key is
    ''' HKEY_CLASSES_ROOT\CLSID\{guid} for this type's GUID.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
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
    ''' The ComClass attribute reads these three GUIDs; altering one gives the class a new COM
    ''' identity under which it must be registered again.
    ''' </summary>
    Public Const ClassId As String = "ae462304-f564-4d22-8a8e-708191088571"
    Public Const InterfaceId As String = "0fc6d07c-a30a-46bb-9302-cfff4609e008"
    Public Const EventsId As String = "82260020-5987-4e44-8b8e-30c1861c6cbf"

    ''' <summary>
    ''' Assigned from the hook in OnCreate and reused by both configuration loads.
    ''' </summary>
    Private m_application As IApplication

    ''' <summary>
    ''' Exceptions raised while the display strings are set go to the trace output rather than out
    ''' of the constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            'Set the category
            m_category = "Arc Hydro Tools" 'localizable text

            'Set the caption
            m_caption = "Drainage Area Centroid" 'localizable text

            'Set the message
            m_message = "Determine drainage area centroid"

            'Set tool tip text
            m_toolTip = "Drainage Area Centroid"

            m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A null hook skips everything, so m_application stays Nothing; a non-ArcMap hook is stored
    ''' but disables the command.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook


            'Disable if it is not AphydrotoolsMxdocument
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            ' Loading at creation means an enabled command normally finds the configuration ready
            ' when clicked.
            If m_enabled Then
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "") 'reload
            End If
        End If

    End Sub
    ''' <summary>
    ''' The configuration is checked again here because OnCreate loads it only for an enabled
    ''' command.
    ''' </summary>
    Public Overrides Sub OnClick()
        If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "") 'reload
        ' Logs only when bit 2 of the debug level is set; a level of 6 (binary 110) logs and a
        ' level of 4 does not.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)


        Dim sMsg As String = ""
        sMsg = Me.GetType.Name & ".Click() is to be implemented."
        ' The first box asks Yes or No; only Yes leads to the detail message.
        If MsgBox(sMsg & vbCrLf & "More info?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            sMsg = "ApFramework.AppPath=" & ApConfig.AppPath
            sMsg = sMsg & vbCrLf & "ExePath=" & ApConfig.getExePath
            ' The detail text joins the paths and the configuration listing with line breaks.
            sMsg = sMsg & vbCrLf & "Configuration=" & ApConfigWork.apProgMgr.ListConfigSettings()
            ApConfigWork.apProgMgr.pUtils.ShowMsgBox(sMsg, "", Nothing, 1)
        End If

    End Sub

    ''' <summary>
    ''' Builds the layer set and lets ApConfig.FindApLayers resolve it; its code is returned, or
    ''' vbCancel (2) with a message starting "FindLayers,-192" if an exception is raised. Passing
    ''' cApLayers ByRef lets a Nothing argument come back as a new collection.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim tt As Long
        tt = Date.Now.Ticks
        Dim iChk As Integer = 0
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        Dim pApFlds As ApFields
        Dim iUseCustForm As Integer = 0

        Try
            Dim pApPro As ApProgworkMgr = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then cApLayers = New ApLayers

            'with all the new options

            'if find type=3 means, it is for weighted accumulation tool

            cApLayer = cApLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.FeatureClass, ApLayer.ApLayerCreation.NoCreation, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)

            ' The project point entry is a simple point feature class that is not created.
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' Centroid differs from the project point only in using the PointFeatures layer type.
            cApLayer = cApLayers.Create("Centroid", True, ApLayer.ApLayerType.PointFeatures, ApLayer.ApLayerCreation.NoCreation, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' River must be a simple polyline feature class whose two small-integer fields are
            ' declared below as must-exist.
            cApLayer = cApLayers.Create("River", True, ApLayer.ApLayerType.FeatureClass, ApLayer.ApLayerCreation.NoCreation, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)

            With cApLayer
                pApFlds = .Fields   'used to avoid disposed of error

                cApField = pApFlds.Create("ISHEAD", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
                pApFlds.Add(cApField, cApField.TagName)
                cApField = pApFlds.Create("ISDONE", ApField.ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeSmallInteger)
                pApFlds.Add(cApField, cApField.TagName)

            End With
            ' The river entry is added once both fields are attached.
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' TerrainLayer allows any layer type but is marked with AllowNull = False.
            cApLayer = cApLayers.Create("TerrainLayer", True, ApLayer.ApLayerType.AnyType)
            cApLayer.AllowNull = False
            cApLayers.Add(cApLayer, cApLayer.TagName)
            ' iUseCustForm is fixed at 0 above, so Subbasin is always part of the list.
            If iUseCustForm = 0 Then
                cApLayer = cApLayers.Create("Subbasin", True, ApLayer.ApLayerType.FeatureClass, ApLayer.ApLayerCreation.NoCreation, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
                cApLayers.Add(cApLayer, cApLayer.TagName)
            End If

            'optional layers
            cApLayer = cApLayers.Create("HMSLink", False, ApLayer.ApLayerType.FeatureClass, ApLayer.ApLayerCreation.CreateOnDemand, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, True, "HMSLink")
            cApLayers.Add(cApLayer, cApLayer.TagName)
            cApLayer = cApLayers.Create("HMSNode", False, ApLayer.ApLayerType.FeatureClass, ApLayer.ApLayerCreation.CreateOnDemand, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, True, "HMSNode")
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' The dialog title is fixed text; the caption passed with it is the command's own.
            Dim sTitle As String = "Testing Input Layers."
            Dim sNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sCaption As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pForm As ApForm = Nothing
            ' Because iUseCustForm is 0, no user form is created and iUseDescName keeps its value
            ' of 1.
            If iUseCustForm = 0 Then
                pForm = Nothing
            Else
                pForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' Passes the layer set, configuration node, help file path and layout values; sMsg
            ' receives any text for the caller.
            iChk = ApConfig.FindApLayers(cApLayers, sNodeName, sMsg, sTitle, sHelpFile, sCaption, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm, 1)

        Catch ex As Exception

            ' Any exception in building or resolving the set yields vbCancel (2) instead of
            ' propagating.
            iChk = vbCancel
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return iChk
    End Function
End Class
