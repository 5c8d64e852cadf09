' Implements an ArcMap command that merges river features in the focus map. A click reads the
' focus map, settles the project point, river and subbasin layers through the ApFramework program
' manager, and passes them with the shared HMS helper to mergeRivers only when that succeeds. The
' layer set lives in m_apLayers between FindLayers and the merge. It is cleared in OnClick's
' Finally block after every click and also by the active-view-changed handler. OnCreate must run
' before OnClick, because OnClick reads the document through m_app, which only OnCreate sets.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.IO
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Math
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApUniqueIDMgr

<Microsoft.VisualBasic.ComClass("08657D59-786A-42FA-8228-4FF5B4A4A297", "BF312077-3F7B-488C-9191-47FC762656CD", "8F3E19FB-7176-458B-96F1-B159781C1151")>  _
Partial Public Class RiverMerge
    Inherits  ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' These three values repeat the ComClass attribute arguments for class, interface and events,
    ''' so any change must be made in both places.
    ''' </summary>
    Public Const ClassId As String = "08657D59-786A-42FA-8228-4FF5B4A4A297"
    Public Const InterfaceId As String = "BF312077-3F7B-488C-9191-47FC762656CD"
    Public Const EventsId As String = "8F3E19FB-7176-458B-96F1-B159781C1151"

