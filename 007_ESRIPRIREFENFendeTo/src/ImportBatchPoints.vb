' Adds a desktop map command that copies the point features selected in the map into a
' "BatchPoint" feature layer inside a single edit session. OnCreate sets the command's captions
' and help topic. OnClick checks that the document is saved and the configuration loads, and sets
' the mouse cursor. ImportBatchPointsWp then declares the target layer and its four required
' fields and resolves them through the program manager. ImportBatchPointsWk does the copying and
' reports a summary through the shared ByRef message, which OnClick shows to the user.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Data.OleDb
Imports ESRI.PRIREFEN.ApFramework
Imports System.Data
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.Xml

<ComClass(ImportBatchPoints.ClassId, ImportBatchPoints.InterfaceId, ImportBatchPoints.EventsId)> _
Public Class ImportBatchPoints
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class and its COM interfaces.
    ' If you change them, existing clients will no longer be able to access the class.
    Public Const ClassId As String = "48B77689-6B0E-4BFC-A9D7-B5748051BC64"
    Public Const InterfaceId As String = "66E858AF-C34D-4D0E-9D7A-AD4AAD3D2F3B"
    Public Const EventsId As String = "EEB79073-597F-4E3C-BF3C-02AFE757714E"
#End Region

#Region " Class Construction "
    ''' <summary>
    ''' OnClick refreshes the document, map and active-view fields on every click, and
    ''' ImportBatchPointsWk reads them, so that function only works after OnClick has run.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions()
    ''' <summary>
    ''' Used in OnCreate and ImportBatchPointsWp as the anchor of the help page link and as the
    ''' function parameter passed to layer resolution.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen()

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Import Batch Points"
        m_message = "Import Batch Points"
        ' Builds the command name from the category and caption joined by an underscore.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        ' The result is ignored here; OnClick calls initConfig again and checks its result before
        ' doing any work.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "ImportBatchPoints", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpFunctionParam), "", "")
        ' Falls back to the caption when no help topic is configured, so the help anchor is never
        ' built from an empty topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

