' Gathers shared helpers for an ArcMap utilities extension: constant key and node names, ListView
' filling from hashtables and geodatabase cursors, help-file opening, unique integer ID
' assignment, copying of function-configuration XML nodes between application nodes, and export of
' layers, tables and cursors to Excel through late-bound COM automation. Many methods reach the
' program manager through ApConfigWork rather than keeping state of their own. Excel export runs
' from ExportApLayers2Excel, which merges per-layer parameters with GetHtParamsLocal, into
' ExportFeatureLayer2Excel or ExportTable2Excel and then ExportCursor2Excel, which places cells
' using GetExcelParams and GetFormat. ListViewResetWithICursor builds the columns that
' ListViewFillWithICursor then fills, and OpenHelpGeneral picks a config node before calling
' OpenHelpFile.
Imports System.Xml
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Apart from the Shared constants and methods, only GetRowIndex and GetColIndex are instance
''' members, so nearly everything here is called on the class itself without creating an object.
''' </summary>
Public Class ApConfigUtils
    Inherits ApConfig
#Region "Global Constants"

    Public Const CB_SETDROPPEDWIDTH As Integer = 352
    ''' <summary>
    ''' ShowConfigInfo prints this name and also passes it to ApConfig.ConfigNodeName to report the
    ''' node name derived from it.
    ''' </summary>
    Public Const ConfigFileName As String = "ApUtilitiesConfig.xml"
    ''' <summary>
    ''' These two values match the L_CLASS markers named in the CopyConfigNodes parameter notes for
    ''' the source and the target application nodes.
    ''' </summary>
    Public Const K_AppS As String = "APPS"
    Public Const K_AppT As String = "APPT"

    Public Const ApFrameworkProgID As String = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
    Public Const g_HelpFileName As String = "ArcHydro.chm"
    Public Const K_NodeNameLayer As String = "ApLayer"
    Public Const K_NodeNameLayers As String = "ApLayers"

    Public Const BandAddEdit As String = "Add/Edit"
#Region "Menu Items"
    Public Const MenuItem_Add As String = "Add"
    Public Const MenuItem_Edit As String = "Edit"
    Public Const MenuItem_Delete As String = "Delete"
    Public Const MenuItem_CopyNameValue As String = "CopyNameValue"
    Public Const MenuItem_EditAttributes As String = "EditAttributes"
    Public Const MenuItem_EditText As String = "EditText"
    Public Const MenuItem_InsertNode As String = "InsertNode"
    Public Const MenuItem_ShowText As String = "ShowText"
    Public Const MenuItem_Save2File As String = "SaveToFile"
    Public Const MenuItem_ToLower As String = "ToLower"
    Public Const MenuItem_ToUpper As String = "ToUpper"
    Public Const MenuItem_Copy As String = "Copy"
    Public Const MenuItem_Paste As String = "Paste"

#End Region
    Public Const K_ApCatName As String = "ApUtilities"
    Public Const ApUtilitiesName As String = "ApUtilities"
    Public Const K_HydroConfigName As String = "HydroConfig"
    ''' <summary>
    ''' Table and field names for unique-ID bookkeeping; AssignHydroID passes LayerKeyFieldName to
    ''' CreateUniqueIdTables, while the two table names it passes come from ApConfigWork instead of
    ''' these constants.
    ''' </summary>
    Public Const HydroIDTableName As String = "APUNIQUEID"
    Public Const LayerKeyTableName As String = "LAYERKEYTABLE"
    Public Const HydroIDFieldName As String = "LASTID"
    Public Const LayerKeyFieldName As String = "LAYERKEY"
    Public Const LayerNameFieldName As String = "LAYERNAME"
    Public Const IDFldName As String = "IDFLDNAME"
    Public Const IDNameFieldName As String = "IDNAME"
    Public Const IDTypeFieldName As String = "IDTYPE"
    Public Const K_FunctionS As String = "FunctionS"
    Public Const K_FunctionDatasetS As String = "FDS"
    'Export to Excel Constants
    Public Const K_ExcelFileLocation As String = "EXCELFILELOCATION"
    ''' <summary>
    ''' Three groups share this block: EXCELFILELOCATION, EXCELWORKSHEET, EXPORTFIELDNAME, RECINDEX,
    ''' EXCELVISIBLE, FLDASROW, DOSAVEAS and CODE2RUN are looked up in the export parameter
    ''' hashtable; FORMAT, FLDINDEX, ROW and COL are read from a field's additional params by
    ''' GetExcelParams; MDBPATH, LAYERNAME, RECCNT, SAVEDFILE and MXDPATH are field tag names whose
    ''' values the export code fills in.
    ''' </summary>
    Public Const K_ExcelWorksheet As String = "EXCELWORKSHEET"
    Public Const K_ExportFieldName As String = "EXPORTFIELDNAME"
    Public Const K_KeyField As String = "KEYFIELD"
    Public Const K_FldIndex As String = "FLDINDEX"
    Public Const K_RecIndex As String = "RECINDEX"
    Public Const K_ExcelVisible As String = "EXCELVISIBLE"
    Public Const K_Row As String = "ROW"
    Public Const K_Col As String = "COL"
    Public Const K_Format As String = "FORMAT"
    Public Const K_FldAsRow As String = "FLDASROW"
    Public Const K_DoSaveAs As String = "DOSAVEAS"
    Public Const K_Code2Run As String = "CODE2RUN"
    Public Const K_MDBPath As String = "MDBPATH"
    ''' <summary>
    ''' Same text as LayerNameFieldName; ExportApLayers2Excel uses it as a tag name and stores the
    ''' dataset name in the matching field.
    ''' </summary>
    Public Const K_LyrName As String = "LAYERNAME"
    ''' <summary>
    ''' ExportCursor2Excel writes the record count passed to it into the field carrying this tag
    ''' before any rows are read.
    ''' </summary>
    Public Const K_RecCnt As String = "RECCNT"
    Public Const K_SavedFile As String = "SAVEDFILE"
    Public Const K_MXDPath As String = "MXDPATH"
#End Region


