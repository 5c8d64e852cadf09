' Adds a command to ArcMap under the "Arc Hydro Tools" category; when clicked, it checks the
' Spatial Analyst license and then reports back through message boxes. The COM registration hooks
' use the ClassId GUID to enter the class in ArcMap's command category. The constructor fills in
' the caption, tooltip and name that ArcMap displays. OnCreate enables the command only inside
' ArcMap and loads ArcHydroTools.xml once, and OnClick repeats that load check because later
' logging and settings listing depend on the configuration. FindLayersR builds the expected input
' and output layers and passes them, with form layout values, to ApConfig.FindApLayers for
' matching.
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
''' Command to determine the slope greater than 30 grid for a DEM.
''' </summary>
<ComClass(CmdSlopeGE30.ClassId, CmdSlopeGE30.InterfaceId, CmdSlopeGE30.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdSlopeGE30")> _
Public Class CmdSlopeGE30
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    '
#Region "COM GUIDs"
    ''' <summary>
    ''' The three GUIDs feed the ComClass attribute as the class, interface and events identities
    ''' COM registers; changing ClassId also changes the registry key written during category
    ''' registration.
    ''' </summary>
    Public Const ClassId As String = "07317213-221b-46d0-b037-e335a082f23a"
    Public Const InterfaceId As String = "4a7c4663-8e0e-490f-b78b-746aae4b3c47"
    Public Const EventsId As String = "514f7c9c-bc81-4975-88a9-99cc17810dfa"
#End Region
    '
    Private m_application As IApplication
    '
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM; ComVisible(False) keeps this helper itself out
    ''' of the exposed COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub
    ''' <summary>
    ''' Runs on COM unregistration and removes the category entry that registration added.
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

        ' The tripled braces escape to literal braces, so the GUID
        ' 07317213-221b-46d0-b037-e335a082f23a produces the key
        ' HKEY_CLASSES_ROOT\CLSID\{07317213-221b-46d0-b037-e335a082f23a}, which MxCommands records
        ' as an ArcMap command.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        ' Builds the key in the same format as registration so that the identical entry is
        ' removed.
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))

    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Sets the BaseCommand fields that ArcMap reads for the command's category, caption,
    ''' status-bar message and tooltip.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        Try
            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Slope greater than 30" 'localizable text
            m_message = "Determine Slope greater than 30 grid for a DEM" 'localizable text
            m_toolTip = "Slope greater than 30" 'localizable text
            ' GetType returns the runtime type, so the name becomes the class name CmdSlopeGE30.
            m_name = MyBase.GetType().Name

        Catch ex As System.Exception
            ' A failure here is only traced, so construction still completes and ArcMap can load
            ' the command.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap calls this with the host application; when the hook is Nothing, no field is set.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' Stored so that ApConfig.init can receive the application in both OnCreate and
            ' OnClick.
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' Only an ArcMap host enables the command; any other host leaves m_enabled False.
                m_enabled = True
            Else
                m_enabled = False
            End If
            'init configuration file
            If m_enabled Then
                ' The XMLLoaded guard means ArcHydroTools.xml is read only once, even though both
                ' commands in these files run the same check.
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Makes sure the configuration is loaded, optionally logs that state, and stops with a message
    ''' when the Spatial Analyst check fails.
    ''' </summary>
    Public Overrides Sub OnClick()
        'init configuration file
        Dim sMsg As String
        Try
            ' Repeats the OnCreate guard so the configuration is available even when OnCreate did
            ' not load it.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            ' ProgDebugLevel is tested as a bit mask: a level of 3 (binary 11) gives 3 And 2 = 2
            ' and writes the log entry, while a level of 1 gives 0 and skips it.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then _
                ApConfig.Write2Log(MyBase.GetType().ToString + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)


            'check and initiate the Spatial Analyst
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            ' The license helper leaves sMsg empty on success; VB string comparison treats a
            ' Nothing string as equal to "", so an untouched sMsg also passes.
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                ' Leaving here means no later step runs without the license.
                Exit Sub
            End If
            '------------------------------------------------

            '*************************************************************
            'add code to invoke main routine(s)

            'temp msg
            sMsg = ""
            sMsg = MyBase.GetType().Name + ".Click() is to be implemented."
            ' Answering Yes replaces the message with the application path, the executable path
            ' and the configuration settings list, shown through the framework's own message box.
            If MsgBox(sMsg + vbCrLf + "More info?", vbYesNo) = vbYes Then
                sMsg = "ApFramework.AppPath=" & ApConfig.AppPath
                sMsg &= vbCrLf & "ExePath=" & ApConfig.getExePath
                sMsg &= vbCrLf & "Configuration" & "=" & ApConfigWork.apProgMgr.ListConfigSettings()
                ApConfigWork.apProgMgr.pUtils.ShowMsgBox(sMsg, "", Nothing, 1)
            End If

        Catch ex As Exception
            ' Any exception from configuration, licensing or the message steps ends up here, shown
            ' in a box titled with the command caption.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub
    '
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        ' Returns the value of ApConfig.FindApLayers, or 2 if an exception occurs; because
        ' cApLayers is ByRef, a collection created here reaches the caller together with the
        ' layers added to it.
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
            ' Creating the collection here lets a caller pass an empty reference.
            If IsNothing(cApLayers) Then cApLayers = New ApLayers
            'Project Point
            pApLayer = cApLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.Unknown, _
                                        ApLayer.ApLayerCreation.None, _
                                        Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
                                        esriFeatureType.esriFTSimple, False)
            ' Each layer is added with its TagName as the collection key, so the tag given to
            ' Create becomes that layer's key.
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
            ' ISHEAD and ISDONE are declared on the River layer as small-integer fields marked
            ' NotRequired.
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("ISHEAD", ApField.ApFieldMustExist.NotRequired, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ISDONE", ApField.ApFieldMustExist.NotRequired, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            'Terrain 
            pApLayer = cApLayers.Create("TerrainLayer", True, ApLayer.ApLayerType.TerrainRst)
            ' Of the layers built here, only the terrain raster has AllowNull set to False.
            pApLayer.AllowNull = False
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' iUseCustForm is fixed at 0 above, so Subbasin is added and the later form branch
            ' sets pForm to Nothing.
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
            ' HMSLink and HMSNode use CreateFeatureClass and pass their own names as the last
            ' argument, whereas the input layers above use None.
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
            ' The executable path and the help file name are joined with no separator inserted
            ' between them.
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

            ' dChar2Width and iUseDescName go to FindApLayers unchanged unless the custom-form
            ' branch resets iUseDescName.
            dChar2Width = 0.8
            iUseDescName = 1

            'allow a form
            If (iUseCustForm = 0) Then
                ' With no form, iUseDescName keeps its value of 1.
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
            ' The fixed code -192 marks where the error came from, so a failure reads
            ' "FindLayers,-192 " followed by the exception text, and 2 is returned.
            iFound = 2
            sMsg = "FindLayers," & iFunctionNo & " " & ex.Message
        End Try
        '
        Return iFound
    End Function

End Class
