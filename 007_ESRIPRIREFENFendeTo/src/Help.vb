' Provides an ArcMap command that opens the GeoHMS help file. OnCreate keeps the application hook
' and sets the command's caption, category and tooltip. OnClick first requires the map document to
' be saved, then loads the configuration, and opens the help file only if both checks pass. Each
' failed check ends the click with an information message box.
Option Compare Text
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports API = ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor

''' <summary>
''' Registers the class for COM under the three identifiers declared below, so the host can create
''' the command through them.
''' </summary>
<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)> _
Public Class Help
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "3F6D5634-A15B-4B18-B5CE-DC936F5EFFCC"
    Public Const InterfaceId As String = "E1D4A55D-8639-417B-98B9-88FD4D3A0326"
    Public Const EventsId As String = "EED3AE61-C3BB-4315-8EDC-6A51653F80C4"

    ''' <summary>
    ''' Set from the hook in OnCreate and used by OnClick's saved-document check, so OnCreate must
    ''' run before any click.
    ''' </summary>
    Private m_app As IApplication

    Public Sub New()

    End Sub

    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = hook
            m_bitmap = Nothing
            m_category = HMSConfig.ToolsCategory
            m_caption = "Help"
            m_message = "GeoHMS Help"
            ' With a category of Tools, the name becomes Tools_Help.
            m_name = m_category & "_" & m_caption
            m_toolTip = "GeoHMS Help"
            Dim bLangDefLoaded As Boolean = ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")

        Catch ex As Exception

        Finally
        End Try
    End Sub

    Public Overloads Overrides Sub OnClick()
        Try
            Dim sMsg As String = ""

            'check if any data saved in the document
            Dim docSaved As Boolean = ApFramework.ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True)

            If docSaved = False Then
                sMsg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(sMsg, MsgBoxStyle.Information, Me.m_caption)
                Exit Sub
            End If

            ' The configuration is loaded and checked again on every click, because the result
            ' from OnCreate is not kept.
            Dim bLangDefLoaded As Boolean = ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")

            If bLangDefLoaded = False Then
                sMsg = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(sMsg, MsgBoxStyle.Information, Me.m_caption)
                Exit Sub
            End If

            ' The help path is a plain concatenation, so any separator must already be part of
            ' AppPath or helpFileName.
            ApFramework.ApConfigWork.apProgMgr.pUtils.OpenHelpFile(0, _
                         ApConfig.AppPath & ApConfig.helpFileName, _
                         "", "")
        Catch ex As Exception
            ' An exception whose message is exactly 20000 is ignored without a message box, and
            ' any other message is shown to the user.
            If StrComp(ex.Message, 20000) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, Me.m_caption)
            End If
        Finally
        End Try

    End Sub

End Class
