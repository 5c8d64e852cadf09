' Adds a second ArcMap command to the "Arc Hydro Tools" category; its caption and tooltip refer to
' slope above 30 facing north. On click it checks the Spatial Analyst license before reporting
' through message boxes. The COM registration hooks use this class's own ClassId to write its
' ArcMap category entry. OnCreate enables the command only under ArcMap and loads
' ArcHydroTools.xml if no earlier caller has. OnClick repeats that guard before logging, and
' FindLayersR assembles the input and output layer definitions and resolves them through
' ApConfig.FindApLayers.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase

Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.CATIDs


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


''' <summary>
''' Command to determine the slope greater than 30 and facing North grid for a DEM.
''' </summary>
<ComClass(CmdSlopeGE30N.ClassId, CmdSlopeGE30N.InterfaceId, CmdSlopeGE30N.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdSlopeGE30N")> _
Public Class CmdSlopeGE30N
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    '
#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs differ from those of the other command, so each class gets its own COM identity
    ''' and registry key.
    ''' </summary>
    Public Const ClassId As String = "133c0281-aa7a-4d43-a345-8e2b0227b10b"
    Public Const InterfaceId As String = "84131d09-8fcc-4942-9fc4-ca29bb5bc629"
    Public Const EventsId As String = "47b18aaf-dce5-4164-b60d-ba6548a3e95d"
#End Region
    '
    Private m_application As IApplication
    '
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration; ComVisible(False) keeps this helper from being exposed through
    ''' COM.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub
    ''' <summary>
    ''' Runs during COM unregistration and reverses the category registration.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        ' Doubled braces around {0} produce literal braces, giving
        ' HKEY_CLASSES_ROOT\CLSID\{133c0281-aa7a-4d43-a345-8e2b0227b10b} for this class.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        ' Uses the same key text as registration so that the matching entry is deleted.
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))

    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Supplies the display strings that ArcMap reads from BaseCommand for menus, the status bar
    ''' and tooltips.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        Try
            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Slope greater than 30 and facing North" 'localizable text
            m_message = "Determine Slope greater than 30 grid for a DEM and facing North" 'localizable text
            m_toolTip = "Slope greater than 30 and facing North" 'localizable text
            ' The runtime type name, CmdSlopeGE30N, becomes the command name.
            m_name = MyBase.GetType().Name

        Catch ex As System.Exception
            ' Errors are only written to the trace, so the object is still created.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap passes its application as the hook; a Nothing hook leaves every field unchanged.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' Held for the ApConfig.init calls here and in OnClick.
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' The command is enabled only when the hook is an ArcMap application.
                m_enabled = True
            Else
                m_enabled = False
            End If
            'init configuration file
            If m_enabled Then
                ' Loading only when XMLLoaded reports False keeps ArcHydroTools.xml from being
                ' read again by either command.
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads the configuration if needed, logs when debug bit 2 is set, and ends early with a
    ''' message if the Spatial Analyst check reports a problem.
    ''' </summary>
    Public Overrides Sub OnClick()
        'init configuration file
        Dim sMsg As String
        Try
            ' OnCreate may have skipped loading, so the guard is repeated before the configuration
            ' is used.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            ' Only bit 2 of ProgDebugLevel matters here: a level of 6 (binary 110) gives 6 And 2 =
            ' 2 and logs, while a level of 4 gives 0 and does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then _
                ApConfig.Write2Log(MyBase.GetType().ToString + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)


            'check and initiate the Spatial Analyst
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            ' An empty sMsg means the license check passed; a Nothing value left by the helper
            ' also compares equal to "" under VB rules.
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                ' Returning here skips every remaining step when the license is unavailable.
                Exit Sub
            End If
            '------------------------------------------------

            '*************************************************************
            'add code to invoke main routine(s)

            'temp msg
            sMsg = ""
            sMsg = MyBase.GetType().Name + ".Click() is to be implemented."
            ' A Yes answer swaps in the application path, the executable path and the listed
            ' configuration settings, then shows them in the framework's message box.
            If MsgBox(sMsg + vbCrLf + "More info?", vbYesNo) = vbYes Then
                sMsg = "ApFramework.AppPath=" & ApConfig.AppPath
                sMsg &= vbCrLf & "ExePath=" & ApConfig.getExePath
                sMsg &= vbCrLf & "Configuration" & "=" & ApConfigWork.apProgMgr.ListConfigSettings()
                ApConfigWork.apProgMgr.pUtils.ShowMsgBox(sMsg, "", Nothing, 1)
            End If

        Catch ex As Exception
            ' Errors anywhere in the click path are reported in a box titled with this command's
            ' caption.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub
    '
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        ' The result is whatever ApConfig.FindApLayers returns, or 2 after an exception; cApLayers
        ' and sMsg are ByRef, so the caller sees both the filled collection and any message.
        Dim iFound As Integer = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim pApFields As ApFields

        'local variables to functions
        Dim sHelpFile As String
        Dim sTitle As String
        Dim iGap As Integer, iMinInputWidth As Integer
        Dim iMinLabelWidth As Integer
        Dim iUseDescName As Integer
        Dim pForm As ApForm
        Const iVerifyWhenNull As Integer = 1
        Dim dChar2Width As Double
        '
        Const iFunctionNo As Integer = -192
        Dim iUseCustForm As Integer = 0
        '
        Try
            Dim pApHydro As ApProgworkMgr = ApConfigWork.apProgMgr
            ' A Nothing argument is replaced with a new collection, which the caller then receives
            ' through the ByRef parameter.
            If IsNothing(cApLayers) Then cApLayers = New ApLayers
            'Project Point
            pApLayer = cApLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.Unknown, _
                                        ApLayer.ApLayerCreation.None, _
                                        Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                        esriFeatureType.esriFTSimple, False)
            ' Layers are keyed by their TagName when added, so each name given to Create is the
            ' key in cApLayers.
            cApLayers.Add(pApLayer, pApLayer.TagName)
            'Centroid
            pApLayer = cApLayers.Create("Centroid", True, ApLayer.ApLayerType.CentroidPt, _
                                        ApLayer.ApLayerCreation.None, _
                                        Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                        esriFeatureType.esriFTSimple, False)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            'River
            pApLayer = cApLayers.Create("River", True, ApLayer.ApLayerType.Unknown, _
                                        ApLayer.ApLayerCreation.None, _
                                        Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, _
                                        esriFeatureType.esriFTSimple, False)
            ' The River layer carries two optional small-integer fields, ISHEAD and ISDONE, added
            ' to its field list before the layer itself is added.
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("ISHEAD", ApField.ApFieldMustExist.NotRequired, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISDONE", ApField.ApFieldMustExist.NotRequired, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            'Terrain 
            pApLayer = cApLayers.Create("TerrainLayer", True, ApLayer.ApLayerType.TerrainRst)
            ' The terrain raster is the only layer here whose AllowNull is set to False.
            pApLayer.AllowNull = False
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' With iUseCustForm set to 0 above, Subbasin is included and pForm later stays
            ' Nothing.
            If (iUseCustForm = 0) Then
                'Sub-basin 
                pApLayer = cApLayers.Create("Subbasin", True, ApLayer.ApLayerType.Unknown, _
                                            ApLayer.ApLayerCreation.None, _
                                            Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, _
                                            esriFeatureType.esriFTSimple, False)
                cApLayers.Add(pApLayer, pApLayer.TagName)
            End If

            'HMSLink, HMSNode
            pApLayer = cApLayers.Create("HMSLink", False, ApLayer.ApLayerType.Unknown, _
                                        ApLayer.ApLayerCreation.CreateFeatureClass, _
                                        Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, _
                                        esriFeatureType.esriFTSimple, True, "HMSLink")
            ' HMSLink and HMSNode are created with CreateFeatureClass and a feature class name,
            ' unlike the input layers, which use None.
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("HMSNode", False, ApLayer.ApLayerType.Unknown, _
                                        ApLayer.ApLayerCreation.CreateFeatureClass, _
                                        Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                        esriFeatureType.esriFTSimple, True, "HMSNode")
            cApLayers.Add(pApLayer, pApLayer.TagName)


            '
            'now set the values for tool to use
            sTitle = "Testing Input Layers."
            Dim sConfigXML As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            ' The help path is plain concatenation, with no separator added between the executable
            ' path and the file name.
            sHelpFile = ApConfig.getExePath + ApConfigAHT.helpFileName
            Dim sCaption As String = m_caption
            Dim iVerify As Integer = 1, nCols As Integer = 1
            ''''''''''''''''''''Revised 3/7-9/2008''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'allow max. no. records to allow = 5
            iGap = 5

            'allow min no. recs >= 100
            iMinInputWidth = 100

            'min no. min fields verification iMinLabelWidth as percent of the sum of existing and required
            iMinLabelWidth = 60

            ' dChar2Width and iUseDescName reach FindApLayers as set here unless the custom-form
            ' branch changes iUseDescName.
            dChar2Width = 0.8
            iUseDescName = 1

            'allow a form
            If (iUseCustForm = 0) Then
                ' Without a form, iUseDescName stays 1.
                pForm = Nothing
            Else
                pForm = New ApUserForm()
                If (iUseCustForm = 1) Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            'note:'all the spatial stuff like projectpoint, shapes based layers (aka FCs) etc. have been taken care of
            'just be sure to assign the correct value to pApLayer.AllowNull = FALSE for those that are required

            iFound = ApConfig.FindApLayers(cApLayers, sConfigXML, sMsg, sTitle, _
                                       sHelpFile, sCaption, iVerify, iUseCustForm, _
                                       nCols, iGap, iMinInputWidth, iMinLabelWidth, _
                                        dChar2Width, iUseDescName, pForm, iVerifyWhenNull)


        Catch ex As Exception
            ' The constant -192 is placed after "FindLayers," in the message, giving for example
            ' "FindLayers,-192 " plus the exception text, and 2 is returned.
            iFound = 2
            sMsg = "FindLayers," & iFunctionNo & " " & ex.Message
        End Try
        '
        Return iFound
    End Function

End Class
