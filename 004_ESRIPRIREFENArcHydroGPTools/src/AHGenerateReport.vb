' COM-visible class with fixed class, interface and events GUIDs and a ProgId, exposing only a
' parameterless constructor.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices

<ComClass(AHGenerateReport.ClassId, AHGenerateReport.InterfaceId, AHGenerateReport.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.ArcGISClass1")>
Public Class AHGenerateReport

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs are the COM identities registered for the class; changing them alters its
    ''' registration.
    ''' </summary>
    Public Const ClassId As String = "dbd5cb61-a8fd-4886-bed9-b0b10da149d2"
    Public Const InterfaceId As String = "d44ee55a-9a07-45dc-b6fa-6e04d3d45005"
    Public Const EventsId As String = "2f05187c-d2fe-41f8-a8f2-8cef121c1fe2"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

End Class