#Region "local variables and constants"
    Private m_app As ESRI.ArcGIS.Framework.IApplication  'A reference to the application object
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' Created once with the command and reused on every click; it both checks the cached layers
    ''' and is handed to mergeRivers.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApUtilsGen

    Private m_apLayers As ApLayers
    Private m_progMgr As ApProgworkMgr
    Private m_MapName As String

#End Region

    'ArcMap document events
    Private mxDoc_ActiveViewChangedEvt As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_ActiveViewChangedEventHandler

    Private C_WATERSHED As String = "WATERSHED"
    Private C_RIVERLINE As String = "RIVERLINE"
    Private C_VIPOINT As String = "VIPOINT"

    'Events variables
    Private Sub MxDoc_ActiveViewChanged()
        ' Force apLayers to recreate
        m_apLayers = Nothing
    End Sub


    Public Sub New()
        MyBase.New()
    End Sub

#Region "Overridden Class Methods"
    '''<summary>Overriden class method. Performs one time initializations.</summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        'Gets a reference to the application object
        m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        ' OnClick reads the document again on every click, so this value only serves until the
        ' first click.
        m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.MxDocument)

        ' Event handlers
        RerouteEvents()

        ' If the program manager is not yet loaded when the command is created, m_utilsGen stays
        ' Nothing, and nothing shown here sets it later.
        If Not ApConfigWork.apProgMgr Is Nothing Then
            m_utilsGen = ApConfigWork.apProgMgr.pUtils
        End If

        'Initialization work
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "River Merge"
        m_message = "River Merge"
        ' With category C, the name becomes "C_River Merge".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption

        ' ApFramework debug stuff
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        ' Read after initConfig, so the help file name comes from the configuration that call has
        ' just set up.
        m_helpFile = ApConfig.helpFileName

    End Sub

    '''<summary>Overriden class method. Performs class functionality.</summary>
    Public Overrides Sub OnClick()
        Dim retVal As Integer

        ' An Exit Sub inside this Try still runs the Finally block, so m_apLayers is cleared on
        ' every path out.
        Try
            m_doc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)

            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            ' The manager is cached after the first successful lookup; if it is still Nothing, the
            ' command stops after the message and merges nothing.
            If m_progMgr Is Nothing Then m_progMgr = ApConfigWork.apProgMgr
            If m_progMgr Is Nothing Then
                MsgBox("ApFramework.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            If m_helpTopic = "" Then
                ' Looked up only once per command instance, since later clicks find m_helpTopic
                ' non-empty.
                m_helpTopic = m_progMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "RiverMerge", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyHelpTopic))

                ' If the lookup returns an empty string, the caption "River Merge" becomes the
                ' topic.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            End If

            '
            ' Make sure all the required layers are available
            '
            If Not m_hmsFunctions.AllLayersOk(m_apLayers) Or ApConfigBasic.ProgDebugLevel <> 0 Then
                ' Layers are looked up again when AllLayersOk rejects the cached set or when any
                ' nonzero debug level is set; otherwise the cached set goes straight to the merge.
                retVal = FindLayers()
            Else
                retVal = 0
            End If

            ' FindLayers returns 2 on any failure, including missing layers, and the merge is then
            ' skipped without a message here (FindLayers has shown it).
            If retVal = 0 Then
                mergeRivers(m_hmsFunctions, m_apLayers)
            End If
        Catch ex As Exception
            ' The comparison ignores case; every message other than the text 20000 is shown in an
            ' information box titled with the caption.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
            m_apLayers = Nothing
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Describes the required layers as templates, sends them with a request collection to
    ''' GetApLayersByCollection, and stores the returned set in m_apLayers. The result is 0 on
    ''' success and 2 after any exception.
    ''' </summary>
    Private Function FindLayers() As Integer
        Dim apField As ApField
        Dim apFields As ApFields
        Dim apLayer As ApLayer
        Dim pColl As dCollection
        Dim pCollReturn As dCollection

        FindLayers = 0
        Try

            '''/////////////////////////////////////////////////////////////////////////////////////////////
            ''' DEFINE INPUT LAYERS
            '''/////////////////////////////////////////////////////////////////////////////////////////////

            m_apLayers = New ApLayers

            ' Setup the river merge project point layer
            apLayer = m_apLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.apTemplate, ApLayer.ApLayerCreation.apCreate, _
                                            Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            ' Each layer is stored under its own TagName.
            m_apLayers.Add(apLayer, apLayer.TagName)
            apLayer = m_apLayers.Create("River", True, ApLayer.ApLayerType.apTemplate, ApLayer.ApLayerCreation.apCreate, _
                                            Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple)
            m_apLayers.Add(apLayer, apLayer.TagName)
            apLayer = m_apLayers.Create("Subbasin", True, ApLayer.ApLayerType.apTemplate, ApLayer.ApLayerCreation.apCreate)
            m_apLayers.Add(apLayer, apLayer.TagName)

            apFields = New ApFields
            ' All four fields are optional. HIDORG and HIDNEW are integers of width 8, STATUS is
            ' an integer of width 4, and DATETIME is a 24-character string.
            apField = apFields.Create("HIDORG", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG", 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("HIDNEW", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW", 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("STATUS", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS", 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DATETIME", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME", 1)
            apFields.Add(apField, apField.TagName)

            ' Add the command string that implements this method to the collection
            pColl = New dCollection

            ' Each entry's key is a resource string from the program manager, and its value is the
            ' setting passed under that key.
            pColl.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyHelpUsage))
            ' The topic is trimmed and its spaces become underscores before it is used as the page
            ' anchor, so " River Merge " becomes "River_Merge".
            pColl.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & _
                Replace(Trim(m_helpTopic), " ", "_"), m_progMgr.GetResString(ApConfigWork.ApKeyConstants.keyhelpFile))
            pColl.Add(m_helpTopic, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.keyHelpTopic))
            pColl.Add(ApConfigBasic.ProgDebugLevel, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.keyprogDebugLevel))
            pColl.Add(m_map.Name, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.keyMapName))
            pColl.Add(HMSConfig.HMSConfigNodeName, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.keyRegistryKey))
            ' The returned collection holds the layer set under key "0" and an ApError under key
            ' "1".
            pCollReturn = m_progMgr.GetApLayersByCollection(m_apLayers, pColl)
            m_apLayers = CType(pCollReturn.GetValue(CStr(0)), ApLayers)

            ' A Nothing layer set means the lookup failed.
            If m_apLayers Is Nothing Then
                Dim pMsg As ApError
                Dim pError As ApplicationException

                pMsg = CType(pCollReturn.GetValue(CStr(1)), ApError)
                If Not pMsg Is Nothing Then
                    ' The ApError's message becomes the exception text.
                    pError = New ApplicationException(pMsg.GetErrMsg)
                Else
                    ' With no ApError, an empty message is thrown, so the box shown below has no
                    ' text.
                    pError = New ApplicationException("")
                End If
                ' Caught just below, shown there and turned into a return value of 2.
                Throw pError
            End If


        Catch ex As Exception
            ' As in OnClick, a message of exactly "20000" (the user cancelled the form) is not shown.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
            FindLayers = 2
        End Try

    End Function

End Class
