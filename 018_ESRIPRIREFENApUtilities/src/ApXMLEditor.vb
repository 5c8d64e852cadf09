' Adds an ArcMap command that opens a window for viewing and editing the XML document held by the
' framework's program manager. OnClick loads ApUtilitiesConfig.xml if needed, closes any window a
' previous click left open, and shows a new ApXMLForm filled from
' ApConfigWork.pApProgMgr.XMLMgr.XMLDoc.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework


''' <summary>
''' COM command visible to ArcMap. The ComClass values must stay equal to ClassId, InterfaceId
''' and EventsId below.
''' </summary>
<ComClass("75ec8af4-9e35-4c07-a352-23fecae80983", "0d6d62a9-dfeb-4f00-b943-c50ef72600c7", "e6c38900-0f20-472d-b95c-294e53c2b28e"), _
ProgId("ESRI.PRIREFEN.ApUtilities.ApXMLEditor")> _
Public NotInheritable Class ApXMLEditor
    Inherits BaseCommand

#Region "ApXMLEditor.Declaration"

    <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces emit literal braces around the class GUID in the CLSID key.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region
    ''' <summary>
    ''' Holds the last opened form so the next click can close it, keeping at most one editor window
    ''' per command instance.
    ''' </summary>
    Dim pForm As ApXMLForm

#Region "Members:"
    Public Const ClassId As String = "75ec8af4-9e35-4c07-a352-23fecae80983"
    Public Const InterfaceId As String = "0d6d62a9-dfeb-4f00-b943-c50ef72600c7"
    Public Const EventsId As String = "e6c38900-0f20-472d-b95c-294e53c2b28e"

    Private m_pApp As IApplication


#End Region

    Public Sub New()
        MyBase.New()

        Try
            m_category = "ApUtilities"
            m_caption = "XML Manager..."
            m_message = "View and edit the stored XML."
            m_toolTip = "View/Edit the XML stored in MXD."
            ' A fixed name is used here rather than the runtime type name.
            m_name = "ApXMLEditor"

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#Region "Overridden Class Methods"

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_pApp = CType(hook, IApplication)
            ' When hook is Nothing, neither m_pApp nor m_enabled is set.
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()

        If Not ApConfig.XMLLoaded("ApUtilitiesConfig.xml") Then

            ' Loaded with "ApUtilities" as the fourth argument, not the "ApU" the unique-ID
            ' command passes.
            ApConfig.init(m_pApp, "ApUtilitiesConfig.xml", True, "ApUtilities", "")

        End If

        Try
            ' The previous window is closed before a new one opens, so repeated clicks do not pile
            ' up windows.
            If Not pForm Is Nothing Then
                pForm.Close()
                pForm = Nothing

            End If

            pForm = New ApXMLForm

            ' init must run before Show so the control holds the document when the window appears.
            pForm.init(ApConfigWork.pApProgMgr.XMLMgr.XMLDoc)

            ' Show is modeless, so OnClick returns while the window stays open; pForm keeps the
            ' reference.
            pForm.Show()


        Catch ex As Exception
            ' ToString includes the stack trace as well as the message.
            MsgBox(ex.ToString)
        End Try

    End Sub

#End Region
End Class
