' Copies one attribute value from a source feature to a target feature as an ArcMap command, then
' flashes both features on the map. The COM registration hooks add the class to the ArcMap command
' category. OnCreate keeps the application object and enables the command only when the host is
' ArcMap. OnClick reads the shared globals g_SourceFeature, g_TargetFeature, g_SourceFieldIndex
' and g_TargetFieldIndex, which must already be set. It then opens an edit session on the target's
' feature class and calls AssignValue, whose result of 1, 2 or -1 decides whether the target is
' stored or a field-type warning is shown.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms

<ComClass(CmdAssignRelatedIdentifier.ClassId, CmdAssignRelatedIdentifier.InterfaceId, CmdAssignRelatedIdentifier.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdAssignRelatedIdentifier")> _
Public Class CmdAssignRelatedIdentifier
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The three GUIDs name the COM class, its interface and its events interface in the ComClass
    ''' attribute, so changing any of them makes the class a different COM component for ArcMap.
    ''' </summary>
    Public Const ClassId As String = "5102ec9f-1147-4c99-9485-535fd1df32ba"
    Public Const InterfaceId As String = "5af1dfe2-300a-4f0c-a84d-c4525d81befc"
    Public Const EventsId As String = "4706cdf1-0cfe-416f-9511-afb11dcfb206"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and puts the class's CLSID key into the ArcMap
    ''' commands component category, so ArcMap can list it as a command.
    ''' </summary>
    <ComRegisterFunction()> <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction()> <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces in String.Format, so the key comes out as
        ' HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Fills the fields BaseCommand hands to ArcMap. If the embedded bitmap resource cannot be
    ''' loaded, the exception is only traced, so the command is still built but has no icon.
    ''' </summary>
    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools" 'localizable text 
            MyBase.m_caption = "Assign Related Identifier" 'localizable text
            MyBase.m_message = Me.GetType.ToString 'localizable text 
            MyBase.m_toolTip = Me.GetType.ToString 'localizable text 
            MyBase.m_name = Me.GetType.Name 'unique id, non-localizable (e.g. MyCategory_MyCommand)

            'Icon
            Dim strBitmapResourceName As String = "ToolAssignReleatedIdentifier.bmp"
            m_bitmap = New System.Drawing.Bitmap(Me.GetType, strBitmapResourceName)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub


    Private m_application As IApplication
    Private m_pMap As IMap
    Private m_pMxDoc As IMxDocument
    Private m_pActiveView As IActiveView

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a Nothing hook the method returns before m_application is assigned, and OnClick
        ' reads m_application later.
        If hook Is Nothing Then Exit Sub

        'Get the application object
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            MyBase.m_enabled = True
        Else
            MyBase.m_enabled = False
        End If


    End Sub


    Public Overrides Sub OnClick()
        'Get the map
        Dim pGPUtilities2 As IGPUtilities2
        Dim pUID As New UID
        Try
            pGPUtilities2 = CType(New GPUtilitiesClass, IGPUtilities2)

            Dim myUtils As New ApUtilsGen


            ' Each guard exits without a message when the framework is not loaded. The XML
            ' configuration is initialised only if it is not already loaded.
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Exit Sub

            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")

            ' The command refuses to run on a document that IsDocumentSaved rejects.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Exit Sub

            ' Bit 2 of the debug level switches on this log line. For example, level 3 (binary 11)
            ' And 2 gives 2 and writes the log, while level 1 gives 0 and skips it.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If


            m_pMxDoc = m_application.Document
            m_pMap = m_pMxDoc.FocusMap
            m_pActiveView = m_pMxDoc.ActiveView

            ' These three checks run before any edit session opens, so an early exit leaves
            ' nothing to clean up.
            If g_TargetFeature Is Nothing Then
                MsgBox("No target feature found at given Location", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            If g_SourceFeature Is Nothing Then
                MsgBox("No source feature selected", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            If g_SourceFieldIndex < 0 Or g_TargetFieldIndex < 0 Then
                MsgBox("No Key Fields Selected", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            Dim pFClass As IFeatureClass = g_TargetFeature.Class
            ' The edit session is opened on the target feature's class so that the later Store
            ' call runs inside it.
            pGPUtilities2.SetupEditSession(pFClass)
            Dim res As Integer
            ' When the source value is DBNull, only a message is shown and the target is left
            ' unchanged.
            If Not IsDBNull(g_SourceFeature.Value(g_SourceFieldIndex)) Then
                res = AssignValue(g_SourceFeature, g_SourceFieldIndex, g_TargetFeature, g_TargetFieldIndex)
                ' Both 1 and 2 store the target and flash the features; only -1 reaches the
                ' field-type warning.
                If res = 1 Then
                    g_TargetFeature.Store()
                    pGPUtilities2.CleanupEditSession(False)
                    myUtils.FlashFeature(g_SourceFeature, m_pMxDoc, 1, 300)
                    myUtils.FlashFeature(g_TargetFeature, m_pMxDoc, 1, 300)
                ElseIf res = 2 Then
                    g_TargetFeature.Store()
                    pGPUtilities2.CleanupEditSession(False)
                    myUtils.FlashFeature(g_SourceFeature, m_pMxDoc, 1, 300)
                    myUtils.FlashFeature(g_TargetFeature, m_pMxDoc, 1, 300)
                Else
                    MsgBox("Could not assign value from " & g_SourceFeature.Fields.Field(g_SourceFieldIndex).Name & _
                           " to " & g_TargetFeature.Fields.Field(g_TargetFieldIndex).Name & vbCrLf & "Check field types", _
                           MsgBoxStyle.OkOnly, m_caption)
                    pGPUtilities2.CleanupEditSession(False)
                End If
            Else
                MsgBox("ID field in related feature has <Null> value", _
                       MsgBoxStyle.OkOnly, m_caption)
            End If

            pGPUtilities2.CleanupEditSession(False)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
            ' On any exception CleanupEditSession is called with True, while the normal paths pass
            ' False.
            pGPUtilities2.CleanupEditSession(True)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the source value into the target field and reads it back to compare the two as
    ''' Objects. A result of 1 means the read-back equals the source, for example 42 written to an
    ''' integer field and read back as 42. A result of 2 means the stored value differs after
    ''' conversion by the field. Any exception from the write or the compare, such as a value the
    ''' field's type cannot take, returns -1.
    ''' </summary>
    Private Function AssignValue(ByVal InRow As IRow, ByVal InField As Long, ByVal OutRow As IRow, ByVal OutField As Long) As Integer
        Try
            Dim res As Integer = -1
            OutRow.Value(OutField) = InRow.Value(InField)
            If OutRow.Value(OutField) = InRow.Value(InField) Then
                res = 1
            Else
                res = 2
            End If
            Return res
        Catch ex As Exception
            Return -1
        End Try
    End Function

End Class
