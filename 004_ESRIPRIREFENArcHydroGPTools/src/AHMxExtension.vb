Imports System
Imports System.Runtime.InteropServices

Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display

Imports ESRI.PRIREFEN

<ComClass("3831b5ef-d68f-4851-96e9-12fe5cc721b1", "df6405b7-7d04-4c5c-bc7f-7acf77d6c05c", "25ab6afa-5cff-4b2e-89c4-9ec5fa715787")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHMxExtension")> _
 Partial Public Class AHMxExtension
   Implements IExtension, IPersistVariant

   Private m_geoProcessor As IGeoProcessor
   Private m_app As IApplication
   Private m_doc As IMxDocument
   Private m_map As IMap
   Private m_docEvents As IDocumentEvents_Event

     Public Sub New()
         m_geoProcessor = New GeoProcessorClass
     End Sub
   'Shared routine to register your extension with the ArcGIS Framework's Global Category 
   <ComRegisterFunction()> _
   <ComVisible(False)> _
   Public Shared Sub RegisterFunction(ByVal registerType As Type)


      ArcGISCategoryRegistration(registerType)

   End Sub

   ' Shared routine to unregister your extension with the ArcGIS Framework's Global Category 
   <ComUnregisterFunction()> _
   <ComVisible(False)> _
   Public Shared Sub UnregisterFunction(ByVal registerType As Type)


      ArcGISCategoryUnregistration(registerType)

   End Sub

   ' ArcGISCategoryRegistration and ArcGISCategoryUnregistration
   ' are the routines where you register and unregister  your
   ' extension with the Framework's Global ArcGIS Category.

   Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

      ' The tripled braces escape to literal braces, so the key reads
      ' HKEY_CLASSES_ROOT\CLSID\{guid} with the class GUID inside.
      Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      ArcGIS.ADF.CATIDs.MxExtension.Register(regKey)
   End Sub

   Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

      Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
      ArcGIS.ADF.CATIDs.MxExtension.Unregister(regKey)

   End Sub

   ' Events fired by the Document are routed to these three functions
   ' Other events include SelectionChanged, MapsChanged, and ContentsChanged

   Private Sub OnOpenDocument()

      ' Hang whatever you want off of document load

   End Sub

   Private Sub OnNewDocument()

      ' Hang whatever you want off of a new document event

   End Sub

   Private Sub OnCloseDocument()

   End Sub

   ' Events fired by the FocusMap are routed to these two functions

   Private Sub OnFocusMapChanged()


   End Sub

   Private Sub OnViewRefreshed()


   End Sub

   ' Implement routines in IExtension interface
   ReadOnly Property Name() As String Implements IExtension.Name

      Get

         Return "AGMxExtension"

      End Get

   End Property

   Sub Shutdown() Implements IExtension.Shutdown

      ' m_doc and m_map are left set. Only the event holder and the application reference are
      ' dropped.
      m_docEvents = Nothing
      m_app = Nothing

   End Sub

   ''' <summary>
   ''' Startup hands the running application to the shared configuration. Any exception is
   ''' swallowed so the host application never fails to load; fields set before the failure keep
   ''' their values.
   ''' </summary>
   Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup

      Try
         m_app = TryCast(initializationData, IApplication)

         ' Failing to hand the application to the shared configuration only clears IsArcMap.
         ' Startup still goes on to read the document and map.
         Try
             ApConfigGP.IsArcMap = True
             ApFramework.ApConfigWork.pApp = m_app
         Catch ex2 As Exception
             ApConfigGP.IsArcMap = False

         End Try
         
         ' m_app is Nothing when initializationData is not an IApplication. This line then
         ' throws, and the outer Catch ends startup with no events hooked.
         m_doc = m_app.Document
         m_map = m_doc.FocusMap

         ' Set up document event
         SetUpDocumentEvent(m_doc)
         ' Set up active view event
         If Not m_map Is Nothing Then SetUpActiveViewEvent(m_map)

      Catch ex As Exception
      End Try

   End Sub

   ReadOnly Property ID() As UID Implements IPersistVariant.ID

      Get
         ' The "B" format wraps the GUID in braces, e.g.
         ' "{3831b5ef-d68f-4851-96e9-12fe5cc721b1}", which is the string form UID.Value takes.
         Dim strGuid As String = Me.GetType().GUID.ToString("B")
         Dim pUID As New UIDClass
         pUID.Value = strGuid
         Return pUID
      End Get

   End Property

   Sub Load(ByVal Stream As IVariantStream) Implements IPersistVariant.Load

      ' Nothing is read back, matching Save, which writes nothing. Only the stream's runtime
      ' wrapper is released.
      Marshal.ReleaseComObject(Stream)

   End Sub

   Sub Save(ByVal Stream As IVariantStream) Implements IPersistVariant.Save

   End Sub

   ' Private routine to log any messages
   Private Sub LogMessage(ByVal message As String)

      ApConfig.Write2Log(message, False, -1L, True, "", Nothing)

   End Sub

End Class
