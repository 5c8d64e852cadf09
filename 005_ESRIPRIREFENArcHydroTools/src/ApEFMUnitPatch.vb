' Defines an ArcMap command that registers itself in the ArcMap commands category and, when
' clicked, runs a unit patch analysis from a polygon input, a raster input and a point output
' layer. OnCreate stores the application, document and focus map, and enables the command only
' inside ArcMap. OnClick runs its guards in order: framework loaded, configuration XML loaded on
' first use, and document saved. It then hands off to EFMUnitPatchR, which builds the layer
' definitions, reads and checks the form parameters and calls DoUnitPatch60R. Failures come back
' as an integer code and a message, which OnClick shows.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApHydro
Imports System
Imports System.Runtime.InteropServices
''' <summary>
''' Summary description for ApEFMUnitPatch.
''' </summary>
<ComClass(ApEFMUnitPatch.ClassId, ApEFMUnitPatch.InterfaceId, ApEFMUnitPatch.EventsId), _
    ProgId("ESRI.PRIREFEN.ArcHydroTools.ApEFMUnitPatch")> _
Public Class ApEFMUnitPatch
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    ''' <summary>
    ''' These GUIDs fix the COM identity of the command, so changing them makes registry entries
    ''' written under the old values stop matching.
    ''' </summary>
    Public Const ClassId As String = "d292dc46-a8da-4c6e-95a9-7656ff7f51ef"
    Public Const InterfaceId As String = "464fca95-17aa-4e95-a22e-77ab20eb9243"
    Public Const EventsId As String = "310bb506-11cb-49de-a416-60a3aec9e00a"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration. ComVisible False keeps this helper off the exposed COM
    ''' interface.
    ''' </summary>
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
        ' The doubled braces are escapes, so the key reads CLSID\{guid}, the form MxCommands
        ' expects.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region
    Private m_application As IApplication
    Private m_pMap As IMap
    Private m_pMXdoc As IMxDocument

    ''' <summary>
    ''' Fills the BaseCommand fields. m_caption must be set before m_message and m_toolTip, because
    ''' both are built from it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools" 'localizable text 
            m_caption = "Construct Best Unit Patch" 'localizable text 
            m_message = "Arc Hydro Tools " + m_caption  'localizable text
            m_toolTip = "Arc Hydro Tools " + m_caption 'localizable text
            m_name = MyBase.GetType().Name 'unique id, non-localizable (e.g. MyCategory_ArcMapCommand)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try


    End Sub

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Return
        m_application = CType(hook, IApplication)
        ' The focus map is read only once, here, so m_pMap does not follow later changes of the
        ' active map.
        m_pMXdoc = m_application.Document

        'Disable if it is not ArcMap
        m_pMap = m_pMXdoc.FocusMap
        ' Enables the command only when the hook also implements IMxApplication, meaning ArcMap.
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim cApLayers As ApLayers
        ' Each guard ends the click without a message from this method. The configuration XML is
        ' loaded only when it is not already loaded, so repeat clicks reuse it.
        If ApFrameworkLoaded(m_application, False, MyBase.GetType.ToString) = False Then
            Exit Sub
        End If
        If XMLLoaded("ArcHydroTools.xml") = False Then
            'load the XML from file
            Call initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
        End If


        If apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) = False Then
            Exit Sub
        End If
        ' Tests bit 2 of the debug level as a flag, so the log line is written for levels such as
        ' 2, 3 or 6 but not for 1 or 4.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            Call Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing) 'slow
        End If

        sMsg = ""
        ' cApLayers is still Nothing here, so EFMUnitPatchR creates the collection. A message box
        ' appears only for a nonzero result with a nonempty message.
        If EFMUnitPatchR(cApLayers, sMsg) <> 0 AndAlso sMsg <> "" Then MsgBox(sMsg, , m_caption)
    End Sub
    ''' <summary>
    ''' Returns 0 when it succeeds or a check stops it, the FindApLayers result when that is
    ''' nonzero, and 2 after an exception.
    ''' </summary>
    Private Function EFMUnitPatchR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        Dim cApProgMgr As ApProgworkMgr
        Const cProcName As String = "ApEFMUnitPatch"
        ' Ticks count 100 ns units, which is why the divisor at the end is 10000000. For example,
        ' 25,000,000 elapsed ticks reports as 2.50 s.
        Dim dStartTickCount As Long = DateTime.Now.Ticks
        EFMUnitPatchR = 0
        Dim iUseCustForm As Integer = 1
        Try
            cApProgMgr = apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            'Input parameters
            cApLayer = cApLayers.Create("FunctionalPatch", True, ApLayer.ApLayerType.ApInputVectorLayer, ApLayer.ApLayerCreation.ApLayerCreation_0, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "FunctionalPatch", "Functional Patch Polygon")
            cApLayers.Add(cApLayer, cApLayer.TagName)
            cApLayer = cApLayers.Create("FITGRID", True, ApLayer.ApLayerType.ApInputRasterLayer, ApLayer.ApLayerCreation.ApLayerCreation_0, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False, "FITGRID", "Suitability Raster")
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'setup output layers
            cApLayer = cApLayers.Create("EFMHD", False, ApLayer.ApLayerType.ApInputVectorLayer, ApLayer.ApLayerCreation.ApLayerCreation_1, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "EFMCENTROID", "Unit Patch Analysis Name")
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExist_3, esriFieldType.esriFieldTypeInteger)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FEATUREID", ApField.ApFieldMustExist.ApFieldMustExist_3, esriFieldType.esriFieldTypeInteger)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)
            ' iUseCustForm is fixed at 1, so the form is always created; with 0 no form is built and
            ' the parameter block below is skipped.
            Dim ApFrm As ApForm = If(iUseCustForm = 0, Nothing, New ApEFMUnitPatchForm)
            ' The same ApFrm instance is passed in so its text boxes can be read afterwards. Only
            ' a return value of 0 leads on to parameter reading.
            EFMUnitPatchR = FindApLayers(cApLayers, ConfigNodeName("ArcHydroTools.xml"), sMsg, "Unit Patch Input Layers.", getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, 0, ApFrm, ApProgworkMgr.FindApLayersForm.ModelDockableWindowType.ApModelDockableForm_1)
            If EFMUnitPatchR = 0 AndAlso iUseCustForm > 0 Then
                Dim EFMUnitPatchForm As ApEFMUnitPatchForm = ApFrm
                Dim dMaxR As Double
                ' A bad radius leaves the result at 0, so OnClick shows no second message after
                ' this box.
                If Double.TryParse(EFMUnitPatchForm.txtMaxR.Text, dMaxR) = False Then
                    MsgBox("Invalid max radius: " & EFMUnitPatchForm.txtMaxR.Text)
                    Exit Function
                End If

                Dim dMinR As Double
                If Double.TryParse(EFMUnitPatchForm.txtMinR.Text, dMinR) = False Then
                    MsgBox("Invalid min radius: " & EFMUnitPatchForm.txtMinR.Text)
                    Exit Function
                End If
                ' Equal values pass; for example, min 50 and max 50 is accepted.
                If dMinR > dMaxR Then
                    MsgBox("Max Radius must be greater than Min Raidus.")
                    Exit Function
                End If

                Dim iDelta As Integer
                ' Delta falls back to 0 when it does not parse, is negative, or exceeds the max
                ' radius. For example, with max 30 a delta of 40 becomes 0.
                If Integer.TryParse(EFMUnitPatchForm.txtDelta.Text, iDelta) = False Then iDelta = 0
                If iDelta > dMaxR OrElse iDelta < 0 Then iDelta = 0

                Dim dLevel As Double
                If Double.TryParse(EFMUnitPatchForm.txtLevel.Text, dLevel) = False Then dLevel = 0

                Dim iDebug As Integer
                ' The debug level is read from the configuration node as text; 0 is used when it
                ' is not an integer.
                If Integer.TryParse(cApProgMgr.GetProgDebug(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), ""), iDebug) = False Then iDebug = 0

                ' Call discards any return value, so the function result stays 0 whatever this
                ' analysis does.
                Call DoUnitPatch60R(cApLayers, dMaxR, dMinR, iDelta, dLevel, iDebug, Nothing, Nothing)

                EFMUnitPatchForm.Close()
                EFMUnitPatchForm = Nothing
                MsgBox("A Unit Patch Analysis Operation is completed." & vbNewLine & _
                        "dt=" & ApConfigBasic.GetDSMsg(dStartTickCount, -1, 10000000, "0.00", "s"), , m_caption)
            End If
        Catch ex As Exception
            ' Any exception gives result 2 and a message prefixed with the procedure name, which
            ' OnClick displays.
            EFMUnitPatchR = 2
            sMsg = cProcName & ",-192 " & ex.Message
        End Try
    End Function
#End Region
End Class
