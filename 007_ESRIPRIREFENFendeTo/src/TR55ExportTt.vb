' Exports time-of-concentration inputs for subbasins and their longest flow paths into a new Excel
' workbook copied from a template, as an ArcMap toolbar command. OnClick checks that the document
' is saved and the configuration loads, then calls TR55ExportTtWp. That method asks the framework
' dialog to resolve the Subbasin and LongestFlowPath layers and hands them to TR55ExportTtWk.
' TR55ExportTtWk writes one column per subbasin, using cell positions read from the XML
' configuration, then runs a macro in the workbook. Errors travel back up as text in the shared
' ByRef exMessage, which OnClick shows in a message box.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Xml

<ComClass(TR55ExportTt.ClassId, TR55ExportTt.InterfaceId, TR55ExportTt.EventsId)> _
Public Class TR55ExportTt
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "D3030DB7-6FD8-417E-9A22-B32BA775AD8F"
    Public Const InterfaceId As String = "2CF01741-04A1-44B2-BBE2-6502EF01237D"
    Public Const EventsId As String = "2D586A38-9BA2-4447-B0CD-A4232941D24F"
#End Region

    ''' <summary>
    ''' These fields are filled in OnClick on every click, not in OnCreate, so they always reflect
    ''' the document and focus map that are current when the command runs.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String

#Region "Object Reference"
    Private m_utilsGen As New ApUtilsGen
#End Region

    ''' <summary>
    ''' Sets the command's display properties and help topic once, when ArcMap creates the command,
    ''' keeping the application hook for later clicks.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook

        'Set the Bitmap for the Tool Bar Button
        m_bitmap = Nothing

        'Set the Category
        m_category = HMSConfig.ToolsCategory
        m_caption = "TR55 Export to Excel"
        m_message = "TR55 Export to Excel"
        ' The command name joins category and caption with an underscore, so a different caption
        ' also gives a different command name.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        ' The return value is ignored here; OnClick calls initConfig again and cancels if it
        ' fails.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", apProgMgr.GetResString(ApKeyConstants.keyFuncParamHelpTopic), "", "")
        ' An empty configured help topic falls back to the caption, so the help anchor built later
        ' is never empty.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    ''' <summary>
    ''' Entry point for a click: validates state, then runs the export and reports the outcome
    ''' carried back in exMessage.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim exMessage As String
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            exMessage = ""
            ' The export writes into a folder next to the map document, so an unsaved document,
            ' which has no path yet, stops the command here.
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            m_mousecursor = New MouseCursor
            ' Cursor 2 is set before the long-running export begins; TR55ExportTtWk sets it again
            ' while it works.
            m_mousecursor.SetCursor(2)
            TR55ExportTtWp(exMessage)
            If exMessage <> "" Then
                ' Any non-empty message is shown, including the success text set at the end of the
                ' export, except the exact string "20000", which is passed over silently.
                If exMessage <> CStr(20000) Then
                    MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                    Exit Sub
                End If
            End If
            Exit Sub
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Describes the required layers and fields, lets the user confirm them through the framework
    ''' dialog, and passes the resolved layers to the worker method. Failures are reported through
    ''' exMessage and not thrown.
    ''' </summary>
    Private Sub TR55ExportTtWp(ByRef exMessage As String)

        Try

            Dim apLayers As New ApLayers
            Dim apLayer As ApLayer
            Dim apFlds As ApFields
            Dim apFld As ApField
            ' The Subbasin layer only requires HYDROID to exist; BASINLAG, LAGMETHOD and TC are
            ' declared with NotDefined, so their presence is left open to the framework.
            apLayer = apLayers.Create("Subbasin", True)
            apFlds = apLayer.Fields
            apFld = apFlds.Create("HYDROID", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("BASINLAG", ApField.ApFieldMustExist.NotDefined, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("LAGMETHOD", ApField.ApFieldMustExist.NotDefined, esriFieldType.esriFieldTypeString)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("TC", ApField.ApFieldMustExist.NotDefined, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)
            apLayer.Fields = apFlds
            apLayers.Add(apLayer, apLayer.TagName)

            ' Every LongestFlowPath field is declared as required, since the worker reads each one
            ' by name from the matched flow path feature.
            apLayer = apLayers.Create("LongestFlowPath", True)
            apFlds = apLayer.Fields
            apFld = apFlds.Create("DRAINID", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("SHSLOPEFPF", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("SHLENGTHFT", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("CONSHSLOPEFPF", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("CONSHLENGTHFT", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("CHSLOPEFPF", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("CHLENGTHFT", ApField.ApFieldMustExist.True, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName)
            apLayer.Fields = apFlds
            apLayers.Add(apLayer, apLayer.TagName)

            ' The dialog arguments are keyed by resource strings, so the framework finds each
            ' value by key rather than by position.
            Dim pDlgArgs As New dCollection
            pDlgArgs.Add(m_caption, apProgMgr.GetResString(ApKeyConstants.keyDlgCaption))
            ' The help link is the help file path plus a page anchor built from the topic, with
            ' spaces replaced by underscores; for example, the topic "TR55 Export to Excel"
            ' becomes the anchor "TR55_Export_to_Excel".
            pDlgArgs.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApKeyConstants.keyFuncParamHelpFile))
            pDlgArgs.Add(m_helpTopic, apProgMgr.GetResString(ApKeyConstants.keyFuncParamHelpTopic))
            pDlgArgs.Add(ApConfigBasic.ProgDebugLevel, apProgMgr.GetResString(ApKeyConstants.keyProgDebugLevel))
            pDlgArgs.Add(m_map.Name, apProgMgr.GetResString(ApKeyConstants.keyInputMapName))
            pDlgArgs.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApKeyConstants.keyFuncParamXmlNode))
            Dim pDC As dCollection
            ' The returned collection holds the resolved layers at index 0 and, when those are
            ' Nothing, an ApError at index 1.
            pDC = apProgMgr.GetApLayersByCollection(apLayers, pDlgArgs)
            If pDC Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            End If
            apLayers = pDC.GetValue(0)
            ' If neither layers nor an error come back, exMessage stays empty, so OnClick closes
            ' without showing any message.
            If apLayers Is Nothing Then
                Dim apError As ApError
                apError = pDC.GetValue(1)
                If Not apError Is Nothing Then
                    exMessage = apError.Message
                    Exit Sub
                End If
            Else
                TR55ExportTtWk(apLayers, exMessage)
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "TR55SegmentsWp")
        End Try

    End Sub


    ''' <summary>
    ''' Does the export and returns "0" on success or the error text, and also sets exMessage. Exits
    ''' that only set exMessage return Nothing. Layers chosen in the dialog supply the feature data,
    ''' while a second set of layers read from the XML supplies field names and target cells.
    ''' </summary>
    Public Function TR55ExportTtWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim nCnt As Long
        Dim pDataset As IDataset
        Dim apLayer, pLongestFlowpath As ApLayer
        Dim pFLayer As IFeatureLayer
        Dim pFClass As IFeatureClass
        Dim VB6FilePath As String
        Dim pFCursor, pIDFCursor As IFeatureCursor
        Dim pFeat, pIDFeat As IFeature
        Dim pField As ApField
        Dim nFldpos, nIDRow, nIDCol, nRow, nCol As Integer
        Dim oVal, oHydroID As Object
        Dim sFormat, sValue As String
        Dim pQFilter As IQueryFilter
        Dim pFSelection As IFeatureSelection
        Dim pSelSet As ISelectionSet
        Dim nSelCnt As Long
        Dim pStatusBar As IStatusBar
        Dim pProgressor As IStepProgressor
        Dim pPWorkspace As IWorkspace
        Dim pSTrackCancel As ITrackCancel
        Dim xlApp As Object
        Dim xlBook As Object
        Dim xlSheet As Object
        Dim sSheet As String
        Dim nID As String
        Dim sTableName As String
        Dim nTableNamePos As String
        Dim nGDBPathPos As String
        Dim sMxdNamePos As String
        Dim sMxdFullFileName As String
        Dim sDateString As String
        Dim sNewFileID As String
        Dim sfctemplatePath As String
        Dim nDataLayerPath As String
        Dim sWrkspcPath As String
        Dim sTableNameNew As String
        Dim SplitMXDFileNamePoaasition() As String
        Dim ApLayerFolderPath As XmlNode
        Dim apLayersNew As ApLayers
        Dim apLayerSubbasin As ApLayer
        Dim apLayerLongestFlowpath As ApLayer
        Dim apFld As ApField
        Dim sNew As String
        Dim blnWasEditing As Boolean = False

        Try
            ' The edit state is recorded before any work, so the error handler only ends an edit
            ' session that was not already active when the export began.
            If Not ApConfigWork.Editor Is Nothing Then blnWasEditing = (ApConfigWork.Editor.EditState = esriEditState.esriStateEditing)
            apLayer = apLayers.GetApLayerByTagName("Subbasin")
            pFLayer = apLayer.pLayer
            pFClass = pFLayer.FeatureClass
            apLayer.Fields.UpdateFieldsIndex(pFClass)
            ' The flow path feature class is later searched once per subbasin, by DRAINID.
            pLongestFlowpath = apLayers.GetApLayerByTagName("LongestFlowpath")
            Dim pFLayerLongestFlowpath As IFeatureLayer = pLongestFlowpath.pLayer
            Dim pFClassLongestFlowpath As IFeatureClass = pFLayerLongestFlowpath.FeatureClass
            Dim pDatasetLongestFlowpath As IGeoDataset = pFClassLongestFlowpath
            pLongestFlowpath.Fields.UpdateFieldsIndex(pFClassLongestFlowpath)

            pField = apLayer.Fields.GetApFieldByTagName("HYDROID")
            pDataset = pFClass
            pPWorkspace = pDataset.Workspace

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "TR55 flow path segment parameters exporting.."

            nCnt = 0
            pSTrackCancel = New CancelTracker
            m_mousecursor.SetCursor(2)

            VB6FilePath = apProgMgr.pUtils.GetMxdPath(m_app)
            ' A single trailing backslash is ensured, so appending "XLSFiles\" always forms a
            ' subfolder of the map document's folder.
            VB6FilePath = IIf(Right(VB6FilePath, 1) = "\", VB6FilePath, VB6FilePath & "\")
            nDataLayerPath = VB6FilePath & "XLSFiles\"

            MakeSureDirectoryPathExists(nDataLayerPath)
            ' The worksheet name defaults to "Tc" when the configuration gives none.
            sSheet = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "XLSWorkSheet", "", "")
            sSheet = IIf(sSheet = "", "Tc", sSheet)
            ' Each cell setting is a "row,column" pair that is split here and converted with CInt
            ' when used. An IDCell of "2,3" puts the first subbasin's HydroID in row 2, column 3.
            nID = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "IDCell", "", "")
            Dim SplitID() As String
            SplitID = Split(nID, ",")

            sTableName = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "CountCell", "", "")
            Dim SplitCount() As String
            SplitCount = Split(sTableName, ",")

            nTableNamePos = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "TableNameCell", "", "")
            Dim SplitTableName() As String
            SplitTableName = Split(nTableNamePos, ",")

            nGDBPathPos = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "DatabasePathCell", "", "")
            Dim SplitGDBpaths() As String
            SplitGDBpaths = Split(nGDBPathPos, ",")

            sMxdNamePos = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "MXDPathCell", "", "")
            Dim SplitMXDNamePos() As String
            SplitMXDNamePos = Split(sMxdNamePos, ",")

            sfctemplatePath = m_hmsFunctions.GetXLSTemplateLocation

            'NEW XLS file created from the template
            sDateString = Now.ToString("yyyyMMddHHmmss")
            sNewFileID = m_utilsGen.GetUniqueName("Tc_" & sDateString, nDataLayerPath)
            sNewFileID = sNewFileID & ".xls"

            ApLayerFolderPath = apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "TR55ExportTt", "ApLayers", "", "")

            If ApLayerFolderPath Is Nothing Then
                exMessage = "No layers defined in the XML for TR55 export function"
                Exit Function
            End If

            ' This second set of layers comes from the XML node "ApLayers". Its fields carry the
            ' R, C and Format settings that place each value in the sheet.
            apLayersNew = apProgMgr.GetApLayers(ApLayerFolderPath, "TagName")
            sWrkspcPath = pDataset.Workspace.PathName
            sTableNameNew = pDataset.Name

            apLayerSubbasin = apLayersNew.GetApLayerByTagName("Subbasin")
            If apLayerSubbasin Is Nothing Then
                exMessage = "ApLayer: Subbasin is not found."
                Exit Function
            End If

            apLayerLongestFlowpath = apLayersNew.GetApLayerByTagName("LongestFlowpath")
            If apLayerLongestFlowpath Is Nothing Then
                exMessage = "ApLayer: LongestFlowpath is not found."
                Exit Function
            End If

            ' Excel is bound late through COM, so a failed CreateObject is taken to mean Excel is
            ' not installed.
            Try
                xlApp = CreateObject("Excel.Application")
            Catch ex As Exception
                exMessage = "Microsoft Excel is not installed."
                Exit Function
            End Try
            xlApp.Visible = True
            xlBook = xlApp.Workbooks.Open(sfctemplatePath)
            Try
                ' SaveAs switches the open workbook to the new file, so every cell written after
                ' this goes into the copy and not into the template.
                xlBook.SaveAs(nDataLayerPath & sNewFileID)
            Catch ex As Exception
                exMessage = ex.Message
                sNew = exMessage
                TR55ExportTtWk = sNew
                Exit Function
            End Try
            xlSheet = xlBook.Sheets.Item(sSheet)
            xlSheet.Activate()

            pStatusBar = m_app.StatusBar
            pFSelection = pFLayer
            pSelSet = pFSelection.SelectionSet
            nSelCnt = pSelSet.Count
            ' With nothing selected, every subbasin is exported; otherwise only the selected
            ' features are, and nSelCnt follows suit.
            If nSelCnt = 0 Then
                pFCursor = pFClass.Search(Nothing, False)
                nSelCnt = pFClass.FeatureCount(Nothing)
            Else
                pSelSet.Search(Nothing, False, pFCursor)
            End If

            pProgressor = pStatusBar.ProgressBar
            pProgressor.Show()
            ' The progress bar is set up only when more than one feature is processed; the same
            ' check guards each step in the loop.
            If nSelCnt > 1 Then
                pProgressor.MaxRange = nSelCnt
                pProgressor.MinRange = 0
                pProgressor.Message = "TR55 flow path parameters exporting for " & apLayerSubbasin.Name & " [" & apLayerLongestFlowpath.Name & "] ...."
                pProgressor.StepValue = 1
                pProgressor.Position = 0
            End If

            pQFilter = New QueryFilter

            pFeat = pFCursor.NextFeature
            nCnt = 0
            ' Each pass writes one subbasin into its own column: the configured base column plus
            ' nCnt. With C=3, the third feature (nCnt=2) goes to column 5.
            Do Until pFeat Is Nothing
                ' On cancel the function leaves at once; the Finally block still releases the
                ' Excel and cursor objects.
                If pSTrackCancel.Continue = False Then
                    Exit Function
                End If

                For Each apFld In apLayerSubbasin.Fields.Values
                    ' Each field's additional parameters are requested with ";" and "=" as
                    ' arguments, and the R, C and Format values are read from the result.
                    With apFld.GetAdditionalParams("", ";", "=", False)
                        sValue = .GetValueString("R", "")
                        If IsNumeric(sValue) Then
                            nRow = CInt(sValue)
                        End If
                        If nCnt = 0 Then
                            sValue = .GetValueString("C", "")
                            If IsNumeric(sValue) Then
                                nCol = CInt(sValue)
                            End If
                        Else
                            sValue = .GetValueString("C", "")
                            If IsNumeric(sValue) Then
                                nCol = CInt(sValue)
                            End If
                            nCol = nCol + nCnt
                        End If

                        nFldpos = pFeat.Fields.FindField(apFld.Name)
                        If nFldpos > 0 Then
                            oVal = pFeat.Value(nFldpos)
                            If Not IsDBNull(oVal) Then
                                ' A row or column of 0 means the field has no target cell, so it
                                ' is skipped.
                                If Not (nRow = 0) And Not (nCol = 0) Then
                                    sFormat = .GetValueString("Format", "")
                                    xlSheet.Cells(nRow, nCol) = Format(oVal, sFormat)
                                End If
                            End If
                        End If
                    End With
                Next

                ' A HydroID is required to find the matching flow path and to head the column, so
                ' a null value ends the export.
                oHydroID = apProgMgr.pUtils.GetHydroID(pFeat, "HYDROID")

                If IsDBNull(oHydroID) = True Then
                    exMessage = "Null value found for HydroID field in " & apLayer.Name & "!"
                    Exit Function
                End If

                nIDRow = CLng(SplitID(0))
                If nCnt = 0 Then
                    nIDCol = CInt(SplitID(1))
                Else
                    nIDCol = CInt(SplitID(1))
                    nIDCol = nIDCol + nCnt
                End If

                ' The HydroID heads the subbasin's column and is written as a whole number.
                xlSheet.Cells(nIDRow, nIDCol) = Format(CInt(oHydroID), 0)

                ' The link between subbasin and flow path is DRAINID equal to HYDROID, so HydroID
                ' 17 gives "DRAINID=17". Only the first matching flow path is read.
                pQFilter.WhereClause = "DRAINID=" & oHydroID
                pIDFCursor = pFClassLongestFlowpath.Search(pQFilter, False)

                pIDFeat = pIDFCursor.NextFeature

                If Not pIDFeat Is Nothing Then
                    For Each apFld In apLayerLongestFlowpath.Fields.Values
                        With apFld.GetAdditionalParams("", ";", "=", False)
                            sValue = .GetValueString("R", "")
                            If IsNumeric(sValue) Then
                                nRow = CInt(sValue)
                            End If

                            sValue = .GetValueString("C", "")
                            If IsNumeric(sValue) Then
                                nCol = CInt(sValue)

                                ' Flow path values are shifted by the same nCnt, so they sit in
                                ' the same column as their subbasin.
                                If nCnt <> 0 Then
                                    nCol = nCol + nCnt
                                End If
                                nFldpos = pIDFeat.Fields.FindField(apFld.Name)

                                If nFldpos > 0 Then
                                    oVal = pIDFeat.Value(nFldpos)
                                    If Not IsDBNull(oVal) Then
                                        If Not (nRow = 0) And Not (nCol = 0) Then
                                            sFormat = .GetValueString("Format", "")
                                            xlSheet.Cells(nRow, nCol) = Format(oVal, sFormat)
                                        End If
                                    End If
                                End If
                            End If
                        End With
                    Next
                End If

                ' The per-subbasin cursor is released on every pass, so cursors do not pile up
                ' over large layers.
                If Not pIDFCursor Is Nothing Then
                    Marshal.ReleaseComObject(pIDFCursor)
                    pIDFCursor = Nothing
                End If
                nCnt = nCnt + 1
                If nSelCnt > 1 Then
                    pProgressor.Step()
                    pProgressor.Message = "TR55 flow path parameters exporting for " & apLayerSubbasin.Name & " [" & apLayerLongestFlowpath.Name & "]  nCnt=" & nCnt & " ... Hit Esc to Cancel"
                End If
                pFeat = pFCursor.NextFeature
            Loop

            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            If Not pProgressor Is Nothing Then
                pProgressor.Hide()
                pProgressor = Nothing
            End If

            ' The summary cells are written after the loop, so the count cell holds nCnt, the
            ' number of subbasins written.
            xlSheet.Cells(CInt(SplitTableName(0)), CInt(SplitTableName(1))) = apLayer.Name

            xlSheet.Cells(CInt(SplitGDBpaths(0)), CInt(SplitGDBpaths(1))) = pPWorkspace.PathName

            xlSheet.Cells(CInt(SplitCount(0)), CInt(SplitCount(1))) = Format(nCnt, 0)

            sMxdFullFileName = apProgMgr.pUtils.GetMxdFullName(m_app)

            ' Only the last backslash-separated part of the map document path, its file name, goes
            ' into the sheet.
            SplitMXDFileNamePoaasition = Split(sMxdFullFileName, "\")

            xlSheet.Cells(CInt(SplitMXDNamePos(0)), CInt(SplitMXDNamePos(1))) = SplitMXDFileNamePoaasition(SplitMXDFileNamePoaasition.Length - 1)

            Try
                ' Excel's Run takes "Workbook!Module.Macro", so this runs the TR55Copy macro
                ' inside the newly saved workbook; a failure is returned as text.
                xlApp.Run(sNewFileID & "!TR55Copy.TR55Copy")
            Catch ex As Exception
                exMessage = ex.Message
                sNew = exMessage
                TR55ExportTtWk = sNew
                Exit Function
            End Try
            sNew = "0"

            exMessage = m_caption & " successfully completed."

        Catch ex As Exception
            ' If an edit session begun during the export is active when an error occurs, its
            ' operation is stopped and editing ends without saving edits.
            If Not blnWasEditing AndAlso ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ' The edit operation is stopped first and editing then ends with False, so nothing
                ' made during the failed export is saved.
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            ' The full exception text, stack included, is returned, not just the message.
            exMessage = ex.ToString
            sNew = exMessage
            TR55ExportTtWk = sNew
            Exit Function

        Finally
            ' Excel references are only released, never closed, so Excel stays open and visible
            ' with the new workbook for the user.
            If Not xlSheet Is Nothing Then
                Marshal.ReleaseComObject(xlSheet)
                xlSheet = Nothing
            End If
            If Not xlBook Is Nothing Then
                Marshal.ReleaseComObject(xlBook)
                xlBook = Nothing
            End If
            If Not xlApp Is Nothing Then
                Marshal.ReleaseComObject(xlApp)
                xlApp = Nothing
            End If
            If Not pProgressor Is Nothing Then
                pProgressor.Hide()
            End If
            If Not pFCursor Is Nothing Then
                Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pIDFCursor Is Nothing Then
                Marshal.ReleaseComObject(pIDFCursor)
                pIDFCursor = Nothing
            End If
            If Not pDataset Is Nothing Then
                Marshal.ReleaseComObject(pDataset)
                pDataset = Nothing
            End If
            If Not pPWorkspace Is Nothing Then
                Marshal.ReleaseComObject(pPWorkspace)
                pPWorkspace = Nothing
            End If
            ' The view is refreshed on every exit path, including cancel and errors.
            m_activeview.Refresh()
        End Try
        Return sNew
    End Function

End Class