#End Region

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            Dim myStr As String = ""
            ' Refuses to run on an unsaved document and shows guidance instead.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                myStr = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(myStr, MsgBoxStyle.Information, m_caption)
                Return
            End If

            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                myStr = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(myStr, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' The cursor object is kept in a field because ImportBatchPointsWk sets the same
            ' cursor again during the import.
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ImportBatchPointsWp(myStr)

            ' Any non-empty message is shown, except the exact text "20000", which ends the click
            ' silently.
            If myStr <> "" Then
                If myStr <> CStr(20000) Then
                    MsgBox(myStr, MsgBoxStyle.Information, m_caption)
                End If
                Return
            Else
                Return
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
            'nothing at the moment
        End Try
    End Sub

    ''' <summary>
    ''' Results and errors come back only through exMessage; an empty string means nothing needs to
    ''' be reported.
    ''' </summary>
    Private Sub ImportBatchPointsWp(ByRef exMessage As String)
        Try
            Dim pApFields As ApFields
            Dim pApField As ApField

            Dim pApLayers As New ApLayers
            ' Declares the target layer by the tag "BatchPoint". The same tag is used later to
            ' find it in the resolved collection.
            Dim pApLayer As ApLayer = pApLayers.Create("BatchPoint", False, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.CopyCloneFromTemplate)
            pApFields = pApLayer.Fields

            ' Each field is registered under its tag so that ImportBatchPointsWk can look up its
            ' index by the same name.
            pApField = pApFields.Create("NAME", ApField.ApFieldMustExist.Only_Once, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DESCRIPT", ApField.ApFieldMustExist.Only_Once, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("BATCHDONE", ApField.ApFieldMustExist.Only_Once, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("SNAPON", ApField.ApFieldMustExist.Only_Once, esriFieldType.esriFieldTypeSmallInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApLayer.Fields = pApFields
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' These entries supply the title, help link, help topic, debug level, map name and
            ' configuration node that the layer resolution call uses while matching layers.
            Dim pDisplayMessages As New dCollection
            pDisplayMessages.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpFunctionTitle))
            ' Spaces in the help topic become underscores in the anchor, so "Import Batch Points"
            ' gives "#Import_Batch_Points".
            pDisplayMessages.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpHandleHTML))
            pDisplayMessages.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpFunctionParam))
            pDisplayMessages.Add(ApConfigBasic.ProgDebugLevel, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpDebugLevel))
            pDisplayMessages.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpMapname))
            pDisplayMessages.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpLayername))

            ' A Nothing result means no definition was produced at all. Otherwise key "0" holds
            ' the resolved layers and key "1" may hold an error.
            Dim pDcollection As dCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(pApLayers, pDisplayMessages)
            If pDcollection Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Return
            End If

            pApLayers = pDcollection.GetValue("0")
            If pApLayers Is Nothing Then
                Dim pApError As ApError = pDcollection.GetValue("1")
                If Not pApError Is Nothing Then
                    exMessage = pApError.Message
                End If
            Else
                ImportBatchPointsWk(pApLayers, exMessage)
            End If
        Catch ex As Exception
            exMessage = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' The return value is set only when an exception is caught; otherwise the outcome is carried
    ''' in exMessage.
    ''' </summary>
    Function ImportBatchPointsWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim progressBar As IStepProgressor = Nothing
        Try
            ' convert features to features in the edit layer
            Dim apLayer As ApLayer
            apLayer = apLayers.GetApLayerByTagName("BatchPoint")
            Dim flayer As IFeatureLayer = apLayer.pLayer
            Dim pFC_output As IFeatureClass = flayer.FeatureClass

            ' Field indexes come from the resolved field definitions, not from FindField on the
            ' output class.
            Dim NAMEIndex As Long = apLayer.Fields.GetApFieldByTagName("NAME").index
            Dim DESCRIPTIndex As Long = apLayer.Fields.GetApFieldByTagName("DESCRIPT").index
            Dim SNAPONIndex As Long = apLayer.Fields.GetApFieldByTagName("SNAPON").index
            Dim BATCHDONEIndex As Long = apLayer.Fields.GetApFieldByTagName("BATCHDONE").index

            Dim pTrackCancel As ITrackCancel = New CancelTracker
            m_mousecursor.SetCursor(2)

            Dim statusBar As IStatusBar
            statusBar = m_app.StatusBar
            progressBar = statusBar.ProgressBar
            progressBar.Show()

            ' This is the selection count for the whole map. It can include non-point features,
            ' which are later counted but skipped.
            Dim sourceSelectLayer As Long = m_map.SelectionCount

            ' Leaving early still reaches Finally, which hides the progress bar that was just
            ' shown.
            If sourceSelectLayer = 0 Then
                exMessage = "Select at least one point feature and try again!"
                Exit Function
            End If
            ' The progress bar is configured and stepped only when more than one feature is
            ' selected.
            If sourceSelectLayer > 1 Then
                progressBar.MaxRange = sourceSelectLayer
                progressBar.MinRange = 0
                progressBar.Message = "Importing batch points.."
                progressBar.StepValue = 1
                progressBar.Position = 0
            End If

            m_mousecursor.SetCursor(2)

            Dim sMess As String
            sMess = "Importing batch points.."
            m_app.StatusBar.Message(0) = sMess

            Dim msgResult As Object
            Dim msg As String
            msg = "Snap the import points to stream (set SnapOn field)?"
            msg = msg & vbLf & "(Yes - SnapOn = 1, No - SnapOn = 0)"
            msgResult = MsgBox(msg, MsgBoxStyle.YesNo, m_caption)
            Dim nSnap As Integer
            ' One answer is applied to every imported point. Yes stores 1 in SNAPON and No stores
            ' 0.
            If msgResult = MsgBoxResult.Yes Then
                nSnap = 1
            Else
                nSnap = 0
            End If

            'get input layer from the map
            Dim pEnumFeature As IEnumFeature = m_map.FeatureSelection
            pEnumFeature.Reset()

            Dim pdataset As IDataset = pFC_output
            Dim pWSD As IWorkspace = pdataset.Workspace
            ' Registration and StartEditing happen before StartOperation, so every created feature
            ' belongs to one operation on the output workspace.
            m_utilsGen.Try2RegisterAsVersioned(pdataset, True)
            ApConfigWork.Editor.StartEditing(pWSD)
            ApConfigWork.Editor.StartOperation()

            Dim k As Long = 0
            Dim j As Long = 0
            Dim pFname As IFeature = pEnumFeature.Next
            ' k counts every selected feature visited, for the progress message. j counts only the
            ' points copied, and it numbers the default names.
            Do While Not pFname Is Nothing
                k = k + 1
                ' On cancel the operation is closed and editing is stopped without saving, which
                ' drops any points already created.
                If Not pTrackCancel.Continue Then
                    exMessage = "Operation cancelled!"
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(False)
                    Exit Function
                End If
                If pFname.Shape.GeometryType = esriGeometryType.esriGeometryPoint Then
                    j = j + 1
                    Dim pFeature As IFeature = pFC_output.CreateFeature
                    pFeature.Shape = pFname.ShapeCopy
                    ' A source field is copied only when FindField returns an index above zero.
                    ' Otherwise a default is used; for example, the third copied point gets
                    ' "BatchPoint3".
                    If pFname.Class.FindField("NAME") > 0 Then
                        pFeature.Value(NAMEIndex) = pFname.Value(pFname.Class.FindField("NAME"))
                    Else
                        pFeature.Value(NAMEIndex) = "BatchPoint" & j
                    End If
                    If pFname.Class.FindField("DESCRIPT") > 0 Then
                        pFeature.Value(DESCRIPTIndex) = pFname.Value(pFname.Class.FindField("DESCRIPT"))
                    Else
                        pFeature.Value(DESCRIPTIndex) = "BatchPoint" & j
                    End If
                    ' New points always start with BATCHDONE set to 0.
                    pFeature.Value(BATCHDONEIndex) = 0
                    pFeature.Value(SNAPONIndex) = nSnap                    ' set as selected by user
                    pFeature.Store()
                End If
                pFname = pEnumFeature.Next
                If sourceSelectLayer > 1 Then
                    progressBar.Step()
                    progressBar.Message = "Importing batch points.." & k & ".. Hit Esc to Cancel"
                End If
            Loop
            ' For example, 5 selected features of which 2 are points gives "2 feature(s) imported
            ' from the 5 feature(s) selected."
            exMessage = j & " feature(s) imported from the " & sourceSelectLayer & " feature(s) selected."

            ApConfigWork.Editor.StopOperation("")
            ' Edits are saved only on this successful path.
            ApConfigWork.Editor.StopEditing(True)
            progressBar.Hide()

        Catch ex As Exception
            ' Edits are discarded only when an edit session is active, since the exception may
            ' occur before StartEditing.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' The progress bar may still be Nothing if the exception happened before the status
            ' bar was read.
            If Not progressBar Is Nothing Then
                progressBar.Hide()
            End If
            m_activeview.Refresh()
        End Try
    End Function

End Class
