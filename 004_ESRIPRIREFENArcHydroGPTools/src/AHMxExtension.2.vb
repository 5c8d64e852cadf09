Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework

<ComClass(AHMxExtension.ClassId, AHMxExtension.InterfaceId, AHMxExtension.EventsId),
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHMxExtension")>
Partial Public Class AHMxExtension
    Implements IExtension
    Implements IPersistVariant

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM. Besides the CLSID entry, it adds the class to
    ''' the ArcMap extension component category, which is what lets ArcMap find and load it.
    ''' </summary>
    <ComRegisterFunction()>
    <ComVisible(False)>
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Categories. 
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()>
    <ComVisible(False)>
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Categories.
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal in String.Format, so the key ends in \CLSID\{guid}, the
        ' braced form CLSID keys use.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxExtension.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxExtension.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' These GUIDs are the COM identity of the class. Changing ClassId changes both the registry
    ''' key above and the value returned by ID.
    ''' </summary>
    Const ClassId = "3831b5ef-d68f-4851-96e9-12fe5cc721b1"
    Const InterfaceId = "df6405b7-7d04-4c5c-bc7f-7acf77d6c05c"
    Const EventsId = "25ab6afa-5cff-4b2e-89c4-9ec5fa715787"

    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub

#Region "Variables"

    Private m_apProgMgr As ApProgworkMgr
    Private m_ahProjName As String
    Private m_ahdName As String
    Private m_dwNewDoc As IDocumentEvents2_CloseDocumentEventHandler
    Private m_dwOpenDoc As IDocumentEvents2_OpenDocumentEventHandler

#End Region

#Region "Document Events"
    Private Sub OnOpenDocument()

    End Sub

    Private Sub OnNewDocument()

    End Sub

    Private Sub OnCloseDocument()

    End Sub

#End Region

    Private Sub OnFocusMapChanged()
        Debug.WriteLine("Close document", "Sample Extension (VB.Net)")
    End Sub

    ' Active view events
    Private Sub OnViewRefreshed()
    End Sub

#Region "IExtension Members"
    Public ReadOnly Property Name As String Implements IExtension.Name

        Get
            Return "AGMxExtension"
        End Get
    End Property

    Public Sub Shutdown() Implements IExtension.Shutdown
        'Release all references here.  ArcMap unloads the dlls when it closes.
        'Release references to events.
        'the releasecomobject won't work here. it returns immediatley and the m doc event are null already
        m_docEvents = Nothing

        'set the application object reference to nothing
        m_app = Nothing

    End Sub

    ''' <summary>
    ''' Any failure here is swallowed, so the extension still loads. If initializationData is not an
    ''' IApplication, m_app is Nothing and the document lookup throws into the outer Catch, which
    ''' leaves m_doc and m_map unset.
    ''' </summary>
    Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
        Try
            m_app = TryCast(initializationData, IApplication)
            Try
                ApConfigGP.IsArcMap = True  'this has to be exactly here in the startup
                ApConfigWork.pApp = m_app
            Catch ex As Exception
                ' Only reached if assigning pApp throws; tools then behave as if running outside
                ' ArcMap.
                ApConfigGP.IsArcMap = False
            End Try

            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap

            ' Set up events for for the application and the active view. It would be 
            ' up to you to release references to these event sources, but in this
            ' sample the AGMExtention.Shutdown sub releases them all.
            SetUpDocumentEvent(m_doc)

            ' If the initial FocusMap is not nothing then add MapsEvents
            If m_map IsNot Nothing Then
                SetUpActiveViewEvent(m_map)
            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This property is the extension's GUID that is used for enabling and disabling of the 
    ''' extension. It is okay to leave this as a String, since it just needs to be unique, but our
    ''' sample returns a UID object. The package makeup tool will read in this class, call this
    ''' property, and place the value into the registry. The entry point of the extension will 
    ''' have to read this property's value from the registry and create a UID object for use with
    ''' the FindExtensionByCLSID enumerator.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ID As UID Implements IExtension.ID
        Get
            Dim thisID As New UIDClass()
            ' Format "B" gives the braced GUID string, such as
            ' {3831b5ef-d68f-4851-96e9-12fe5cc721b1}; with ComClass this is the ClassId above.
            thisID.Value = Me.GetType().GUID.ToString("B")
            Return thisID
        End Get
    End Property

#End Region

#Region "IPersistVariant Members"
    ''' <summary>
    ''' Nothing is read from the stream, and Save writes nothing either, so no extension state
    ''' survives saving a document.
    ''' </summary>
    Public Sub Load(Stream As IVariantStream) Implements IPersistVariant.Load
        ' Loads stream variables to the class fields.
        Marshal.ReleaseComObject(Stream)
    End Sub

    ' Saves the class fields to stream variables.
    Public Sub Save(Stream As IVariantStream) Implements IPersistVariant.Save
    End Sub
#End Region

    Private Sub LogMessage(message As String)
        ApConfig.Write2Log(message, False, -1L, True, "", Nothing)
    End Sub

End Class
