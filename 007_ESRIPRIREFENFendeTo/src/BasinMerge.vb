' Runs an ArcMap command that merges subbasins. OnClick first requires a saved document and a
' loaded configuration. It then builds the project point, river and subbasin layer definitions in
' findLayers, if needed, and passes them with m_hmsFunctions to mergeBasins. m_apLayers is the
' state shared between these steps: findLayers fills it, and it is cleared after every click and
' whenever the active view changes. getOrgID maps a new HIDNEW id back to its HIDORG value in a
' table, for example one passed by merge code.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto

Imports ESRI.PRIREFEN.ApFramework


<ComClass(BasinMerge.ClassId, BasinMerge.InterfaceId, BasinMerge.EventsId)>
Partial Public Class BasinMerge
    Inherits BaseCommand

    ''' <summary>
    ''' These GUIDs are the COM identity given to ComClass, so changing them breaks existing
    ''' registrations and clients.
    ''' </summary>
    Public Const ClassId As String = "2459F0EF-3522-4AFF-BD04-695A9ABD4A77"
    Public Const InterfaceId As String = "05B2BA47-23D3-42CD-B3CD-C1548574940D"
    Public Const EventsId As String = "CD850E30-B41C-4B08-9B4A-89E6D4B70050"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' This shared helper both checks the cached layer set and performs the merge, so both steps
    ''' use one instance.
    ''' </summary>
    Dim m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_helpTopic As String

    Dim m_utilsGen As New ESRI.PRIREFEN.ApFramework.ApUtilsGen
    ''' <summary>
    ''' These are the resolved layer definitions, filled by findLayers and reset to Nothing in
    ''' OnClick's Finally and on active view change.
    ''' </summary>
    Private m_apLayers As ApLayers
    Private m_progMgr As ApProgworkMgr
    Private m_MapName As String
    Private mxDoc_ActiveViewChangedEvt As IDocumentEvents_ActiveViewChangedEventHandler

    Private C_WATERSHED As String = "WATERSHED"
    Private C_RIVERLINE As String = "RIVERLINE"
    Private C_VIPOINT As String = "VIPOINT"

    ''' <summary>
    ''' Dropping the cached layers here means layers from a previous view are never reused for a
    ''' different map.
    ''' </summary>
    Private Sub MxDoc_ActiveViewChanged()
        m_apLayers = Nothing
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Basin Merge"
        m_message = "Basin Merge"
        m_name = "BasinMerge"
        m_toolTip = m_caption

        'Load Ap configurations
        Call ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        ' The help file name is only available after the initConfig call above has loaded the
        ' configuration, so that call must come first.
        m_helpFile = ApConfig.helpFileName
        ' The help topic is looked up under this command's name; if none is configured, it falls
        ' back to the caption, "Basin Merge".
        m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, m_name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ciMsg_TagName), "", "")
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' FocusMap is assigned straight to IActiveView; with Option Strict Off this is a
            ' late-bound conversion that needs the map object to implement that interface.
            m_activeview = m_map
            Dim sErrMsg As String = ""
            ' An unsaved document stops the command before any configuration or layer work is
            ' done.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                sErrMsg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(sErrMsg, MsgBoxStyle.Information, m_caption) 'NO STRING NEEDED, MESSAGE DIFFERENT DEPENDING ON THE OPERATION
                Exit Sub
            End If

            ' The configuration is reloaded on every click, and a failed load cancels the
            ' operation with a message.
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                sErrMsg = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(sErrMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim nRes As Long
            ' Or evaluates both operands. findLayers runs when the cached set fails the check, and
            ' also at any nonzero debug level, so debugging always re-resolves the layers.
            If Not m_hmsFunctions.AllLayersOk(m_apLayers) Or Not (ApConfigBasic.ProgDebugLevel = 0) Then
                nRes = findLayers()
            Else
                nRes = 0
            End If

            ' Only nRes = 0 from findLayers lets the merge run. The value returned by mergeBasins
            ' is stored but not examined afterwards.
            If nRes = 0 Then
                nRes = mergeBasins(m_hmsFunctions, m_apLayers)
            Else
                sErrMsg = "Could not get input/output definition. Operation cancelled!"
                MsgBox(sErrMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

        Catch ex As Exception
            ' An exception whose message is exactly "20000" is swallowed without a message box;
            ' any other message is shown to the user.
            If StrComp(ex.Message, CStr(20000), vbTextCompare) = 0 Then
            Else
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
            ' Clearing here means the layer set never carries over from one click to the next,
            ' whether the click succeeded or failed.
            m_apLayers = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the layers were resolved and 2 when any exception occurs. Error text is
    ''' discarded here, so OnClick can only show its generic cancellation message.
    ''' </summary>
    Private Function findLayers() As Integer
        Dim sErrMsg As String
        Dim nRes As Integer = 0
        Try
            Dim aFields As New ApFields
            Dim nProgDebugLevel As Integer = IIf(ApConfigBasic.ProgDebugLevel = 0, 0, 1)
            m_apLayers = New ApLayers

            'Add project point with shape type point
            Dim theApLayer As ApLayer = m_apLayers.Create("ProjectPoint", True, ApLayer.ApLayerType.ApLayerType_FeatureLayer, _
                                               ApLayer.ApLayerCreation.ApLayerCreation_Optional, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            ' Each definition is keyed by its tag name. ProjectPoint and River are requested as
            ' point and polyline feature layers, while Subbasin is created without a geometry type
            ' argument.
            m_apLayers.Add(theApLayer, theApLayer.TagName)

            'Add rivers with shape type line
            theApLayer = m_apLayers.Create("River", True, ApLayer.ApLayerType.ApLayerType_FeatureLayer, _
                                               ApLayer.ApLayerCreation.ApLayerCreation_Optional, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            m_apLayers.Add(theApLayer, theApLayer.TagName)

            'Add basins with shape type polygon
            theApLayer = m_apLayers.Create("Subbasin", True, ApLayer.ApLayerType.ApLayerType_FeatureLayer, _
                               ApLayer.ApLayerCreation.ApLayerCreation_Optional)
            m_apLayers.Add(theApLayer, theApLayer.TagName)

            Dim oField As ApField
            aFields = New ApFields
            oField = aFields.Create("HIDORG", ApField.ApFieldMustExist.ApFieldMustExist_ifApLayerExists, esriFieldType.esriFieldTypeInteger, "HIDORG", "HIDORG", 8, 0, "HIDORG", 1)
            aFields.Add(oField, oField.TagName)
            oField = aFields.Create("HIDNEW", ApField.ApFieldMustExist.ApFieldMustExist_ifApLayerExists, esriFieldType.esriFieldTypeInteger, "HIDNEW", "HIDNEW", 8, 0, "HIDNEW", 1)
            aFields.Add(oField, oField.TagName)
            oField = aFields.Create("STATUS", ApField.ApFieldMustExist.ApFieldMustExist_ifApLayerExists, esriFieldType.esriFieldTypeInteger, "STATUS", "STATUS", 4, 0, "STATUS", 1)
            aFields.Add(oField, oField.TagName)
            oField = aFields.Create("DATETIME", ApField.ApFieldMustExist.ApFieldMustExist_ifApLayerExists, esriFieldType.esriFieldTypeString, "DATETIME", "DATETIME", 24, 0, "DATETIME", 1)
            aFields.Add(oField, oField.TagName)

            ' Each option is stored under a key taken from the resource strings. For example, the
            ' help topic "Basin Merge" becomes the anchor "Basin_Merge" in the help URL.
            Dim ac As dCollection = New dCollection()
            ac.Add(m_caption, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ciMsg_Caption))
            ac.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ciMsg_HelpTopic))
            ac.Add(m_helpTopic, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ciMsg_TagName))
            ac.Add(ApConfigBasic.ProgDebugLevel, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ciMsg_DebugLevel))
            ac.Add(m_map.Name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ciMsg_ProgressParentName))
            ac.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ciMsg_CommandName))

            ' The returned collection holds the resolved layers at index 0 and, on failure, an
            ' ApError at index 1.
            Dim ic As dCollection = apProgMgr.GetApLayersByCollection(m_apLayers, ac)
            m_apLayers = ic.GetValue(0)
            If m_apLayers Is Nothing Then
                Dim otmpError As ApError = ic.GetValue(1)
                If Not otmpError Is Nothing Then
                    Throw New System.ApplicationException(otmpError.GetErrMsg)
                End If
                ' If no ApError was supplied, an empty message is thrown; the catch below turns it
                ' into result 2.
                Throw New System.ApplicationException("")
            End If

        Catch ex As Exception
            nRes = 2
        End Try
        Return nRes
    End Function
    ''' <summary>
    ''' Get the original id given the new id. the new id must be present AND active in the h table!
    ''' </summary>
    ''' <param name="nIDNew">the new id</param>
    ''' <param name="pTable">the ITable that has the HIDORG and HIDNEW fields</param>
    ''' <returns>if successful the original id, Else -1, including error condition</returns>
    ''' <remarks>ignore any previously active but inactive id rows</remarks>
    Private Function getOrgID(nIDNew As Integer, pTable As ITable, bActiveOnly As Boolean) As Integer
        ' For example, nIDNew = 5 with bActiveOnly True searches "HIDNEW=5 AND STATUS <> 0". The
        ' HIDORG value of the first matching row is returned, and -1 is returned when no row
        ' matches or any step throws.
        Dim pCursor As ICursor
        Dim nID As Integer = -1
        Dim nIDIndex As Long
        Try
            'get where we are writing the original id
            nIDIndex = pTable.FindField("HIDORG")
            Dim pQf As IQueryFilter = New QueryFilterClass
            Dim sQ As String = "HIDNEW=" & nIDNew
            If (bActiveOnly = True) Then
                sQ = sQ & " AND STATUS <> 0"
            End If
            pQf.WhereClause = sQ
            pCursor = pTable.Search(pQf, False)
            Dim pRow As IRow = pCursor.NextRow
            If Not pRow Is Nothing Then
                nID = pRow.Value(nIDIndex)
            End If
        Catch ex As Exception
            nID = -1
        Finally
            'releases com object
            If Not pCursor Is Nothing Then
                ' The search cursor is a COM object, so it is released explicitly whether or not
                ' the lookup succeeded.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        Return nID
    End Function
End Class
