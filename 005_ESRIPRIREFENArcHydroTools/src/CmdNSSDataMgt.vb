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

<ComClass(CmdNSSDataMgt.ClassId, CmdNSSDataMgt.InterfaceId, CmdNSSDataMgt.EventsId)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNSSDataMgt")> _
Public Class CmdNSSDataMgt
    Inherits BaseCommand

#Region "Class Constants"

    Public Const ClassId As String = "76e18381-6316-4281-a1aa-b13eb2655471"
    Public Const InterfaceId As String = "52be6dc0-160a-4da6-b609-45b81212da20"
    Public Const EventsId As String = "2fc361e5-9dda-46f5-95ec-f4978c8416a1"

#End Region

    Private m_application As IApplication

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
            m_caption = "NSS Layer Management"   '***Change This
            m_message = "Specify data for NSS Regressions functions"
            m_toolTip = "Data Management NSS Regression"    '***Change This
            Me.m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            ' The config is loaded at creation only in ArcMap, and only when not already loaded.
            If m_enabled Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()

        Dim sMsg As String = ""

        Try

            ' Checked again on click, so a config not loaded at creation is loaded before the
            ' layer definitions are read.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString() + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            Dim apLayersNSS As ApLayers = Me.GetNSSLayers
            Dim apLayersGages As ApLayers = ApConfigAHT.GetLPGageLayers()
            Dim apLayers As ApLayers
            Dim numLayers As Integer
            If Not apLayersNSS Is Nothing Then
                numLayers = apLayersNSS.Count
            End If
            ' Gage layers are merged into the NSS set only when it holds at least one layer;
            ' otherwise the gage set is used alone.
            If Not (apLayersNSS Is Nothing OrElse numLayers <= 0) Then
                If Not apLayersGages Is Nothing Then
                    For Each pApLayer As ApLayer In apLayersGages.Values
                        apLayersNSS.Add(pApLayer, pApLayer.TagName)
                    Next
                End If
                apLayers = apLayersNSS
            Else
                apLayers = apLayersGages
            End If
            If apLayers Is Nothing Then apLayers = New ApLayers

            For Each pApLayer As ApLayer In apLayers.Values
                ' Unlike the batch command, every layer here is also flagged AllowNull before the
                ' dialog opens.
                pApLayer.AllowNull = True
                pApLayer.ForInput = True
            Next

            ' The FindApLayers result is not checked. Compared with the batch command, the seventh
            ' argument is 1 instead of 0.
            ApConfig.FindApLayers(apLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, "Data Management", ApConfig.getExePath + ApConfigAHT.helpFileName, m_caption, 1, 0, 1, 5, 120, 110, 0.8, 1, Nothing, 1)

            Exit Sub
        Catch ex As Exception
            ' ex.ToString includes the exception type and stack trace, prefixed with the class
            ' name.
            MsgBox(Me.GetType().Name + ":" + ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the CONTROLLAYERS layers plus every layer referenced by a field in NSSFIELDS.
    ''' Exceptions are traced, not rethrown: a failure before the control layers are read returns the empty
    ''' collection created here, and a later one returns what was gathered so far.
    ''' </summary>
    Public Function GetNSSLayers() As ApLayers
        Dim apLayers As New ApLayers
        Try
            Dim xmlNodeFuncParams As Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApLayers[@TagName='CONTROLLAYERS']", "", "")
            apLayers = ApConfigWork.pApProgMgr.GetApLayers(xmlNodeFuncParams, "TagName")

            ' Field definitions come from the NSSFIELDS node under the same NSSParams function.
            Dim xmlNodeFields As Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApFields[@TagName='NSSFIELDS']", "", "")
            Dim pApFields As ApFields = ApConfigWork.pApProgMgr.GetApFields(xmlNodeFields)
            Dim pApLayers2 As ApLayers
            For Each pApField As ApField In pApFields.Values
                pApLayers2 = pApField.ApLayers
                ' Fields with no layer list add nothing.
                If pApLayers2 Is Nothing Then Continue For
                For Each pApLayer As ApLayer In pApLayers2.Values
                    If Not apLayers.GetApLayerByName(pApLayer.TagName) Is Nothing Then Continue For
                    apLayers.Add(pApLayer, pApLayer.TagName)
                Next
            Next
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(Me.GetType().Name + ".GetNSSLayers:" + ex.ToString)
        End Try
        Return apLayers
    End Function
End Class