#Region "FUN constants"

    Public Const FUN_ExportToExcel As String = "ExportToExcel"
    Public Const FUN_FunctionConfig As String = "ApFunctionConfig"
    Public Const FUN_CreateUniqueIDTable As String = "CreateUniqueIDTable"
    Public Const FUN_TransferFieldValues As String = "TransferFieldValues"

    ''' <summary>
    ''' CopyConfigNodes joins these element names into a path of the form
    ''' .../ApFunctionConfigs/ApFunctionConfig[predicate]/ApFunctionDatasets/ApFunctionDataset[predicate],
    ''' and writes ActiveNode as an attribute on the two container nodes it passes through.
    ''' </summary>
    Public Const K_ApFunctionConfigs As String = "ApFunctionConfigs"
    Public Const K_ApFunctionConfig As String = "ApFunctionConfig"
    Public Const K_ApFunctionDatasets As String = "ApFunctionDatasets"
    Public Const K_ApFunctionDataset As String = "ApFunctionDataset"
    Public Const K_ActiveNode As String = "ActiveNode"
    Public Shared K_AttrStart As String = "[@"
    Public Shared K_AttrEnd As String = "']"
#End Region

#Region "ApUtilities Configs"
    ''' <summary>
    ''' Rebuilds the list from scratch: clears columns and items, adds an optional index column plus
    ''' a name and a value column sized as fractions of the control width, then adds one row per
    ''' hashtable key with the value as a subitem and an optional Tag. For a 400-pixel list with
    ''' both fractions at 0.5 the name and value columns get 200 pixels each. Every exception is
    ''' swallowed, so a failure part way leaves a partly filled list with no message.
    ''' </summary>
    Public Shared Sub PopulateListView(ByVal lv As ListView, ByVal htParams As Hashtable, Optional ByVal NameHeader As String = "NAME", Optional ByVal ValueHeader As String = "VALUE", Optional ByVal NamePercent As Double = 0.5, Optional ByVal valuePercent As Double = 0.5, Optional ByVal bWithIndex As Boolean = False, Optional ByVal OrderList As ArrayList = Nothing, Optional ByVal htTags As Hashtable = Nothing)
        Dim i As Integer
        Try
            lv.Columns.Clear()
            lv.Items.Clear()
            lv.HeaderStyle = ColumnHeaderStyle.Clickable ' change system show button look
            If bWithIndex Then
                ' The index column takes a tenth of the width on top of the two percentage
                ' columns, so with both at 0.5 the columns together are wider than the control.
                lv.Columns.Add("IDX", CInt(lv.Width / 10), HorizontalAlignment.Left)
            End If
            lv.Columns.Add(NameHeader, CInt(lv.Width * NamePercent), HorizontalAlignment.Left) '2 columns
            lv.Columns.Add(ValueHeader, CInt(lv.Width * valuePercent), HorizontalAlignment.Left)
            Dim sKey As String
            Dim lvitem As ListViewItem
            ' The order list is honoured only when its count equals the hashtable's count; only
            ' counts are compared, not keys. Otherwise rows follow the Hashtable's own enumeration
            ' order, which is not insertion order.
            If Not OrderList Is Nothing AndAlso OrderList.Count = htParams.Count Then 'populate in order
                For Each sKey In OrderList
                    ' The counter is raised before use, so rows are numbered from 1; in index mode
                    ' that number becomes the item text and the key moves to the first subitem.
                    i += 1
                    If bWithIndex Then
                        lvitem = lv.Items.Add(i)
                        lvitem.SubItems.Add(sKey)
                    Else
                        lvitem = lv.Items.Add(sKey)
                    End If
                    lvitem.SubItems.Add(ApConfigBasic.HashtableGetValue(htParams, sKey, Nothing, True).ToString)
                    If Not htTags Is Nothing Then
                        Try
                            ' A Hashtable indexer returns Nothing for a missing key instead of
                            ' throwing, so an absent tag simply leaves the row untagged.
                            lvitem.Tag = htTags(sKey)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            Else
                For Each sKey In htParams.Keys
                    i += 1
                    If bWithIndex Then
                        lvitem = lv.Items.Add(i)
                        lvitem.SubItems.Add(sKey)
                    Else
                        lvitem = lv.Items.Add(sKey)
                    End If
                    lvitem.SubItems.Add(ApConfigBasic.HashtableGetValue(htParams, sKey, Nothing, True).ToString)
                    If Not htTags Is Nothing Then
                        Try
                            lvitem.Tag = ApConfigBasic.HashtableGetValue(htTags, sKey, Nothing, True)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
            ' Selecting the first row and focusing the list lets callers read a current selection
            ' right after the fill.
            If lv.Items.Count > 0 Then
                lv.Items(0).Selected = True
                lv.Focus()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resolves the help file for a configuration node and opens it with the viewer matching its
    ''' extension. The name comes from the manager; when it does not already contain the configured
    ''' DLL folder, that folder is put in front. A name ending in .hlp is switched to .CHM first.
    ''' For DllPath "C:\Tools" and name "Guide.hlp" the result is "C:\Tools\Guide.CHM", opened with
    ''' HtmlHelp when no topic is given or through pUtils.OpenHelpFile when one is.
    ''' </summary>
    Public Shared Sub OpenHelpFile(ByVal pProgMgr As ApProgworkMgr, ByVal sConfigName As String, Optional ByVal sHelpTopic As String = "", Optional ByVal hwnd As Long = 0)
        If Not pProgMgr Is Nothing Then
            Dim sHelpFileName As String = pProgMgr.GetHelpFileName(sConfigName)
            Dim sPath As String = pProgMgr.GetProgramParam(sConfigName, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_DllPath), "")
            ' Forces a trailing backslash; an empty DllPath therefore becomes "\", and any name
            ' containing a backslash is then treated as already holding its folder.
            sPath = CStr(IIf(Right(sPath, 1) = "\", sPath, sPath & "\"))
            ' This is a containment test, not a prefix test: the name is left alone when the
            ' folder text appears anywhere in it, compared without case.
            If InStr(UCase(sHelpFileName), UCase(sPath)) = 0 Then 'help file name only
                sHelpFileName = sPath & sHelpFileName    'help file includes path.
            End If
            ' Only a trailing .HLP triggers the rewrite, but Replace with count -1 and text
            ' comparison then changes every ".hlp" in the string, including any inside folder
            ' names.
            If Right(Trim(UCase(sHelpFileName)), 4) = ".HLP" Then
                sHelpFileName = Replace(sHelpFileName, ".HLP", ".CHM", 1, -1, CompareMethod.Text)
            End If
            ' After the rewrite, a name ending in .HLP cannot reach the WinHelp branch; that
            ' branch is taken only when ".HLP" occurs earlier in the name and no ".CHM" appears at
            ' all.
            If InStr(UCase(sHelpFileName), ".CHM") > 0 Then
                Dim e As Long
                If Trim(sHelpTopic) <> "" Then
                    pProgMgr.pUtils.OpenHelpFile(0, sHelpFileName, sHelpTopic, "")
                Else
                    ' The HtmlHelp return value is stored in e and not examined afterwards.
                    e = ApConfigG.HtmlHelp(0, sHelpFileName, 0, 0)
                End If
            ElseIf InStr(UCase(sHelpFileName), ".HLP") > 0 Then
                ApConfigBasic.WinHelpSearch(hwnd, sHelpFileName, 261, sHelpTopic)
            Else
                ' Any other kind of file is handed to the shell's default handler for its type
                ' with the "open" verb.
                ApConfigBasic.ShellExecute(hwnd, "open", sHelpFileName, vbNullString, vbNullString, 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the child nodes of the configuration root except the default node, lets the user
    ''' choose one when there are several, takes the only one when there is exactly one, and opens
    ''' that node's help through OpenHelpFile. When there are none, or the user cancels, nothing
    ''' opens.
    ''' </summary>
    Public Shared Sub OpenHelpGeneral(ByVal pProgMgr As ApProgworkMgr, Optional ByVal sHelpTopic As String = "", Optional ByVal hwnd As Long = 0)
        Dim sNode As String = ""
        Dim sExtensionName As String
        Dim pNode As XmlNode
        Dim strSubNode As String
        Dim pSubNodeCol As XmlNodeList
        Dim pSubNode As XmlNode
        ' Starting as an empty array gives UBound -1, so the zero-candidate case falls through
        ' both tests below without opening anything.
        Dim strConfigNodes() As String = {}
        strSubNode = pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName)
        Dim pDoc As XmlDocument = Nothing
        pNode = pProgMgr.XMLMgr.GetNodeByName(strSubNode, pDoc)
        If Not pNode Is Nothing Then
            sExtensionName = pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_DefaultNodeName)
            pSubNodeCol = pNode.ChildNodes
            If Not pSubNodeCol Is Nothing Then
                Dim pListDialog As IListDialog = New ListDialog
                Dim k As Integer = 0
                For Each pSubNode In pSubNodeCol
                    If Not pSubNode.Name = sExtensionName Then
                        ' The array and the dialog are filled in step, so the dialog's Choice
                        ' index maps straight back into strConfigNodes.
                        ReDim Preserve strConfigNodes(k)
                        strConfigNodes(k) = pSubNode.Name
                        pListDialog.AddString(pSubNode.Name)
                        k = k + 1
                    End If

                Next 'sub node
                ' With two or more candidates the user must pick one; cancelling leaves sNode
                ' empty and the final test skips the help call.
                If strConfigNodes.Length > 1 Then
                    If pListDialog.DoModal("Select a Node to set target location.", 0, pProgMgr.pApp.hWnd) = True Then
                        sNode = strConfigNodes(pListDialog.Choice)
                    Else
                        sNode = ""
                    End If
                Else
                    ' Exactly one candidate is used directly without showing the dialog.
                    If UBound(strConfigNodes) = 0 Then
                        sNode = strConfigNodes(0)
                    End If
                End If
                If sNode <> "" Then
                    OpenHelpFile(pProgMgr, sNode, sHelpTopic, hwnd)
                End If
            End If
        End If
        pSubNodeCol = Nothing
    End Sub

    ''' <summary>
    ''' True only when the text is numeric and lies within the inclusive range: with dMin 0 and dMax
    ''' 10, "10" passes while "10.5" and "abc" fail. IsNumeric and CDbl follow the current culture's
    ''' number format.
    ''' </summary>
    Public Shared Function ChkInputRange(ByVal strIn As String, ByVal dMin As Double, ByVal dMax As Double) As Boolean
        Dim retValue As Boolean = True
        If Not IsNumeric(strIn) Then
            retValue = False
        Else
            Dim d As Double = CDbl(strIn)
            If d < dMin Or d > dMax Then
                retValue = False
            End If
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Only key code 13 (Enter) has an effect here: it queues a Tab keystroke with SendKeys, moving
    ''' focus the way Tab would.
    ''' </summary>
    Public Shared Sub VerifyTextboxEntry(ByVal KeyAscii As Integer)
        If KeyAscii = 13 Then
            SendKeys.Send("{tab}")
            KeyAscii = 0
        Else
            KeyAscii = 0
        End If
    End Sub

    ''' <summary>
    ''' KeyAscii is ByRef, so the caller sees the change: Backspace and codes 48 to 57 (the digits 0
    ''' to 9) pass unchanged and every other code is set to 0 for the caller to discard. A decimal
    ''' point (46) or minus sign (45) is therefore rejected too.
    ''' </summary>
    Public Shared Sub VerifyDigit(ByRef KeyAscii As Integer)
        ' Make sure user enters numeric key in text box
        If KeyAscii <> Keys.Back Then
            If KeyAscii < 48 Or KeyAscii > 57 Then
                KeyAscii = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the ListView and adds one column per heading, returning the number of columns added.
    ''' When no headings are given and a cursor is, headings come from every field that is neither
    ''' blob nor geometry, keyed and valued by the field name. These headings stay local because
    ''' dHeaders is ByVal; ListViewFillWithICursor applies the same field filter itself when given
    ''' no headings, so its cells line up with these columns.
    ''' </summary>
    Public Shared Function ListViewResetWithICursor(ByVal lvReport As ListView, ByVal pCursor As ICursor, Optional ByVal dHeaders As dCollection = Nothing) As Integer
        '---------------------------------------------------------------------------------
        'Purpose:	Creates the column headings in the listview
        '---------------------------------------------------------------------------------
        Dim j As Integer
        Dim nCol As Integer
        Dim fColwidth As Single
        Dim bHasTableFields As Boolean
        Dim strColHeading As String
        Dim i As Long
        Dim pFields As IFields
        Dim pField As IField

        Try
            If pCursor Is Nothing Then
                bHasTableFields = False
            Else
                bHasTableFields = True
            End If
            If dHeaders Is Nothing Then
                If bHasTableFields Then
                    pFields = pCursor.Fields
                    ' nCol is the full field count taken before blob and geometry fields are
                    ' filtered out, so the width is shared among more columns than are added.
                    nCol = pFields.FieldCount
                    dHeaders = New dCollection
                    For i = 0 To pFields.FieldCount - 1
                        pField = pFields.Field(CInt(i))
                        Dim iFType As Integer = pField.Type
                        If Not iFType = esriFieldType.esriFieldTypeBlob And Not iFType = esriFieldType.esriFieldTypeGeometry Then
                            dHeaders.Add(pField.Name, pField.Name)
                        End If
                    Next
                End If
            Else
                nCol = dHeaders.Count
            End If
            ' A zero count is replaced by 2 so the width division below never divides by zero.
            If nCol = 0 Then
                nCol = 2
            End If

            ' Width is split evenly after a 5-pixel margin: a 405-pixel list with 5 fields, one of
            ' them geometry, gets four columns of 80 pixels each.
            fColwidth = CSng((lvReport.Width - 5) / nCol)
            j = 0
            '--------------Initialize table---------------
            ' Clear table
            With lvReport
                ' Clear removes items and columns before any heading is read; when both cursor and
                ' dHeaders are Nothing the loop below throws, so the list ends empty, an error box
                ' appears and 0 is returned.
                .Clear()
                .Columns.Clear()
                .GridLines = True
                .View = System.Windows.Forms.View.Details
                ' Headings are the collection's values, while ListViewFillWithICursor locates
                ' fields by its keys; a caller can therefore show aliases as headings while
                ' matching on field names.
                For Each strColHeading In dHeaders.ReturnValues
                    .Columns.Add(strColHeading, CInt(fColwidth), HorizontalAlignment.Left)
                    j += 1
                Next
            End With
        Catch Ex As Exception
            MsgBox("ListViewResetWithICursor:" & Ex.Message)
        End Try
        Return j
    End Function

    ''' <summary>
    ''' Builds a text report of the unique-ID manager and the configuration and shows it through
    ''' pUtils.ShowMsgBox. The Editor extension is found by its ProgID, and the UniqueIDMgr
    ''' extension is then found inside the editor; without the editor a message box is shown and the
    ''' report continues with the remaining lines. Any exception ends the routine silently.
    ''' </summary>
    Public Shared Sub ShowConfigInfo()
        Dim helpObject As UID = New UIDClass
        Dim helpObject2 As UID = New UIDClass
        Dim helpEditor As IEditor
        Dim xUIDEx As ApUniqueIDMgrExt.UniqueIDMgr
        Dim sMsg As String = ""
        Try
            Dim inApp As IApplication = ApConfigWork.pApProgMgr.pApp
            helpObject.Value = "esriEditor.Editor"
            helpEditor = CType(inApp.FindExtensionByCLSID(helpObject), IEditor)
            If helpEditor Is Nothing Then
                MsgBox("Could not find the editor.", MsgBoxStyle.OkOnly, "Function Configuration")
            Else
                helpObject2.Value = "ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr"
                xUIDEx = CType(helpEditor.FindExtension(helpObject2), ApUniqueIDMgrExt.UniqueIDMgr)
                ' The executable paths and configuration reports of both the extension and its
                ' UniqueIDServer are included only when the extension is found.
                If Not xUIDEx Is Nothing Then
                    sMsg = "pUniqueIDExt.GetExePath=" & xUIDEx.GetExePath
                    sMsg = sMsg & vbCrLf & "pApUIDGen.GetExePath=" & xUIDEx.UniqueIDServer.GetExePath
                    sMsg = sMsg & vbCrLf & vbCrLf & "ApUniqueIDMgrExt.GetConfigReport: " & vbCrLf & xUIDEx.GetConfigReport
                    sMsg = sMsg & vbCrLf & vbCrLf & "ApUIDGen.GetConfigReport: " & vbCrLf & xUIDEx.UniqueIDServer.GetConfigReport
                End If
            End If
            sMsg = sMsg & vbCrLf & vbCrLf & "ApUtilities.AppPath=" & ApConfig.AppPath
            sMsg = sMsg & vbCrLf & "ExePath=" & ApConfig.getExePath
            sMsg = sMsg & vbCrLf & "ConfigFileName=" & ConfigFileName
            sMsg = sMsg & vbCrLf & "ConfigNodeName("")=" & ApConfig.ConfigNodeName("")
            sMsg = sMsg & vbCrLf & "ConfigNodeName(ApConfigUtils.ConfigNodeName(""ApUtilitiesConfig.xml"")=" & ApConfig.ConfigNodeName(ConfigFileName)
            sMsg = sMsg & vbCrLf & "ApProgMgr.pUtils.GetMxdFullName(m_application)=" & ApConfigWork.apProgMgr.pUtils.GetMxdFullName(ApConfigWork.pApProgMgr.pApp)
            sMsg = sMsg & vbCrLf & "ApProgMgr.pUtils.GetMxdPath(m_application)=" & ApConfigWork.apProgMgr.pUtils.GetMxdPath(ApConfigWork.pApProgMgr.pApp)
            sMsg = sMsg & vbCrLf & "ApProgMgr.pUtils.GetMxdName(m_application)=" & ApConfigWork.apProgMgr.pUtils.GetMxdName(ApConfigWork.pApProgMgr.pApp)
            sMsg = sMsg & vbCrLf & "Configuration:" & vbCrLf & ApConfigWork.pApProgMgr.ListConfigSettings()
            ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sMsg, "Configuration Report", Nothing, 1)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Appends one ListView item per cursor row without clearing existing items and returns the
    ''' number of rows read; it returns 0 when the cursor is Nothing or empty and -1 after an error,
    ''' leaving any rows already added. With headings, only fields whose heading keys exist and are
    ''' neither blob nor geometry are shown, and empty values appear as "DBNULL"; without headings,
    ''' every such field is shown as it is. A row with OBJECTID 3 and a null NAME shows "3","DBNULL"
    ''' in the first mode and "3","" in the second.
    ''' </summary>
    Public Shared Function ListViewFillWithICursor(ByVal lvReport As ListView, ByVal pCursor As ICursor, Optional ByVal dHeaders As dCollection = Nothing, Optional ByVal sTagField As String = "") As Long
        '---------------------------------------------------------------------------------
        'Purpose:	Add Rows from pCursor in listview lvReport
        'If dHeaders is nothing, add all fields that are not type of esrigeometry or blob to the listview
        'If dHeaders is not nothing, add only the fields that is included in the dcollection.
        'for each field, get field index, get field value from row
        'add the value to the listview. use the col index.
        '---------------------------------------------------------------------------------
        Dim i As Long
        Dim k As Integer
        Dim l As Long
        Dim iFType As esriFieldType
        Dim pRow As IRow
        Dim dFieldValues As dCollection
        Dim vKey As Object
        Dim lvItem As ListViewItem = Nothing

        Dim lTagFld As Long
        Try
            ' Exit Function returns the default value 0 of the Long result.
            If pCursor Is Nothing Then Exit Function

            ' The first row is fetched before branching because the heading mode needs a row to
            ' resolve field indexes.
            pRow = pCursor.NextRow()
            If sTagField <> "" Then
                ' FindField returns -1 for an unknown name, which turns tagging off for every row.
                lTagFld = pCursor.Fields.FindField(sTagField)
            Else
                lTagFld = -1
            End If

            If dHeaders Is Nothing Then
                Do While Not pRow Is Nothing
                    Dim nFields As Long = pRow.Fields.FieldCount  'total fields
                    k = 0
                    For l = 0 To nFields - 1
                        iFType = pRow.Fields.Field(CInt(l)).Type
                        If iFType <> esriFieldType.esriFieldTypeBlob AndAlso iFType <> esriFieldType.esriFieldTypeGeometry Then
                            If k = 0 Then
                                ' Concatenating with "" turns a DBNull value into an empty string
                                ' instead of throwing.
                                lvItem = lvReport.Items.Add("" & pRow.Value(CInt(l)))
                                k += 1
                            Else
                                lvItem.SubItems.Add("" & pRow.Value(CInt(l)))
                                k += 1
                            End If
                        End If
                    Next
                    'tag row as KEYFIELD:value
                    If lTagFld >= 0 And k > 0 Then
                        lvItem.Tag = pRow.Value(CInt(lTagFld))
                    End If
                    i += 1
                    pRow = pCursor.NextRow()
                Loop
            Else
                '----------------------Find field indexes from pCursor----------------------------
                dFieldValues = New dCollection
                ' An empty cursor in heading mode also returns 0.
                If pRow Is Nothing Then Exit Function
                For Each vKey In dHeaders.ReturnKeys
                    Dim sAlias As String = CStr(dHeaders.GetValueString(CStr(vKey), ""))
                    l = pRow.Fields.FindField(CStr(vKey))
                    If l >= 0 Then
                        iFType = pRow.Fields.Field(CInt(l)).Type
                        If iFType <> esriFieldType.esriFieldTypeBlob AndAlso iFType <> esriFieldType.esriFieldTypeGeometry Then
                            ' Maps heading key to field index once, so the row loop does not
                            ' repeat FindField; the index is stored as a number and read back as a
                            ' string at the conversion below.
                            dFieldValues.Add(l, CStr(vKey))
                        End If
                    End If
                Next
                ' Populate Real Values
                Do While Not pRow Is Nothing
                    k = 0
                    For Each vKey In dFieldValues.ReturnKeys
                        Dim X As String = CStr(vKey)
                        l = CLng(dFieldValues.GetValueString(CStr(vKey), ""))
                        If k = 0 Then
                            ApConfigWork.s = CStr("" & pRow.Value(CInt(l)))
                            ' An empty string in the data also shows as "DBNULL", because the
                            ' check runs after conversion to text.
                            ApConfigWork.s = CStr(IIf((ApConfigWork.s = ""), "DBNULL", ApConfigWork.s))
                            lvItem = lvReport.Items.Add(ApConfigWork.s)
                            k += 1
                        Else
                            Try
                                ApConfigWork.s = CStr("" & pRow.Value(CInt(l)))
                                ApConfigWork.s = CStr(IIf((ApConfigWork.s = ""), "DBNULL", ApConfigWork.s))
                            Catch ex As Exception
                                ' A failure reading a later column puts the exception text in that
                                ' cell and the row continues; a failure on the first column
                                ' instead ends the whole fill through the outer catch.
                                ApConfigWork.s = ex.Message
                            End Try
                            lvItem.SubItems.Add(ApConfigWork.s)
                            k += 1
                        End If
                    Next
                    'tag row as KEYFIELD:value
                    If lTagFld >= 0 And k > 0 Then
                        lvItem.Tag = pRow.Value(CInt(lTagFld))
                    End If
                    i += 1
                    pRow = pCursor.NextRow()
                Loop
            End If

        Catch Ex As Exception
            MsgBox("ListViewFillWithICursor, " & Ex.Message)
            Return -1
        End Try
        Return i
    End Function
    ''' <summary>
    ''' Searches only the top-level items for a caption equal to sCaption after trimming and
    ''' upper-casing both sides, returning the first match or Nothing. The loop variable is typed as
    ''' ToolStripMenuItem, so an item of another kind before the match, such as a separator, fails
    ''' the cast and the catch returns Nothing.
    ''' </summary>
    Public Shared Function GetActiveMenuByCaption(ByVal pContextMenuStrip As ContextMenuStrip, ByVal sCaption As String) As ToolStripMenuItem
        Dim TSMIRet As ToolStripMenuItem = Nothing
        Try
            Dim TSMI As ToolStripMenuItem
            sCaption = sCaption.Trim.ToUpper()
            For Each TSMI In pContextMenuStrip.Items
                If TSMI.Text.Trim.ToUpper() = sCaption Then
                    TSMIRet = TSMI
                    Exit For
                End If
            Next
        Catch ex As Exception
            TSMIRet = Nothing
        End Try
        Return TSMIRet
    End Function
    ''' <summary>
    ''' Add field name and value pairs as string - from a row.
    '''  each name value is a string - "name=value"
    '''  combine pairs as a long string - str=str + \r\n + xxx
    ''' </summary>
    ''' <param name="pRow">a row from a cursor.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function pRow2String(ByVal pRow As IRow) As String
        ' Produces one "name=value" line per field joined with CR/LF, for example "OBJECTID=1"
        ' then "NAME=Main"; blob and geometry fields show "[Type:]" followed by their VarType
        ' number instead of their value. A null row yields a fixed message, and an exception
        ' yields the exception's message instead of a partial list.
        Dim sMsg As String = ""
        Try
            If pRow Is Nothing Then
                sMsg = "Input Row is nothing."
            Else
                Dim i As Integer
                Dim pField As IField
                Dim iFType As Integer
                For i = 0 To pRow.Fields.FieldCount - 1
                    pField = pRow.Fields.Field(i)
                    iFType = CInt(pField.Type)
                    If iFType <> esriFieldType.esriFieldTypeBlob AndAlso iFType <> esriFieldType.esriFieldTypeGeometry Then
                        If sMsg = "" Then
                            sMsg = pField.Name & "=" & "" & pRow.Value(i)
                        Else
                            sMsg = sMsg & vbCrLf & pField.Name & "=" & pRow.Value(i)
                        End If
                    Else
                        If sMsg = "" Then
                            sMsg = pField.Name & "=[Type:]" & pField.VarType
                        Else
                            sMsg = sMsg & vbCrLf & pField.Name & "=[Type:]" & pField.VarType
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            sMsg = ex.Message
        End Try
        Return sMsg
    End Function
    ''' <summary>
    ''' Assign IDField values for the pApLayers layers.
    ''' </summary>
    Public Shared Function AssignHydroID(ByVal pMap As IMap, ByVal apProgMgr As ApProgworkMgr, _
                                         ByVal apLayers As ApLayers, _
                                         ByVal sIDFieldName As String, _
                                         ByVal overwrite As Boolean, _
                                         ByVal useSelected As Boolean, _
                                         ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                         ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                                         ByRef exMessage As String) As Boolean
        ' Returns False only after an exception; every other outcome, including empty input, a
        ' field that could not be added, an empty selection and cancellation, returns True with
        ' the explanation in exMessage, so callers must read exMessage. IDs come from an ApUIDGen
        ' obtained from the editor's unique-ID extension or created by ProgID, and are written
        ' through update cursors inside a geoprocessing edit session for each layer.
        Dim blnOk As Boolean = True
        Dim bUpdate As Boolean
        Dim pFLayer As IFeatureLayer
        Dim pFields As IFields = Nothing
        Dim nFieldIndex As Long, nID As Long
        Dim pSelSet As ISelectionSet2
        Dim pTable As ITable = Nothing
        Dim pDS As IDataset = Nothing
        Dim pTSel As ITableSelection = Nothing
        Dim pCur As ICursor = Nothing
        Dim pRow As IRow = Nothing
        Dim nRows As Long
        Dim nRowProc As Long, nRowProcTotal As Long
        Dim firstId As Long, Id As Long
        Dim pws As IWorkspace
        Dim sMsg As String
        Dim pQFilter As IQueryFilter
        Dim lRows As Long
        Dim TableName As String = Nothing
        Dim pGPUtilities As IGPUtilities2 = New GPUtilitiesClass

        Try
            ' An empty layer collection is reported as success with a message.
            If apLayers.Count = 0 Then
                exMessage = "No layer exists in the selected map!"
                AssignHydroID = True
                Exit Function
            End If
            Dim uid As ApUniqueIDMgr.ApUIDGen = Nothing
            Dim apLayer As ApLayer
            ' The generator is taken from the Editor's UniqueIDMgr extension when one is loaded;
            ' any failure here is swallowed so the fallback below can run.
            If Not ApConfigWork.pApProgMgr Is Nothing Then
                Try
                    Dim editorUID As UID = New UIDClass
                    editorUID.Value = "esriEditor.Editor"
                    Dim inEditor As IEditor = CType(ApConfigWork.pApp.FindExtensionByCLSID(editorUID), IEditor)
                    If Not inEditor Is Nothing Then
                        'Get the Unique ID Manager.
                        editorUID = New UIDClass
                        editorUID.Value = "ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr"
                        Dim pUIDGenExt As ApUniqueIDMgrExt.UniqueIDMgr = CType(inEditor.FindExtension(editorUID), ApUniqueIDMgrExt.UniqueIDMgr)
                        If Not pUIDGenExt Is Nothing Then
                            uid = pUIDGenExt.UniqueIDServer
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
            If uid Is Nothing Then
                ' Fallback when no extension supplied a generator: a new instance is created by
                ' ProgID, and the empty second argument names no remote server.
                uid = CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen", "")
            End If
            blnOk = True
            ' The first pass only prepares the ID tables in the workspace of the first layer; both
            ' branches end the loop, so later layers in other workspaces are not prepared here,
            ' and a first layer of neither type prepares nothing.
            For Each apLayer In apLayers.Values
                If apLayer.LayerType = ApFramework.ApLayer.ApLayerType.FeatureLayer Then
                    pFLayer = apLayer.pLayer
                    pDS = pFLayer.FeatureClass
                End If
                If apLayer.LayerType = ApFramework.ApLayer.ApLayerType.TableLayer Then
                    pTable = apLayer.pTable
                    pDS = pTable
                End If
                If pDS Is Nothing Then
                    Exit For
                Else
                    pws = pDS.Workspace
                    If Not pws Is Nothing Then
                        ' The manager falls back from the argument to the shared manager and
                        ' finally to a new instance, so CreateUniqueIdTables always has an object
                        ' to run on.
                        If apProgMgr Is Nothing Then
                            apProgMgr = ApConfigWork.pApProgMgr
                        End If
                        If apProgMgr Is Nothing Then
                            apProgMgr = New ApProgworkMgr
                        End If
                        apProgMgr.CreateUniqueIdTables(pws, _
                            ApConfigWork.C_HYDROIDTABLENAME, _
                            ApConfigWork.C_LAYERKEYTABLENAME, _
                            LayerKeyFieldName, ApConfigWork.FDV_IDNAME, "LAYERNAME", "")
                    End If
                    Exit For
                End If
            Next

            ' The second pass sets pTable, pFields, the row count and the selection source for
            ' each layer before assigning IDs; these locals carry over from the previous layer
            ' when a layer is of neither type.
            For Each apLayer In apLayers.Values
                If apLayer.LayerType = ApFramework.ApLayer.ApLayerType.FeatureLayer Then
                    pFLayer = apLayer.pLayer
                    Dim pFC As IFeatureClass = pFLayer.FeatureClass
                    pDS = pFC
                    pFields = pFC.Fields
                    pTable = pFC
                    TableName = pFC.AliasName
                    ' For a feature layer the layer itself supplies the selection, while a
                    ' stand-alone table is looked up in the map by name only when selected rows
                    ' are wanted.
                    pTSel = pFLayer
                    lRows = pFC.FeatureCount(Nothing)
                End If
                If apLayer.LayerType = ApFramework.ApLayer.ApLayerType.TableLayer Then
                    pTable = apLayer.pTable
                    pDS = pTable
                    pFields = pTable.Fields
                    TableName = apLayer.Name
                    If useSelected Then
                        pTSel = ReturnStandAlonetable(pMap, apLayer.Name)
                    End If
                    lRows = pTable.RowCount(Nothing)
                End If
                ' A missing ID field is added as a nullable integer; if adding fails the method
                ' stops and returns True with the failure text.
                If Not pTable Is Nothing AndAlso pFields.FindField(sIDFieldName) < 0 Then
                    'add the field.
                    Dim pField As ApField = New ApField()
                    pField.Name = sIDFieldName
                    pField.FieldType = esriFieldType.esriFieldTypeInteger
                    pField.AllowNull = -1
                    If Not ApConfig.AddFieldAO(pTable, pField, Nothing, "") Then
                        exMessage = sIDFieldName & " field not found in " & TableName & " layer." & vbCrLf & "Failed to add " & sIDFieldName & " field."
                        AssignHydroID = True
                        Exit Function
                    End If
                End If
                ' Each layer gets its own edit session, paired with CleanupEditSession at the end
                ' of the iteration; the Finally block cleans up again for exits that skip that
                ' line.
                pGPUtilities.SetupEditSession(CType(pTable, IClass))

                ' The ID field must sit at an index above 0 and the table must have rows; a field
                ' at position 0 is passed over.
                If pFields.FindField(sIDFieldName) > 0 AndAlso lRows > 0 Then
                    nFieldIndex = pFields.FindField(sIDFieldName)
                    'can do only when the field is long and editable
                    If pFields.Field(CInt(nFieldIndex)).Type = esriFieldType.esriFieldTypeInteger And _
                        pFields.Field(CInt(nFieldIndex)).Editable Then
                        ' Selected-only mode requires a non-empty selection and otherwise stops
                        ' with a message. Without overwrite, the cursor is filtered to rows whose
                        ' ID is null, yet nRows stays the full selection count, so IDs are
                        ' requested for every selected row.
                        If useSelected Then
                            pSelSet = pTSel.SelectionSet
                            If pSelSet.Count = 0 Then
                                exMessage = "You must select features if you want to assign " & vbCrLf & sIDFieldName & "s to selected features only."
                                AssignHydroID = True
                                Exit Function
                            End If
                            pQFilter = New QueryFilterClass
                            If pSelSet.Count > 0 Then
                                nRows = pSelSet.Count
                                If overwrite Then
                                    pSelSet.Update(Nothing, False, pCur)
                                Else
                                    pQFilter.WhereClause = sIDFieldName & " Is Null"
                                    pSelSet.Update(pQFilter, False, pCur)
                                End If
                                pRow = pCur.NextRow()
                                ' A selection whose cursor yields no row sets nRows to 0, so no
                                ' IDs are requested.
                                If pRow Is Nothing Then nRows = 0
                            End If
                        Else
                            ' Whole-table mode updates every row on overwrite; otherwise it
                            ' filters to null IDs and counts only those rows, so the request size
                            ' matches the cursor.
                            If overwrite Then
                                pCur = pTable.Update(Nothing, False)
                                nRows = lRows
                            Else
                                pQFilter = New QueryFilterClass
                                pQFilter.WhereClause = sIDFieldName & " Is Null"
                                pCur = pTable.Update(pQFilter, False)
                                nRows = pTable.RowCount(pQFilter)
                            End If
                            pRow = pCur.NextRow()
                        End If
                        ' A row without an ObjectID ends the whole layer loop, skipping the
                        ' remaining layers; the Finally block still releases the cursor and cleans
                        ' up the session.
                        If Not pRow Is Nothing AndAlso Not pRow.HasOID Then
                            Exit For
                        End If

                        If nRows > 0 Then
                            ' The array is passed together with the row count, and the code then
                            ' reads entries 0 and nRows-1, so it depends on GetUniqueIDs filling
                            ' nRows entries.
                            Dim pIDs(1) As Double
                            If Not uid Is Nothing Then
                                uid.GetUniqueIDs(TableName, pTable, CInt(nRows), pIDs, ApConfigWork.FDV_IDNAME, "", "")
                            End If
                            ' firstId is taken from the first batch only and Id from the last ID
                            ' of the latest batch, so the final message spans all layers: batches
                            ' 101..110 and 111..115 report 101 to 115.
                            If firstId = 0 Then
                                firstId = CLng(pIDs(0))
                            End If
                            Id = CLng(pIDs(CInt(nRows - 1)))
                            ' Starting at -1 makes the first processed row take pIDs(0).
                            nRowProc = -1
                            nRowProcTotal = 0
                            While Not pRow Is Nothing
                                ' Cancellation leaves through Exit Try: Finally releases the
                                ' cursor and cleans up the session, and the method still returns
                                ' True with the cancellation message.
                                If Not trackcancel Is Nothing Then
                                    If Not trackcancel.Continue() Then
                                        exMessage = "Operation cancelled by the user"
                                        Exit Try
                                    End If
                                End If
                                nRowProc += 1
                                nRowProcTotal += 1
                                If overwrite Then
                                    bUpdate = True
                                Else
                                    ' Without overwrite each row is checked again for null; a
                                    ' skipped row still advances nRowProc, so the ID at its
                                    ' position goes unused.
                                    If IsDBNull(pRow.Value(CInt(nFieldIndex))) Then
                                        bUpdate = True
                                    Else
                                        bUpdate = False
                                    End If
                                End If
                                If bUpdate Then
                                    nID = CLng(pIDs(CInt(nRowProc)))
                                    pRow.Value(CInt(nFieldIndex)) = nID
                                    pCur.UpdateRow(pRow)
                                End If
                                pRow = pCur.NextRow()
                            End While
                            ' ReleaseComObject frees the COM cursor at once instead of waiting for
                            ' garbage collection, before the next layer opens its own update
                            ' cursor.
                            If Not pCur Is Nothing Then
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCur)
                                pCur = Nothing
                            End If
                        End If
                    End If
                End If
                If Not pCur Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCur)
                    pCur = Nothing
                End If
                pGPUtilities.CleanupEditSession(False)
            Next
            ' A firstId of 0 means no batch produced IDs, which this message reports as no null
            ' values found.
            If firstId = 0 Then
                sMsg = "There were no features with Null " & sIDFieldName & ", " & sIDFieldName & "s were not assigned to the selected layers."
            Else
                sMsg = sIDFieldName & "s were successfully assigned to the selected layers." & vbCrLf & "The " & sIDFieldName & " values ranged from " & CStr(firstId) & " to " & CStr(Id) & "."
            End If
            exMessage = sMsg
        Catch ex As Exception
            'error handling
            pGPUtilities.CleanupEditSession(True)
            exMessage = ex.Message
            blnOk = False
        Finally
            If Not pCur Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCur)
                pCur = Nothing
            End If
            pGPUtilities.CleanupEditSession(False)
        End Try
        Return blnOk
    End Function
    ''' <summary>
    ''' Returns the first valid stand-alone table in the map whose name equals sTableName without
    ''' regard to case, or Nothing when none matches or the map cannot be read as a table
    ''' collection.
    ''' </summary>
    Public Shared Function ReturnStandAlonetable(ByVal pMap As IMap, ByVal sTableName As String) As IStandaloneTable
        Dim pStAloneTables As IStandaloneTableCollection
        Dim pStAloneTable As IStandaloneTable
        Dim St As Integer
        Dim rETData As IStandaloneTable = Nothing
        Try
            pStAloneTables = CType(pMap, IStandaloneTableCollection)
            For St = 0 To pStAloneTables.StandaloneTableCount - 1
                pStAloneTable = pStAloneTables.StandaloneTable(St)
                If pStAloneTable.Valid Then
                    If StrComp(sTableName, pStAloneTable.Name, CompareMethod.Text) = 0 Then
                        rETData = pStAloneTable
                        Exit For
                    End If
                End If
            Next St
        Catch Ex As Exception
            rETData = Nothing
        End Try
        Return rETData
    End Function
    ''' <summary>
    ''' Add a backslash to the end of str. 
    ''' </summary>
    ''' <param name="strOrg">str</param>
    ''' <returns></returns>
    ''' <remarks>Return itself if the last char is slash. Add slash to the end and return otherwise.</remarks>
    Public Shared Function AddSlash(ByVal strOrg As String, Optional ByVal slash As String = "\") As String
        Dim rtnStr As String
        Try
            ' Appends the separator only when missing: "C:\data" becomes "C:\data\", and "root"
            ' with "/" becomes "root/". A Nothing input throws in EndsWith and the catch returns
            ' it unchanged.
            If strOrg.EndsWith(slash) Then
                rtnStr = strOrg
            Else
                rtnStr = strOrg & slash
            End If
        Catch Ex As Exception
            rtnStr = strOrg 'if it can not append a slash to str
        End Try
        Return rtnStr
    End Function
    ''' <summary>
    ''' Copy the config nodes under the function dataset node of FunctionName/FunctionConfigName in AppNodeS
    ''' to the function config nodes of AppNodeT.
    ''' </summary>
    ''' <param name="AppNodeS">L_CLASS="APPS"</param>
    ''' <param name="FunctionConfigName">L_CLASS="FCN"</param>
    ''' <param name="AppNodeT">L_CLASS="APPT"</param>
    ''' <param name="sMsg"></param>
    ''' <returns>0 if everything is ok, -1 on error.</returns>
    ''' <remarks>
    ''' Replace the target config node if a node with the same description or name exists,
    ''' else append a clone of the source node.
    ''' </remarks>
    Public Shared Function CopyConfigNodes(ByVal pProgMgr As ApProgworkMgr, ByVal AppNodeS As String, ByVal FunctionName As String, ByVal FunctionConfigName As String, ByVal AppNodeT As String, Optional ByVal ConfigLevel As Integer = 0, Optional ByRef sMsg As String = "") As Integer
        ' Returns 0 when the run completes, including when the user declines, and -1 after an
        ' error has been shown.
        Dim strNode As String
        Dim apFunctionConfigNodeS As XmlNode
        Dim pTNodeCol As XmlNodeList
        Dim ApFunctionConfigsNodeTarget As XmlNode = Nothing
        Dim TNodeTargetProcessLayersTarget As XmlNode = Nothing
        Dim i As Integer
        Dim strTag As String
        Dim strAlias As String
        Dim strConfigs As String = ""
        Dim TNodeTarget As XmlNode
        Dim ApLayerNodeS As XmlNode
        Dim apFunctionConfigsNode As XmlNode
        Dim ApFunctionDatasetsNodeS As XmlNode
        Dim MapViewsNodeTarget As XmlNode
        Dim processedLayersNodeTargetCol As XmlNodeList = Nothing
        Dim pViewDefineNodeT As XmlNode
        Dim pViewDefineApLayersT As XmlNode
        Dim pViewDefineApLayerCol As XmlNodeList
        Dim pViewDefineApLayerT As XmlNode
        Dim ApLayersNodeS As XmlNodeList
        Dim ApLayerNode As XmlNode
        Dim pViewDefinesNodeCol As XmlNodeList
        Dim pViewDefineApLayerS As XmlNode
        Dim jObject As Integer
        Try
            ' The pProgMgr argument is overwritten here, so the shared manager is always the one
            ' used.
            pProgMgr = ApConfigWork.apProgMgr
            ' Builds root/AppNodeS/<program-params node>/ApFunctionConfigs, for example
            ' "HydroConfig/AppA/" followed by ApConfigWork.K_ProgParams and "/ApFunctionConfigs",
            ' using AddSlash so each joint has exactly one slash.
            strNode = pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_RootNodeName)
            strNode = AddSlash(strNode, "/")
            strNode = strNode & AppNodeS
            strNode = AddSlash(strNode, "/")
            strNode = strNode & ApConfigWork.K_ProgParams & "/" & K_ApFunctionConfigs
            apFunctionConfigsNode = pProgMgr.XMLMgr.GetNodeByName(strNode, Nothing) 'config section in the app name node.
            ' Narrows the path to the chosen function and then to its chosen dataset, each by an
            ' attribute predicate on the resource tag attribute, giving the source node whose
            ' children are copied.
            strNode = strNode & "/" & K_ApFunctionConfig & K_AttrStart & pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_TagName) & "='" & FunctionName & K_AttrEnd
            strNode = strNode & "/" & K_ApFunctionDatasets & "/" & K_ApFunctionDataset & K_AttrStart & pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_TagName) & "='" & FunctionConfigName & K_AttrEnd
            apFunctionConfigNodeS = pProgMgr.XMLMgr.GetNodeByName(strNode, Nothing)
            ' When the source dataset node is not found, reading ParentNode throws and the outer
            ' catch reports the error and returns -1.
            ApFunctionDatasetsNodeS = apFunctionConfigNodeS.ParentNode
            ' The target application's map-view nodes are kept so that layer entries with matching
            ' descriptions can be removed from them after copying.
            MapViewsNodeTarget = pProgMgr.GetMapViewsNode(AppNodeT)
            If Not MapViewsNodeTarget Is Nothing Then
                processedLayersNodeTargetCol = MapViewsNodeTarget.ChildNodes
            End If
            If Not apFunctionConfigNodeS Is Nothing Then
                pTNodeCol = apFunctionConfigNodeS.ChildNodes
                If Not pTNodeCol Is Nothing AndAlso pTNodeCol.Count > 0 Then 'copy new configs from source to target.
                    ' ConfigLevel is a bit mask: bit 1 targets the application-level functions
                    ' node, bit 2 the functions node of the current map (by its element name), and
                    ' 3 targets both. With 0 neither is targeted, yet the prompt, the ActiveNode
                    ' updates and the layer removal below still run.
                    If (ConfigLevel And 1) = 1 Then
                        ApFunctionConfigsNodeTarget = pProgMgr.GetProgramParamNode(AppNodeT, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ApFunctions), "", False)
                        strConfigs = pProgMgr.XMLMgr.GetFullPath(ApFunctionConfigsNodeTarget)
                    End If
                    If (ConfigLevel And 2) = 2 Then
                        TNodeTargetProcessLayersTarget = pProgMgr.GetProgramParamNode(AppNodeT, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ApFunctions), pProgMgr.pUtils.GetMapElementName(pProgMgr.pMxDoc, pProgMgr.pMap.Name, Nothing), False)
                        If strConfigs = "" Then
                            strConfigs = pProgMgr.XMLMgr.GetFullPath(TNodeTargetProcessLayersTarget)
                        Else
                            strConfigs = strConfigs & vbCrLf & pProgMgr.XMLMgr.GetFullPath(TNodeTargetProcessLayersTarget)
                        End If
                    End If
                    strTag = pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_TagName)
                    ' Builds a numbered list of the source children's tag values, such as "1. A"
                    ' and "2. B" on separate lines, for the confirmation prompt and the returned
                    ' message.
                    For i = 0 To pTNodeCol.Count - 1
                        ApLayerNodeS = pTNodeCol.Item(i)
                        If i = 0 Then
                            ApConfigWork.s = CStr(i + 1) & ". " & pProgMgr.XMLMgr.GetAttributeValue(ApLayerNodeS, strTag, Nothing)
                        Else
                            ApConfigWork.s = ApConfigWork.s & vbCrLf & CStr(i + 1) & ". " & pProgMgr.XMLMgr.GetAttributeValue(ApLayerNodeS, strTag, Nothing)
                        End If
                    Next
                    ' Nothing is changed unless the user answers Yes; No falls through to a return
                    ' of 0.
                    If MsgBox("Confirm to copy (update) the following function configurations: " & vbCrLf & ApConfigWork.s & vbCrLf & "to " & strConfigs, MsgBoxStyle.YesNo, "Function Configurations") = MsgBoxResult.Yes Then
                        Try
                            ' Records the chosen dataset and function as ActiveNode on the source
                            ' containers; failures here are ignored so the copy still proceeds.
                            ApConfig.setAttribute(ApFunctionDatasetsNodeS, K_ActiveNode, FunctionConfigName)
                            ApConfig.setAttribute(apFunctionConfigsNode, K_ActiveNode, FunctionName)
                        Catch ex As Exception
                        End Try
                        sMsg = ApConfigWork.s & vbCrLf & "Under " & strConfigs
                        For i = 0 To pTNodeCol.Count - 1
                            ApLayerNodeS = pTNodeCol.Item(i)
                            strTag = pProgMgr.XMLMgr.GetAttributeValue(ApLayerNodeS, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_TagName), Nothing)
                            strAlias = pProgMgr.XMLMgr.GetAttributeValue(ApLayerNodeS, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Desc), Nothing)
                            If Not ApFunctionConfigsNodeTarget Is Nothing Then
                                ' An existing target child is matched by description first and by
                                ' tag second; it is removed and a deep clone is appended, so a
                                ' replaced entry moves to the end of its parent.
                                TNodeTarget = pProgMgr.XMLMgr.GetChildNodeByName(ApFunctionConfigsNodeTarget, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ApFunction) & K_AttrStart & pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Desc) & "='" & strAlias & K_AttrEnd, True)
                                If TNodeTarget Is Nothing Then
                                    TNodeTarget = pProgMgr.XMLMgr.GetChildNodeByName(ApFunctionConfigsNodeTarget, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ApFunction) & K_AttrStart & pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_TagName) & "='" & strTag & K_AttrEnd, True)
                                End If
                                If Not TNodeTarget Is Nothing Then
                                    pProgMgr.SetMsg("Replacing Node: " & TNodeTarget.Name & " Name=" & strTag)
                                    ApFunctionConfigsNodeTarget.RemoveChild(TNodeTarget)
                                End If
                                ApFunctionConfigsNodeTarget.AppendChild(ApLayerNodeS.CloneNode(True))
                            End If
                            ' The map-level target gets the same replace-or-append treatment as
                            ' the application-level target, with its own deep clone.
                            If Not TNodeTargetProcessLayersTarget Is Nothing Then
                                TNodeTarget = pProgMgr.XMLMgr.GetChildNodeByName(TNodeTargetProcessLayersTarget, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ApFunction) & K_AttrStart & pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Desc) & "='" & strAlias & K_AttrEnd, True)
                                If TNodeTarget Is Nothing Then
                                    TNodeTarget = pProgMgr.XMLMgr.GetChildNodeByName(TNodeTargetProcessLayersTarget, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ApFunction) & K_AttrStart & pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_TagName) & "='" & strTag & K_AttrEnd, True)
                                End If
                                If Not TNodeTarget Is Nothing Then
                                    pProgMgr.SetMsg("Replacing Node: " & TNodeTarget.Name & " Name=" & strTag)
                                    TNodeTargetProcessLayersTarget.RemoveChild(TNodeTarget)
                                End If
                                TNodeTargetProcessLayersTarget.AppendChild(ApLayerNodeS.CloneNode(True))
                            End If
                            ' Each layer node under the copied config holds view definitions; any
                            ' target map-view layer whose description equals one of theirs is
                            ' removed. The inner loop runs backward because removing a child
                            ' shifts the indexes of the live child list.
                            Try 'Remove apLayers of the target map views with the same alias
                                ApLayersNodeS = pProgMgr.XMLMgr.GetChildNodesByName(ApLayerNodeS, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_LayerNode))
                                If Not ApLayersNodeS Is Nothing Then
                                    For Each ApLayerNode In ApLayersNodeS
                                        pViewDefinesNodeCol = ApLayerNode.ChildNodes
                                        For Each pViewDefineApLayerS In pViewDefinesNodeCol
                                            ApConfigWork.s = pProgMgr.XMLMgr.GetAttributeValue(pViewDefineApLayerS, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Desc), Nothing) 'aliasname
                                            If Not ApConfigWork.s = "" AndAlso Not processedLayersNodeTargetCol Is Nothing Then
                                                For Each pViewDefineNodeT In processedLayersNodeTargetCol 'MapView in target app
                                                    pViewDefineApLayersT = pProgMgr.XMLMgr.GetChildNodeByName(pViewDefineNodeT, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_LayerNode), True)
                                                    If Not pViewDefineApLayersT Is Nothing Then
                                                        pViewDefineApLayerCol = pViewDefineApLayersT.ChildNodes
                                                        For jObject = pViewDefineApLayerCol.Count - 1 To 0 Step -1
                                                            pViewDefineApLayerT = pViewDefineApLayerCol.Item(jObject)
                                                            If Not pViewDefineApLayerT Is Nothing Then
                                                                If ApConfigWork.s = pProgMgr.XMLMgr.GetAttributeValue(pViewDefineApLayerT, pProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Desc), Nothing) Then
                                                                    pViewDefineApLayersT.RemoveChild(pViewDefineApLayerT)
                                                                End If
                                                            End If
                                                        Next
                                                    End If
                                                Next
                                            End If
                                        Next
                                    Next
                                End If
                            Catch ex As Exception
                                ' Errors during removal are logged and the copy continues with the
                                ' next source node.
                                ApConfig.Write2Log("ApNFunction.copyConfigNodes, {TryToRemoveApLayers]" & ex.ToString, True, -1, True, "")
                            End Try
                        Next
                    End If
                End If
            End If
            i = 0
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApConfigUtils.CopyConfigNodes, " & ex.ToString, MsgBoxStyle.OkOnly, System.Reflection.Assembly.GetExecutingAssembly().FullName, False, -1)
            i = -1
        End Try
        Return i
    End Function
    ''' <summary>
    ''' Exports every ApLayer: a layer with no pLayer is exported as its table, a feature layer
    ''' through its feature class, and any other layer type is skipped. Before exporting, the
    ''' MDBPATH and LAYERNAME tagged fields receive the workspace path and dataset name, so they can
    ''' be written as fixed cells. True only means no exception escaped here, since both export
    ''' routines catch their own errors.
    ''' </summary>
    Public Shared Function ExportApLayers2Excel(ByVal cApLayers As ApLayers, Optional ByVal htParams As Hashtable = Nothing) As Boolean
        Dim pApLayer As ApLayer
        Dim pLayer As ILayer
        Dim pFLayer As IFeatureLayer
        Dim pTable As ITable
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pApField As ApField
        Dim htParamLocal As Hashtable
        Try
            For Each pApLayer In cApLayers.Values
                htParamLocal = New Hashtable
                pLayer = pApLayer.pLayer
                If pLayer Is Nothing Then
                    pTable = pApLayer.pTable
                    htParamLocal = GetHtParamsLocal(pApLayer, htParams)
                    pDataset = pTable
                    pWorkspace = pDataset.Workspace
                    pApField = pApLayer.Fields.GetApFieldByTagName(K_MDBPath)
                    If Not pApField Is Nothing Then
                        pApField.Value = pWorkspace.PathName  'set the workspace
                    End If
                    pApField = pApLayer.Fields.GetApFieldByTagName(K_LyrName)
                    If Not pApField Is Nothing Then
                        pApField.Value = pDataset.Name  'set the table name as the layer name
                    End If
                    ExportTable2Excel(pTable, htParamLocal, pApLayer.Fields)
                Else
                    If TypeOf (pLayer) Is IFeatureLayer Then
                        pFLayer = CType(pLayer, IFeatureLayer)
                        pDataset = pFLayer.FeatureClass
                        pWorkspace = pDataset.Workspace
                        pApField = pApLayer.Fields.GetApFieldByTagName(K_MDBPath)
                        If Not pApField Is Nothing Then
                            pApField.Value = pWorkspace.PathName  'set the workspace
                        End If
                        pApField = pApLayer.Fields.GetApFieldByTagName(K_LyrName)
                        If Not pApField Is Nothing Then
                            pApField.Value = pDataset.Name  'set the table name as the layer name
                        End If
                        htParamLocal = GetHtParamsLocal(pApLayer, htParams)
                        ExportFeatureLayer2Excel(pFLayer, htParamLocal, pApLayer.Fields)
                    End If
                End If
            Next
            Return True
        Catch ex As Exception
            MsgBox("ExportApLayers2Excel. -267" & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Export the features selected in pFLayer to Excel.
    ''' </summary>
    ''' <param name="pFLayer">feature layer to be exported</param>
    ''' <returns>Number of records exported.</returns>
    ''' <remarks>htParams contains the excel file information</remarks>
    Public Shared Function ExportFeatureLayer2Excel(ByVal pFLayer As IFeatureLayer, ByVal htParams As Hashtable, Optional ByVal pApFields As ApFields = Nothing) As Integer
        ' Exports only the selected features when there are any, otherwise the whole feature
        ' class; the count passed on is used only for progress messages. Returns the number of
        ' records written, or 0 after an error.
        Dim pCursor As ICursor = Nothing
        Dim pSelSet As ISelectionSet
        Dim pFClass As IFeatureClass
        Dim numFeats As Integer
        Dim nRecs As Integer
        Try
            pFClass = pFLayer.FeatureClass
            pSelSet = CType(pFLayer, IFeatureSelection).SelectionSet
            numFeats = pSelSet.Count
            If numFeats > 0 Then
                ' ISelectionSet.Search returns the cursor through its last argument.
                pSelSet.Search(Nothing, False, pCursor)
            Else
                pCursor = CType(pFClass.Search(Nothing, False), ICursor)
                numFeats = pFClass.FeatureCount(Nothing)
            End If
            If Not pCursor Is Nothing Then
                nRecs = ExportCursor2Excel(pCursor, htParams, numFeats, True, pApFields)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ExportFeatureLayer2Excel" & ex.ToString & vbCrLf & "166,459.50", MsgBoxStyle.OkOnly, "", False, -1)
        End Try
        Return nRecs
    End Function
    ''' <summary>
    ''' export ITable to Excel
    ''' </summary>
    ''' <param name="pTable"></param>
    ''' <param name="htParams"></param>
    ''' <param name="pApFields"></param>
    ''' <returns>Number of records exported.</returns>
    ''' <remarks></remarks>
    Public Shared Function ExportTable2Excel(ByVal pTable As ITable, ByVal htParams As Hashtable, Optional ByVal pApFields As ApFields = Nothing) As Integer
        ' Always exports every row of the table; no selection is consulted.
        Dim nCnt As Integer
        Dim nRecs As Integer
        Try
            Dim pCursor As ICursor = pTable.Search(Nothing, False)
            nCnt = pTable.RowCount(Nothing)
            nRecs = ExportCursor2Excel(pCursor, htParams, nCnt, True, pApFields)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ExportTable2Excel: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
        Return nRecs
    End Function
    ''' <summary>
    ''' Export the data as specified in htParams and bFldAsRow to Excel
    ''' </summary>
    ''' <param name="pApFields"></param>
    ''' <param name="pCursor">table or feature class to be exported</param>
    ''' <param name="htParams">Excel file related configuration params.</param>
    ''' <param name="nCnt">Number of records to be exported</param>
    ''' <param name="bFldAsRow">default true</param>
    ''' <returns>Number of records exported.</returns>
    ''' <remarks>These properties are in configuration file. ApField
    ''' pField.setProperty("Field", pField.name)
    ''' pField.setProperty("LayerName", pField.name)
    ''' pField.setProperty("Format", pField.AdditionalParams)
    ''' pField.setProperty("FldIndex", pfield.index)
    ''' pField.setProperty("Col", pField.AliasName) 
    '''</remarks>
    Public Shared Function ExportCursor2Excel(ByVal pCursor As ICursor, ByVal htParams As Hashtable, ByVal nCnt As Integer, _
           Optional ByVal bFldAsRow As Boolean = True, Optional ByVal pApFields As ApFields = Nothing) As Integer
        ' Writes cursor rows into a workbook. By default (FLDASROW "1") each field owns a row and
        ' each record a column starting at RECINDEX; with FLDASROW "0" they swap. For RECINDEX 2
        ' and a field with FLDINDEX 3, the alias goes to cell (3,2) and records to (3,3), (3,4)
        ' and so on; with FLDASROW "0" that becomes (2,3), (3,3), (4,3). Fields with ROW and COL
        ' instead get one fixed cell that each record overwrites, leaving the last record's value.
        Dim pApField As ApField
        Dim xlApp As Object
        Dim xlWorkBook As Object
        Dim xlSheet As Object
        Dim pFld As IField
        Dim i As Integer
        Dim iFType As esriFieldType
        Dim pi As Integer = 1
        Dim pJ As Integer = 1
        Dim sSheetName As String = ""
        Dim sXlsFile As String = ""
        Dim bDoExport As Boolean
        Dim htRow As Hashtable
        Dim htFormat As Hashtable
        Dim htStart As Hashtable
        Dim htCol As Hashtable
        Dim pRow As IRow
        Dim nRowIndex As Integer = -1
        Dim nColIndex As Integer = -1
        Dim sFormat As String = ""
        Dim bVisible As Boolean = True
        Dim iRecProcessed As Integer = 0
        Dim ex2Go As Boolean = True
        Dim sTmp As String
        Dim sExt As String = ""
        Dim sFName As String = ""
        Dim bAnError As Boolean = False
        Try
            htRow = New Hashtable
            htFormat = New Hashtable
            htStart = New Hashtable
            htCol = New Hashtable
            Try
                'for overwrite the FldAsRow elements
                ApConfigWork.s = CStr(htParams.Item(K_FldAsRow))
                If ApConfigWork.s = "1" Then
                    bFldAsRow = True
                ElseIf ApConfigWork.s = "0" Then
                    bFldAsRow = False
                End If
            Catch ex As Exception
                bAnError = True
            End Try
            Try
                ' A missing key converts to 0 rather than throwing, which suppresses the heading
                ' row below while records start at 1; only a failed lookup, such as a Nothing
                ' htParams, gives -1.
                pJ = CInt(htParams.Item(K_RecIndex))
            Catch ex As Exception
                pJ = -1
                bAnError = True
            End Try
            ex2Go = False
            If Not pApFields Is Nothing AndAlso pApFields.Count > 0 Then
                pApField = pApFields.GetApFieldByTagName(K_RecCnt)
                If Not pApField Is Nothing Then
                    pApField.Value = CStr(nCnt)
                End If
                For Each pApField In pApFields.Values
                    ' Field lookup falls back in turn: name as name, alias as name, alias as
                    ' alias, then name as alias; -1 means the field's own Value is written instead
                    ' of row data.
                    pApField.index = pCursor.Fields.FindField(pApField.Name)
                    If pApField.index < 0 Then pApField.index = pCursor.Fields.FindField(pApField.AliasName)
                    If pApField.index < 0 Then pApField.index = pCursor.Fields.FindFieldByAliasName(pApField.AliasName)
                    If pApField.index < 0 Then pApField.index = pCursor.Fields.FindFieldByAliasName(pApField.Name)
                    ' pi receives the FLDINDEX position; fields without usable params are left out
                    ' of the hashtables, so later lookups return Nothing, convert to 0, and such
                    ' fields are never written.
                    If GetExcelParams(pApField, pi, nRowIndex, nColIndex, sFormat) = True Then
                        'always add to the hashtables
                        htFormat.Add(pApField.TagName, sFormat)
                        htStart.Add(pApField.TagName, nRowIndex)
                        htCol.Add(pApField.TagName, nColIndex)
                        htRow.Add(pApField.TagName, pi)
                        ex2Go = True
                    End If
                Next
            End If
            ' When no field carried usable placement params, every non-blob, non-geometry field is
            ' exported in cursor order at positions 1, 2, 3 and so on, without formats.
            If ex2Go = False Then
                'all fields as text
                pApFields = New ApFields
                Dim intFields As Integer = pCursor.Fields.FieldCount
                pi = 1
                For i = 0 To intFields - 1
                    pFld = pCursor.Fields.Field(i)
                    iFType = pFld.Type
                    If Not iFType = esriFieldType.esriFieldTypeBlob And Not pFld.Type = esriFieldType.esriFieldTypeGeometry Then
                        pApField = pApFields.Create(pFld.Name, ApField.ApFieldMustExist.E_NOT, iFType, pFld.Name, pFld.Name)
                        pApField.index = i
                        pApField.AdditionalParams = K_FldIndex & "=" & CStr(pi)
                        pApFields.Add(pApField, pApField.TagName)
                        htRow.Add(pApField.TagName, pi)
                        htFormat.Add(pApField.TagName, "")
                        pi += 1
                    End If
                Next
            End If

            ApConfigWork.s = ""
            i = 0
            'Create the excel container xlApp
            xlApp = CreateObject("Excel.Application")
            Try
                ApConfigWork.s = CStr(htParams.Item(K_ExcelVisible))
                If ApConfigWork.s = "0" Then
                    bVisible = False
                Else
                    bVisible = True
                End If
            Catch ex As Exception
                bVisible = True
            End Try
            xlApp.Visible = bVisible
            ' This test comes after htParams has already been read above, so those earlier lookups
            ' are what absorb a Nothing htParams.
            If htParams Is Nothing Then
                bDoExport = True
            Else
                sXlsFile = CStr(htParams.Item(K_ExcelFileLocation))
                sSheetName = CStr(htParams.Item(K_ExcelWorksheet))
                bDoExport = CStr(htParams.Item(K_ExportFieldName)) <> "0"
            End If

            ' Without a file name a new workbook is used; otherwise a missing file is looked for
            ' under AppPath by its bare name, and a failed open is retried there once more.
            If sXlsFile = "" Then
                xlWorkBook = xlApp.Workbooks.Add
                xlSheet = xlWorkBook.Sheets("Sheet1")
            Else
                Try
                    If Not ApConfigBasic.fileExist(sXlsFile, 0) Then
                        sTmp = ApConfigBasic.GetFileName(sXlsFile, "", "", "")
                        sXlsFile = ApConfig.AppPath() & sTmp
                    End If
                    Try
                        xlWorkBook = xlApp.Workbooks.Open(sXlsFile)
                        xlSheet = xlWorkBook.Sheets(sSheetName)
                    Catch ex As Exception
                        sTmp = ApConfigBasic.GetFileName(sXlsFile, "", "", "")
                        sXlsFile = ApConfig.AppPath() & sTmp
                        xlWorkBook = xlApp.Workbooks.Open(sXlsFile)
                        xlSheet = xlWorkBook.Sheets(sSheetName)
                    End Try
                    Try
                        ' The save-as copy goes to an "xlsFiles" folder under the map document's
                        ' folder, named from the template's base name plus a timestamp and its
                        ' extension, with a dot added when the extension lacks one. The path is
                        ' stored in the SAVEDFILE field even when DOSAVEAS is not "1".
                        Dim bDoSaveAs As Boolean = CBool(IIf(htParams.Item(K_DoSaveAs) = "1", True, False))
                        ApConfigWork.s = ApConfigWork.apProgMgr.pUtils.GetMxdPath(ApConfigWork.apProgMgr.pApp)
                        pApField = pApFields.GetApFieldByTagName(K_MXDPath)
                        If Not pApField Is Nothing Then
                            pApField.Value = ApConfigWork.s
                        End If
                        ApConfigWork.s = CStr(IIf(ApConfigWork.s.EndsWith("\"), ApConfigWork.s, ApConfigWork.s & "\"))
                        sTmp = ApConfigWork.s & "xlsFiles\"
                        ApConfigWork.MakeSureDirectoryPathExists(sTmp)
                        ApConfigBasic.GetFileName(sXlsFile, ApConfigWork.s, sFName, sExt)
                        sExt = CStr(IIf(sExt.StartsWith("."), sExt, "." & sExt))
                        sTmp = sTmp & sFName & ApConfigBasic.GetDateTimeAsString(DateTime.Now, True, 0, 0, 0, 0, 0, 0, 0) & sExt
                        pApField = pApFields.GetApFieldByTagName(K_SavedFile)
                        If Not pApField Is Nothing Then
                            pApField.Value = sTmp
                        End If
                        If bDoSaveAs Then
                            ' SaveAs runs before any rows are written; from here on the open
                            ' workbook carries the new name, which the progress messages show.
                            xlWorkBook.SaveAs(sTmp)
                        End If
                    Catch ex As Exception
                        ApConfigBasic.ShowMsg("Exportcursor2Excel - Try2GetDoSaveAs " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
                    End Try
                Catch ex As Exception
                    ' When the template or sheet cannot be opened, export continues into a blank
                    ' workbook and bAnError blocks the CODE2RUN macro at the end.
                    ApConfigBasic.ShowMsg("Excel File: " & sXlsFile & " is not found or " & vbCrLf & "Worksheet: " & sSheetName & " does not exist.", MsgBoxStyle.OkOnly, "", False, -1)
                    xlWorkBook = xlApp.Workbooks.Add
                    xlSheet = xlWorkBook.Sheets("Sheet1")
                    bAnError = True
                End Try
            End If
            If bDoExport Then
                For Each pApField In pApFields.Values
                    pi = CInt(htRow.Item(pApField.TagName))
                    ' Headings are written only when both positions are positive, and pJ advances
                    ' afterward so that records start one row or column later.
                    If pi > 0 And pJ > 0 Then
                        If bFldAsRow Then
                            xlSheet.Cells(pi, pJ) = pApField.AliasName
                        Else
                            xlSheet.Cells(pJ, pi) = pApField.AliasName
                        End If
                    End If
                Next

                pJ += 1
            End If
            pRow = pCursor.NextRow
            While Not pRow Is Nothing
                For Each pApField In pApFields.Values
                    If pApField.index >= 0 Then
                        ApConfigWork.s = CStr("" & pRow.Value(pApField.index))
                    Else
                        ApConfigWork.s = pApField.Value & ""
                    End If
                    ' Empty values, including DBNull, leave the cell untouched, so existing
                    ' template content shows through.
                    If Not ApConfigWork.s = "" Then
                        pi = CInt(htRow.Item(pApField.TagName))
                        If pi >= 0 Then
                            If bFldAsRow Then
                                nRowIndex = pi
                                nColIndex = pJ
                            Else
                                nRowIndex = pJ
                                nColIndex = pi
                            End If
                        Else
                            ' This branch serves fields placed by ROW and COL; the 2,2 fallback
                            ' applies only when the stored values cannot be converted.
                            Try
                                nRowIndex = CInt(htStart.Item(pApField.TagName))
                                nColIndex = CInt(htCol.Item(pApField.TagName))
                            Catch ex As Exception
                                nRowIndex = 2
                                nColIndex = 2
                            End Try
                        End If
                        ' Cells with a zero or negative row or column are skipped.
                        If nRowIndex > 0 And nColIndex > 0 Then
                            If IsNumeric(ApConfigWork.s) Then
                                sFormat = GetFormat(htFormat, pApField.TagName)
                                If Not sFormat = "" Then
                                    ' Numeric text is formatted with the field's FORMAT pattern:
                                    ' "1234.5" with "#,##0.00" becomes "1,234.50", subject to the
                                    ' current culture.
                                    xlSheet.Cells(nRowIndex, nColIndex) = Format(CDbl(ApConfigWork.s), sFormat)
                                Else
                                    xlSheet.Cells(nRowIndex, nColIndex) = ApConfigWork.s
                                End If
                            Else
                                xlSheet.Cells(nRowIndex, nColIndex) = ApConfigWork.s
                            End If
                        End If
                    End If
                Next
                pJ += 1
                iRecProcessed += 1
                pRow = pCursor.NextRow
                ApConfigWork.apProgMgr.SetMsg( _
                    "Exporting " & CStr(iRecProcessed) & " of " & CStr(nCnt) & " records -> " & xlWorkBook.Name)
            End While
            ' The CODE2RUN macro runs only when the parameters were read and the requested
            ' workbook opened without error.
            ApConfigWork.s = CStr(htParams.Item(K_Code2Run))
            If Not ApConfigWork.s = "" And Not bAnError Then
                Try
                    xlApp.Run(ApConfigWork.s)
                Catch ex As Exception
                    ApConfigBasic.ShowMsg("ExportCursor2Excel: " & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
                End Try

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("From ExportCursor2Excel:" & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
        ' DisplayAlerts is turned off first so that Quit closes the hidden instance without
        ' prompting about unsaved changes.
        If Not bVisible AndAlso Not xlApp Is Nothing Then
            Try
                xlApp.DisplayAlerts = False
                xlApp.Quit()
                System.Runtime.InteropServices.Marshal.ReleaseComObject(xlApp)
            Catch ex As Exception
            End Try
            xlApp = Nothing
        End If
        ' A visible Excel is left open; a hidden one is closed. The count returned is the
        ' number of records read from the cursor.
        Return iRecProcessed
    End Function
    Public Shared Function GetFormat(ByVal htFormats As Hashtable, ByVal sKey As String) As String
        Dim pRetValue As String = ""
        Try
            ' A missing key gives Nothing, which CStr turns into "", so the value is written
            ' without formatting.
            pRetValue = CStr(htFormats(sKey))
        Catch ex As Exception
            pRetValue = ""
        End Try
        Return pRetValue
    End Function
    Public Function GetRowIndex(ByVal htRows As Hashtable, ByVal sKey As String) As Integer
        Dim ret As Integer = -1
        Try
            ' CInt(Nothing) is 0, so a missing key returns 0 rather than -1; -1 comes back only
            ' for a stored value that cannot be converted.
            ret = CInt(htRows(sKey))
        Catch ex As Exception
            ret = -1
        End Try
        Return ret
    End Function
    Public Function GetColIndex(ByVal htCols As Hashtable, ByVal sKey As String) As Integer
        Dim ret As Integer = -1
        Try
            ' As in GetRowIndex, a missing key returns 0 and only an unconvertible value returns
            ' -1.
            ret = CInt(htCols(sKey))
        Catch ex As Exception
            ret = -1
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Parse the additional params of a ApField for properties for export as excel. 
    ''' </summary>
    ''' <param name="pApField">pApField contains the properties:
    ''' <br>pField.setProperty("Field", pField.name)</br>
    ''' <br>pField.setProperty("LayerName", pField.name)</br>
    ''' <br>pField.setProperty("Format", pField.AdditionalParams)</br>
    ''' <br>pField.setProperty("FldIndex", pfield.index)</br>
    ''' <br>pField.setProperty("Col", pField.AliasName)</br>
    ''' </param>
    ''' <param name="nFldIndex">Output: field index, -1 if it is not defined</param>
    ''' <param name="nRow">Output: Row index. -1 if it is not defined</param>
    ''' <param name="nCol">Output: Column index. -1 if it is not defined</param>
    ''' <param name="sFormat">Output: format defined in "Format" tag. can be empty</param>
    ''' <returns>true the property exists and retrieve the property value without error. </returns>
    ''' <remarks></remarks>
    Public Shared Function GetExcelParams(ByVal pApField As ApField, ByRef nFldIndex As Integer, ByRef nRow As Integer, ByRef nCol As Integer, ByRef sFormat As String) As Boolean
        ' FLDINDEX takes precedence: ROW and COL are read only when it is absent or not an
        ' integer, and both must convert or both are reset to -1. "FLDINDEX=3;FORMAT=0.00" gives
        ' 3,-1,-1 and True; "ROW=2;COL=5" gives -1,2,5 and True; "FORMAT=0.0" alone, or ROW
        ' without COL, gives False. The params are requested with ";" and "=" as separators.
        Dim pColl As dCollection
        Dim sValue As String
        Dim bOK As Boolean = False
        Try
            nFldIndex = -1
            nCol = -1
            nRow = -1
            sFormat = ""
            pColl = pApField.GetAdditionalParams("", ";", "=", False)
            sFormat = CStr(pColl.GetValueString(K_Format, ""))
            sValue = CStr(pColl.GetValueString(K_FldIndex, ""))
            Try
                ' CInt of an empty string throws, so an absent FLDINDEX becomes -1 through the
                ' catch.
                nFldIndex = CInt(sValue)
            Catch ex As Exception
                nFldIndex = -1
            End Try
            Try
                If nFldIndex < 0 Then
                    sValue = CStr(pColl.GetValueString(K_Row, ""))
                    nRow = CInt(sValue)
                    sValue = CStr(pColl.GetValueString(K_Col, ""))
                    nCol = CInt(sValue)
                End If
            Catch ex As Exception
                nCol = -1
                nRow = -1
            End Try
            ' True when any of the three outputs was set to something other than -1.
            bOK = Not (nFldIndex = -1 And nCol = -1 And nRow = -1)
        Catch ex As Exception
            bOK = False
        End Try
        Return bOK
    End Function
    ''' <summary>
    ''' Merges parameters with the layer's own additional params taking precedence: a layer value
    ''' EXCELWORKSHEET=Flows beats a global EXCELWORKSHEET=Sheet1, while a global EXCELVISIBLE=0
    ''' absent from the layer is added. A repeated key in the layer params throws on Add; the error
    ''' is logged and the partly built table is returned without the global entries.
    ''' </summary>
    Public Shared Function GetHtParamsLocal(ByVal pApLayer As ApLayer, ByVal htParams As Hashtable) As Hashtable
        Dim retHT As New Hashtable
        Dim de As DictionaryEntry
        Dim pColl As dCollection
        Dim sName As String
        Try
            pColl = pApLayer.GetAdditionalParams("", ";", "=", False)
            If Not pColl Is Nothing Then
                For Each sName In pColl.ReturnKeys
                    retHT.Add(sName, pColl.GetValueString(sName, ""))
                Next
            End If
            If Not htParams Is Nothing Then
                For Each de In htParams
                    sName = CStr(de.Key)
                    If Not retHT.ContainsKey(sName) Then
                        retHT.Add(de.Key, de.Value)
                    End If
                Next
            End If
        Catch ex As Exception
            ApConfig.Write2Log("getHTParamsLocal, " & ex.ToString, False, -1, True, "")
        End Try
        Return retHT
    End Function
    ''' <summary>
    ''' Shows the strings in a list dialog owned by the application window and returns the chosen
    ''' string, or "" on cancel or error. The preselected entry is the last one equal to
    ''' selectedItem, because later matches overwrite earlier ones, and the first entry when none
    ''' match.
    ''' </summary>
    Public Shared Function GetInputFromList(ByVal strArray As ArrayList, Optional ByVal sMsg As String = "This list", Optional ByVal pApp As IApplication = Nothing, Optional ByVal selectedItem As String = "") As String
        Dim i, nCnt As Integer
        Dim pListDialog As IListDialog
        Dim hwnd As Long
        Dim sRet As String
        Dim iChoice As Integer = 0
        sRet = ""
        Try
            If Not pApp Is Nothing Then
                hwnd = pApp.hWnd
            Else
                hwnd = 0
            End If
            nCnt = strArray.Count
            If nCnt >= 0 Then
                pListDialog = New ListDialog
                For i = 0 To nCnt - 1
                    ApConfigWork.s = CStr(strArray.Item(i))
                    If ApConfigWork.s = selectedItem Then iChoice = i
                    pListDialog.AddString(ApConfigWork.s)
                Next
                If pListDialog.DoModal(sMsg, iChoice, CInt(hwnd)) = True Then
                    sRet = CStr(strArray.Item(pListDialog.Choice))
                End If
            End If
        Catch Ex As Exception
            sRet = ""
        End Try
        Return sRet
    End Function
    Public Shared Sub ResetDefaultLocation(ByVal pApp As IApplication, ByVal pApProgMgr As ApProgworkMgr, _
                   Optional ByVal sConfigName As String = "All Applications", _
                   Optional ByVal arAppNodes As ArrayList = Nothing)
        ' The document is cast before the Try block, so a Nothing pApp raises to the caller
        ' instead of being swallowed.
        Dim m_application As IMxDocument = CType(pApp.Document, IMxDocument)
        ' An empty name falls back to the HydroConfig node, while the default "All Applications"
        ' means every name in arAppNodes.
        If sConfigName = "" Then
            sConfigName = K_HydroConfigName 'default config file
        End If
        Dim pMap As IMap
        Dim pMsg As String
        Dim i, k As Integer
        Dim pMapName As String
        Try
            If Not pApProgMgr Is Nothing Then
                ' Every location is reset to the same default-location resource string, first at
                ' application level (empty map name) and then once per map using its element name.
                pMsg = pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_DefaultLocation)
                If sConfigName.Equals("All Applications") Then
                    ' With "All Applications" and no arAppNodes list, the loop throws and the
                    ' catch swallows it, so nothing is reset.
                    For k = 0 To arAppNodes.Count - 1
                        sConfigName = CStr(arAppNodes.Item(k))
                        pApProgMgr.SetVectorLocation(sConfigName, pMsg, "")
                        pApProgMgr.SetRasterLocation(sConfigName, pMsg, "")
                        For i = 0 To m_application.Maps.Count - 1 'use map indexes at array position
                            pMap = m_application.Maps.Item(i)
                            pMapName = pApProgMgr.pUtils.GetMapElementName(m_application, pMap.Name, Nothing)
                            pApProgMgr.SetVectorLocation(sConfigName, pMsg, pMapName)
                            pApProgMgr.SetRasterLocation(sConfigName, pMsg, pMapName)
                        Next
                    Next
                Else
                    pApProgMgr.SetVectorLocation(sConfigName, pMsg, "")
                    pApProgMgr.SetRasterLocation(sConfigName, pMsg, "")
                    For i = 0 To m_application.Maps.Count - 1
                        pMap = m_application.Maps.Item(i)
                        pMapName = pApProgMgr.pUtils.GetMapElementName(m_application, pMap.Name, Nothing)
                        pApProgMgr.SetVectorLocation(sConfigName, pMsg, pMapName)
                        pApProgMgr.SetRasterLocation(sConfigName, pMsg, pMapName)
                    Next

                End If
            Else
                ApConfigBasic.ShowMsg("apframework9 is not loaded.", MsgBoxStyle.OkOnly, "Reset Target Locations", False, -1)
            End If
        Catch Ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Export to Excel simple.
    ''' </summary>
    ''' <returns>-1 if the export finished, 0 otherwise.</returns><remarks></remarks> 
    Public Shared Function Export2ExcelSimpleR(ByVal cApLayers As ApLayers) As Integer
        ' Writes every layer into Sheet1 of one new workbook, then makes Excel visible and reports
        ' the last layer's record count with the elapsed time; the 10,000,000 divisor matches the
        ' number of ticks in a second. Each layer starts again at the same cells, so later layers
        ' overwrite earlier ones where they overlap. Returns CInt(True), which is -1, on success
        ' and 0 after an error.
        Dim t As Long = DateTime.Now.Ticks
        Dim pApLayer As ApLayer
        Dim pLayer As ILayer
        Dim pTable As ITable
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim retValue As Boolean
        Dim pCursor As ICursor = Nothing
        Dim pSelSet As ISelectionSet
        Dim pFeatureLayer As IFeatureLayer
        Dim pFClass As IFeatureClass
        Dim numFeats As Integer
        Dim pStAloneCol As IStandaloneTableCollection
        Dim pStAloneTable As IStandaloneTable
        Dim xlApp As Object
        Dim xlSheet As Object
        Dim nRecCnt As Integer
        Dim i As Integer
        Dim sTableName As String
        Try
            xlApp = CreateObject("Excel.Application")
            xlSheet = xlApp.Workbooks.Add.Sheets("Sheet1")
            For Each pApLayer In cApLayers.Values
                ' The previous layer's cursor is released before a new one is opened; the Finally
                ' block releases the last one.
                If Not pCursor Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If

                pLayer = pApLayer.pLayer
                If pLayer Is Nothing Then
                    pTable = pApLayer.pTable
                    pDataset = pTable
                    pWorkspace = pDataset.Workspace
                    ' Rows 1 and 2 hold the workspace path and dataset name, which is why the
                    ' table itself starts below them with jStartRow 2.
                    xlSheet.Cells(1, 1) = "Workspace"
                    xlSheet.Cells(1, 2) = pWorkspace.PathName
                    xlSheet.Cells(2, 1) = "DSName"
                    xlSheet.Cells(2, 2) = pDataset.Name
                    Try
                        'use the selected records of the table, if any
                        pStAloneCol = ApConfigWork.apProgMgr.pMap
                        sTableName = pDataset.Name
                        For i = 0 To pStAloneCol.StandaloneTableCount - 1
                            pStAloneTable = pStAloneCol.StandaloneTable(i)
                            pDataset = pStAloneTable.Table
                            If pDataset.Name = sTableName Then
                                pSelSet = CType(pStAloneTable, IDisplayTable).DisplaySelectionSet
                                numFeats = pSelSet.Count
                                If numFeats > 0 Then
                                    pSelSet.Search(Nothing, False, pCursor)
                                End If
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                        pCursor = Nothing
                    End Try
                    If pCursor Is Nothing Then
                        numFeats = pTable.RowCount(Nothing)
                        pCursor = pTable.Search(Nothing, False)
                    End If
                    nRecCnt = Export2ExcelSimple(xlSheet, pCursor, numFeats, 2)
                Else
                    If TypeOf (pLayer) Is IFeatureLayer Then
                        pFeatureLayer = CType(pLayer, IFeatureLayer)
                        pDataset = pFeatureLayer.FeatureClass
                        pWorkspace = pDataset.Workspace
                        pFClass = pFeatureLayer.FeatureClass
                        pSelSet = CType(pFeatureLayer, IFeatureSelection).SelectionSet
                        numFeats = pSelSet.Count
                        If numFeats > 0 Then
                            pSelSet.Search(Nothing, False, pCursor)
                        Else
                            pCursor = CType(pFClass.Search(Nothing, False), ICursor)
                            numFeats = pFClass.FeatureCount(Nothing)
                        End If
                        If Not pCursor Is Nothing Then
                            xlSheet.Cells(1, 1) = "Workspace"
                            xlSheet.Cells(1, 2) = pWorkspace.PathName
                            xlSheet.Cells(2, 1) = "DSName"
                            xlSheet.Cells(2, 2) = pDataset.Name
                            nRecCnt = Export2ExcelSimple(xlSheet, pCursor, numFeats, 2)
                        End If
                    End If
                End If
            Next
            xlApp.visible = True
            MsgBox(CStr(nRecCnt) & " Recs exported. dt=" & ApConfigBasic.GetDSMsg(t, -1, 10000000, "0.00", "s"))
            retValue = True
        Catch ex As Exception
            MsgBox("ExportApLayers2Excel. -267" & ex.Message)
            retValue = False
        Finally
            xlSheet = Nothing
            xlApp = Nothing
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        Return CInt(retValue)
    End Function
    ''' <summary>
    ''' Writes a heading row of field names followed by one row per record, skipping blob and
    ''' geometry fields, and returns the number of rows read. Records are placed in blocks of 65534;
    ''' each new block starts one blank column to the right with its own headings. With 3 fields and
    ''' jStartRow 2, records 1 to 65534 fill columns 1-3 from row 4, and record 65535 starts columns
    ''' 5-7 at row 4.
    ''' </summary>
    Public Shared Function Export2ExcelSimple(ByVal xlSheet As Object, ByVal pCursor As ICursor, ByVal nRecs As Integer, Optional ByVal jStartRow As Integer = 0) As Integer
        Dim pRow As IRow
        Dim i As Long
        Dim nfld As Long
        Dim nFldCnt As Integer
        Dim nRec As Integer
        Dim RowTableMin As Integer
        Dim icell As Long
        Dim pFlds() As Long = Nothing
        Dim sFldNames() As String = Nothing
        RowTableMin = 0
        nfld = 0
        nFldCnt = pCursor.Fields.FieldCount
        Dim pField As IField
        Dim iFType As esriFieldType
        Dim nExcelrow As Integer
        ' pFlds maps the output column to the cursor field index, and sFldNames keeps the matching
        ' headings.
        If nFldCnt > 0 Then
            For i = 0 To nFldCnt - 1
                pField = pCursor.Fields.Field(CInt(i))
                iFType = pField.Type
                If iFType <> esriFieldType.esriFieldTypeBlob AndAlso iFType <> esriFieldType.esriFieldTypeGeometry Then
                    ReDim Preserve pFlds(CInt(nfld))
                    ReDim Preserve sFldNames(CInt(nfld))
                    sFldNames(CInt(nfld)) = pField.Name
                    pFlds(CInt(nfld)) = i
                    nfld += 1
                End If
            Next
            nFldCnt = CInt(nfld)
        Else
            pFlds = Nothing
            sFldNames = Nothing
        End If
        ' A cursor whose fields are all blob or geometry leaves both arrays Nothing, so no row is
        ' read and 0 is returned.
        If Not pFlds Is Nothing AndAlso Not sFldNames Is Nothing Then
            nfld = 0
            pRow = pCursor.NextRow
            While Not pRow Is Nothing
                nRec += 1
                Try
                    ' nfld counts written records, so a new heading block begins whenever that
                    ' count reaches a multiple of the block size.
                    If nfld Mod 65534 = 0 Then
                        If RowTableMin > 0 Then
                            ' Adding 1 before later blocks leaves one empty column between blocks.
                            RowTableMin += 1
                        End If
                        For icell = 0 To nFldCnt - 1
                            xlSheet.Cells(1 + jStartRow, RowTableMin + icell + 1) = sFldNames(CInt(icell))
                        Next
                        RowTableMin += nFldCnt
                    End If
                    ' The first record of each block lands two rows below jStartRow, directly
                    ' under the heading row at 1 + jStartRow.
                    nExcelrow = CInt(nfld Mod 65534 + 2 + jStartRow)
                    For icell = 0 To nFldCnt - 1
                        xlSheet.Cells(nExcelrow, RowTableMin - nFldCnt + icell + 1) = pRow.Value(CInt(pFlds(CInt(icell))))
                    Next

                    ' A row whose write fails is swallowed without advancing nfld, so the next
                    ' record overwrites the same sheet row while nRec still counts it.
                    nfld += 1
                Catch ex As Exception
                End Try
                ' Progress is reported every 50 records and only when the shared manager exists.
                If Not ApConfigWork.apProgMgr Is Nothing AndAlso nRec Mod 50 = 0 Then
                    ApConfigWork.apProgMgr.SetMsg("Exporting " & CStr(nFldCnt) & " fields. " & CStr(nRec) & " of " & CStr(nRecs) & " recs exported.")
                End If
                pRow = pCursor.NextRow
            End While
        End If
        Return nRec
    End Function
#End Region
End Class
