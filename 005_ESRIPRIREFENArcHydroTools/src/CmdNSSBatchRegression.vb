' Adds an ArcMap command that runs the NSS batch regression over a watershed layer, an NSS regions
' layer and a GIS parameters layer. OnCreate stores the hook application and enables the command
' only inside ArcMap. OnClick checks that the Ap framework and the ArcHydroTools.xml configuration
' are loaded, then asks FindLayersR to gather and resolve the three input layers. It passes them
' to ExtractParams.DoNssBatch only when that lookup returns 0. The shared COM hooks add the class
' to the ArcMap commands category and remove it from that category.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig

<ComClass(CmdNSSBatchRegression.ClassId, CmdNSSBatchRegression.InterfaceId, CmdNSSBatchRegression.EventsId)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNSSBatchRegression")> _
Public Class CmdNSSBatchRegression
    Inherits BaseCommand

#Region "Class Constants"

    ''' <summary>
    ''' These GUIDs give the class, its interface and its events their COM identity through the
    ''' ComClass attribute, so changing one makes the registered command a different COM object.
    ''' </summary>
    Public Const ClassId As String = "26738b20-196e-401d-9a2a-655bc9c1acf5"
    Public Const InterfaceId As String = "9d067a40-7ffb-4525-8469-e5c9b99b875e"
    Public Const EventsId As String = "a8b6d38f-58db-4e06-92e0-576b4026004e"

#End Region

    ''' <summary>
    ''' Set in OnCreate from the hook and read by OnClick; it stays Nothing if OnCreate received a
    ''' Nothing hook.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' Refreshed on every click from the current document and its focus map.
    ''' </summary>
    Public m_pMxDoc As IMxDocument
    Public m_pMap As ESRI.ArcGIS.Carto.IMap
    Public m_pEditor As IEditor
    Public m_pProgmgr As ApProgworkMgr


    Dim m_sHelpTopic As String

    Public K_FUNCTIONNAME As String

#Region "COM Registration Function(s)"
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
    ''' Required method for ArcGIS Component Category registration -
    '''  Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape to literal braces, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{26738b20-196e-401d-9a2a-655bc9c1acf5}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    '''  Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Public Sub New()
        MyBase.New()

        Try
            Me.m_category = "Arc Hydro Tools" '***Change This
            m_caption = "Batch Regression Computation"   '***Change This
            m_message = m_caption
            m_toolTip = "Batch Regression Computation"    '***Change This
            ' The command name comes from the type name, so renaming the class changes the
            ' command's identifier.
            m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' A hook that is not an ArcMap application leaves the command disabled, so OnClick's cast to
    ''' IMxDocument runs only in ArcMap.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()

        Dim sMsg As String
        Dim cApLayers As ApLayers

        Try

            m_pMxDoc = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_pMap = m_pMxDoc.FocusMap
            ' When the framework is not loaded, the click ends with no message. Otherwise the
            ' configuration file is initialized only if it is not already loaded, so later clicks
            ' reuse it.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString()) Then
                If ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                Else
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
            Else
                Exit Sub
            End If

                ' The debug level is a bit mask. Level 3 gives 3 And 2 = 2 and logs the load
                ' state, while level 1 gives 0 and skips it.
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString() + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

                ' Code 0 runs the batch and shows any message it returns, and code 1 ends
                ' silently. Any other code, including 2 from a caught exception, shows sMsg
                ' through the framework dialog.
                Select Case FindLayersR(cApLayers, sMsg)
                    Case 1
                    Case 0
                        ExtractParams.DoNssBatch(cApLayers, sMsg)
                        If sMsg <> "" Then
                            MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                        End If
                        Exit Sub
                    Case Else
                        ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing, False, -1L)
                End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a fresh collection of the Watershed, NSSIDREGIONS and GISParameters layers and
    ''' returns the lookup's status code, with sMsg carrying any text for the caller.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim pCurrentTime As Long
        pCurrentTime = System.DateTime.Now.Ticks
        FindLayersR = 0
        Dim pApLayer As ApLayer
        Dim iUseCustForm As Integer = 0

        Try
            Dim sCaption As String = m_caption
            Dim sHelpFile As String = ApConfig.getExePath + ApConfigAHT.helpFileName

            Dim pProgMgr = ApConfigWork.apProgMgr

            ' Layers configured under the NSSParams CONTROLLAYERS node take precedence, and each
            ' tag missing there falls back to a default layer created here.
            Dim xmlNodeFuncParams As Xml.XmlNode = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApLayers[@TagName='CONTROLLAYERS']", "", "")
            Dim apLayersCtls As ApLayers = ApConfigWork.pApProgMgr.GetApLayers(xmlNodeFuncParams, "TagName")

            Dim oPreviousForm As ApForm = Nothing
            If iUseCustForm = 0 Then oPreviousForm = Nothing

            cApLayers = New ApLayers
            pApLayer = apLayersCtls.GetApLayerByTagName("Watershed")
            If pApLayer Is Nothing Then
                pApLayer = cApLayers.Create("Watershed", True, Nothing, Nothing, Nothing, esriGeometryType.esriGeometryPolygon)
            End If
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = apLayersCtls.GetApLayerByTagName("NSSIDREGIONS")
            If pApLayer Is Nothing Then
                pApLayer = cApLayers.Create("NSSIDREGIONS", True, Nothing, Nothing, Nothing, esriGeometryType.esriGeometryPolygon)
            End If
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = apLayersCtls.GetApLayerByTagName("GISParameters")
            If pApLayer Is Nothing Then
                ' Unlike the two polygon defaults, this one is created with the Predefined layer
                ' type and no geometry type.
                pApLayer = cApLayers.Create("GISParameters", True, ApLayer.ApLayerType.Predefined, Nothing)
            End If
            cApLayers.Add(pApLayer, pApLayer.TagName)


            'check if all layers can be found in current map
            For Each pApLayer In cApLayers.Values
                pApLayer.ForInput = True
            Next
            ' The status code from FindApLayers becomes this function's result, and OnClick
            ' branches on it.
            FindLayersR = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, sCaption, sHelpFile, m_caption, 0, iUseCustForm, 1, 5, 100, 60, 0.8, 1, oPreviousForm, 1)

        Catch ex As Exception
            ' Any exception, including one raised while reading the configuration, yields code 2
            ' with a prefixed message.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

    End Function


End Class
