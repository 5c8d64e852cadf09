' An ArcMap command fills the model tables from features of input layers in the saved map, with
' both the table layouts and the mapping rules read from the PrepareDataForModelExport section of
' the XML configuration. OnClick checks the document and configuration, then calls PrepareDataWp,
' which checks the configured input layers. PrepareDataWp hands the checked layers to
' PrepareDataWk, which asks before overwriting and calls PopulateModelTable once per ModelTables
' child node. Errors and the success text travel back up through the ByRef exMessage string, and
' the cancel code is never shown. OnClick must run first, because it sets m_doc, m_map,
' m_activeview and m_mousecursor, which the later methods use.
Option Explicit On
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Display
Imports System.Xml

''' <summary>
''' The ComClass attribute registers this command for COM using the three GUID constants below, so
''' ArcMap can create it by class ID.
''' </summary>
<ComClass(PrepareDataForModelExport.ClassId, PrepareDataForModelExport.InterfaceId, PrepareDataForModelExport.EventsId)> _
Public Class PrepareDataForModelExport
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' These identifiers are the command's COM identity, and changing them makes it register as a
    ''' different class.
    ''' </summary>
    Public Const ClassId As String = "E834C0C0-F3C2-4058-9B99-4A2C273485F0"
    Public Const InterfaceId As String = "447638D2-12EF-4E68-B195-DABC6083EDA0"
    Public Const EventsId As String = "CDAD4498-DD55-43D1-830E-FA72498CBAD6"

    ''' <summary>
    ''' Set once in OnCreate from the hook. Every other document, map and status bar access goes
    ''' through it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Helper used by PopulateModelTable to open, copy and look up model tables and rows.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    ''' <summary>
    ''' Help topic read from configuration in OnCreate and used to build the help link in
    ''' PrepareDataWp.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As New PRIREFEN.ApFramework.ApUtilsGen

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Fills the BaseCommand caption, category and help fields, loads the configuration file and
    ''' resolves the help topic.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Prepare Data for Model Export"
        m_message = "Prepare Data for Model Export"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", LoggingLevelConstants.FileOutput, "")
        m_helpFile = ApConfig.helpFileName

        m_helpTopic = PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "PrepareDataForModelExport", PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(PRIREFEN.ApFramework.ApConfigWork.ApKeyConstants.hlpHelpTopic), "", "")
        ' A configuration that gives no topic falls back to the caption, so "Prepare Data for
        ' Model Export" becomes the anchor "Prepare_Data_for_Model_Export" in PrepareDataWp.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Dim exMessage As String

        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            ' The focus map is also taken as the active view, which PrepareDataWk refreshes when
            ' it finishes.
            m_activeview = m_map

            exMessage = ""

            'the following document save condition ensures that layers being read to the table tree will have
            'an initialized workspace 
            If Not PRIREFEN.ApFramework.ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                exMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' The configuration is loaded again on each click and its result is checked here,
            ' unlike the load in OnCreate.
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", LoggingLevelConstants.FileOutput, "") Then
                exMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' The cursor object is kept in a field because PopulateModelTable sets the same cursor
            ' again before its main loop.
            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            PrepareDataWp(exMessage)
            ' exMessage is non-empty on success too, since PrepareDataWk writes a completion text,
            ' so both results and errors appear in this box. Only the cancel code is kept quiet.
            If exMessage <> "" Then
                If exMessage <> CStr(ApGlobals.appMessages.CancelError) Then
                    MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                End If
                Return
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Reads the ApLayers definition and marks each layer as input and all of its fields as
    ''' required. It then asks the framework to resolve those layers against the map, and passes the
    ''' resolved set to PrepareDataWk.
    ''' </summary>
    Private Sub PrepareDataWp(ByRef exMessage As String)
        Dim apTables As PRIREFEN.ApFramework.ApLayers
        Dim parentNodes As PRIREFEN.ApFramework.ApLayers
        Dim layerDefNodes As XmlNode = Nothing

        Try
            layerDefNodes = PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "PrepareDataForModelExport", "ApLayers[@TagName='ApLayers']", "", "")
            If Not layerDefNodes Is Nothing Then
                parentNodes = PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetApLayers(layerDefNodes, "TagName")

                Dim navigationCollection As New ESRI.PRIREFEN.ApFramework.dCollection
                navigationCollection.Add(m_caption, PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpFoundInFile))
                ' The help link joins the install path, the help file name, a fixed page and the
                ' topic with spaces turned into underscores, so topic "Prep Data" gives the anchor
                ' "#Prep_Data".
                navigationCollection.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & _
                 Replace(Trim(m_helpTopic), " ", "_", 1), _
                  PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpHelpFileUrl))
                navigationCollection.Add(m_helpTopic, PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpHelpTopic))
                ' The value 1 is passed under the progress bar parameters key of the navigation
                ' collection.
                navigationCollection.Add(1, PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpProgressBarParameters))
                navigationCollection.Add(m_map.Name, PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpMapName))
                navigationCollection.Add(HMSConfig.HMSConfigNodeName, PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.hlpDescription))

                For Each apTable As PRIREFEN.ApFramework.ApLayer In parentNodes.Values
                    apTable.ForInput = True
                    ' Only the Subbasin and River layers stay mandatory, and every other layer may
                    ' be absent from the map.
                    If apTable.TagName <> "Subbasin" And apTable.TagName <> "River" Then
                        apTable.AllowNull = True
                    End If

                    For Each apField As PRIREFEN.ApFramework.ApField In apTable.Fields.Values
                        apField.MustExist = 1
                    Next
                Next

                Dim nodewiseValidateParamsCollection As ESRI.PRIREFEN.ApFramework.dCollection = _
                PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetApLayersByCollection(parentNodes, navigationCollection)


                ' GetApLayersByCollection returns a collection whose item 0 holds the resolved
                ' layers, or Nothing, and whose item 1 holds an ApError.
                apTables = CType(nodewiseValidateParamsCollection.GetValue(0), ESRI.PRIREFEN.ApFramework.ApLayers)

                ' When both the layers and the error object are Nothing, exMessage stays empty and
                ' OnClick shows nothing.
                If apTables Is Nothing Then
                    Dim errorObject As ESRI.PRIREFEN.ApFramework.ApError = CType(nodewiseValidateParamsCollection.GetValue(1), _
                    ESRI.PRIREFEN.ApFramework.ApError)
                    If Not (errorObject Is Nothing) Then
                        exMessage = errorObject.Message
                        Return
                    End If
                Else
                    PrepareDataWk(apTables, exMessage)
                End If
            Else
                ' Without an ApLayers node nothing is validated, and this text goes back to
                ' OnClick for display.
                exMessage = "Model export data preparation definition is not defined in the XML."
            End If

        Catch ex As Exception
            exMessage = ex.Message

        Finally
            If Not layerDefNodes Is Nothing Then
                layerDefNodes = Nothing
            End If
        End Try
    End Sub

    '###################################################################################################  
    Public Function PrepareDataWk(ByVal apLayers As PRIREFEN.ApFramework.ApLayers, _
                                   ByRef exMessage As String) As String
        ' Asks the user to confirm, then fills every table group listed under ModelTables, one
        ' child node at a time, in document order. Callers read exMessage; the return value is set
        ' only in the Catch.
        Dim i As Long
        Dim msgOkCancel As MsgBoxResult
        Dim msgPrompt As String
        Dim modelMethodsNodes As XmlNode
        Dim modelMethodsNodeChildNode As XmlNode

        Try
            msgPrompt = "The model tables will be overwritten. If you want to preserve current values, copy or rename the tables and try again!"
            msgPrompt = msgPrompt & vbCrLf & "Do you want to continue?"
            ' Answering No leaves exMessage unchanged, so OnClick, which passed in an empty
            ' string, shows no message.
            msgOkCancel = MsgBox(msgPrompt, vbYesNo, m_caption)
            If msgOkCancel = vbNo Then
                Exit Function
            End If
            modelMethodsNodes = PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "PrepareDataForModelExport", "ModelTables[@TagName='ModelTables']", "", "")
            ' exMessage is cleared before each node, so any non-empty text after a call means that
            ' node failed or was cancelled. Either way the loop stops, and later nodes are not
            ' processed.
            For i = 0 To modelMethodsNodes.ChildNodes.Count - 1
                modelMethodsNodeChildNode = modelMethodsNodes.ChildNodes.Item(i)
                exMessage = ""
                PopulateModelTable(apLayers, modelMethodsNodeChildNode, exMessage)
                If exMessage <> "" Then
                    If exMessage <> CStr(ApGlobals.appMessages.CancelError) Then
                        Exit Function
                    Else
                        Exit Function
                    End If
                End If
            Next i
            ' Reached only when every node returned an empty message, and OnClick then shows this
            ' text.
            exMessage = m_caption & " successfully completed."

        Catch ex As Exception
            ' ToString includes the stack trace along with the message.
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Runs on every exit, including a No answer, so the map redraws any standalone tables
            ' that were replaced.
            m_activeview.Refresh()
        End Try
    End Function

    ''' <summary>
    ''' For one ModelTables node, each target table is opened or created in the input data's
    ''' geodatabase, emptied and added to the map. Each table is then filled inside one edit session
    ''' from the source features whose coded domain value matches the target's tag. Extra fields
    ''' come from a join to a second layer.
    ''' </summary>
    Public Function PopulateModelTable(ByVal apLayers As PRIREFEN.ApFramework.ApLayers, ByVal modelMethodsNode As XmlNode, ByRef exMessage As String) As String
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pStandloneTable As IStandaloneTable
        Dim pStandloneTableCollection As IStandaloneTableCollection
        Dim pStatusBar As IStatusBar
        Dim pTrackCancel As ITrackCancel
        Dim valueMappingCollection As PRIREFEN.ApFramework.dCollection
        Dim pProgressBar As IStepProgressor
        Dim apFields As PRIREFEN.ApFramework.ApFields
        Dim apField As PRIREFEN.ApFramework.ApField

        Dim pFeature As IFeature
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim foreignKeyField As IField
        Dim pForeignkeyName As String
        Dim sourceFieldName As String
        Dim sourceVal, fromApPrimaryKeyVal As Object
        Dim sourceFeatureClass As IFeatureClass
        Dim qfModelTable As IQueryFilter
        Dim layerName As String
        Dim hMSTableName As String
        Dim pDataset As IDataset
        Dim targetLayers As PRIREFEN.ApFramework.ApLayers
        Dim modelTables As Hashtable
        Dim index As Long
        Dim pRow As IRow
        Dim pTargetTable As ITable
        Dim apSourceLayer As PRIREFEN.ApFramework.ApLayer
        Dim pCodedValueDomain As ICodedValueDomain
        Dim pSourceField As IField
        Dim pSourceFeatureLayer As IFeatureLayer
        Dim codeVal As String
        Dim pApField As PRIREFEN.ApFramework.ApField
        Dim pApLayer As PRIREFEN.ApFramework.ApLayer
        Dim pSourceFeatureClass2 As IFeatureClass
        Dim pSourceFeature2 As IFeature
        Dim pSourceFeatureCursor2 As IFeatureCursor
        Dim sourceFeatureLayer2Name As String
        Dim pSourceFeatureLayer2 As IFeatureLayer
        Dim primarykeyFieldName As String
        Dim geodatabase As IWorkspace
        Dim pFeatureWorkspace2 As IFeatureWorkspace
        Dim templateWorkspace As IWorkspace
        Dim parentFeatureWorkspace As IFeatureWorkspace
        Dim index2 As Long
        Dim indexFeatureId As Long
        Dim indexSource As Long

        Try
            ' Maps target table name to the opened ITable. The second loop reads tables back from
            ' it by name.
            modelTables = New Hashtable
            ' The install workspace acts as a template source for model tables that the data
            ' geodatabase does not yet have.
            templateWorkspace = m_hmsFunctions.GetHMSInstallWorkspace(m_app)
            parentFeatureWorkspace = TryCast(templateWorkspace, IFeatureWorkspace)

            ' Only the first input layer is read, and its workspace becomes the geodatabase where
            ' model tables are opened, written and edited.
            For Each layer As ESRI.PRIREFEN.ApFramework.ApLayer In apLayers.Values
                pFeatureLayer = CType(layer.pLayer, IFeatureLayer)
                pFeatureClass = pFeatureLayer.FeatureClass
                Exit For
            Next

            pDataset = TryCast(pFeatureClass, IDataset)
            geodatabase = pDataset.Workspace
            pFeatureWorkspace2 = TryCast(geodatabase, IFeatureWorkspace)

            ' The focus map is used through its standalone table interface so the refreshed tables
            ' can be listed in the table of contents.
            pStandloneTableCollection = m_doc.FocusMap

            If Not modelMethodsNode Is Nothing Then
                targetLayers = PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetApLayers(modelMethodsNode, "TagName")

                For Each targetApLayer As ESRI.PRIREFEN.ApFramework.ApLayer In targetLayers.Values
                    ' A table missing from the data geodatabase is copied from the template
                    ' workspace and then reopened from the data geodatabase, so writes never go to
                    ' the install copy.
                    pTargetTable = m_hmsFunctions.OpenTable(pFeatureWorkspace2, targetApLayer.Name)
                    If pTargetTable Is Nothing Then
                        pTargetTable = m_hmsFunctions.OpenTable(parentFeatureWorkspace, targetApLayer.Name)
                        If Not pTargetTable Is Nothing Then
                            m_hmsFunctions.CopyTableToWorkspace(pFeatureWorkspace2, pTargetTable, targetApLayer.Name, Nothing)
                        End If
                        pTargetTable = m_hmsFunctions.OpenTable(pFeatureWorkspace2, targetApLayer.Name)
                    End If

                    Try
                        ' Deleting with no filter removes every row, which is the overwrite the
                        ' user confirmed. Any error while deleting is ignored.
                        pTargetTable.DeleteSearchedRows(Nothing)
                    Catch ex2 As Exception
                    End Try
                    ' Hashtable.Add throws on a duplicate key, so two target layers with the same
                    ' name in one node end in the Catch.
                    modelTables.Add(targetApLayer.Name, pTargetTable)

                    ' Any standalone table of the same name is removed first, so the map holds
                    ' only one entry, and that entry points at the table just opened.
                    pStandloneTable = m_hmsFunctions.ReturnStandAloneTable(pStandloneTableCollection, targetApLayer.Name)

                    If Not pStandloneTable Is Nothing Then
                        pStandloneTableCollection.RemoveStandaloneTable(pStandloneTable)
                    End If

                    pStandloneTable = New ESRI.ArcGIS.Carto.StandaloneTableClass
                    pStandloneTable.Table = pTargetTable
                    pStandloneTable.Name = targetApLayer.Name

                    pStandloneTableCollection.AddStandaloneTable(pStandloneTable)
                Next
            End If

            pStatusBar = m_app.StatusBar
            pProgressBar = pStatusBar.ProgressBar
            pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker

            pProgressBar.Show()
            ' Range, message and step are set only for more than one table, and the stepping at
            ' the end of the loop uses the same condition.
            If modelTables.Count > 1 Then
                pProgressBar.MaxRange = modelTables.Count
                pProgressBar.MinRange = 0
                pProgressBar.Message = m_caption
                pProgressBar.StepValue = 1
                pProgressBar.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = m_caption

            '########################################################################################################
            ' Loop thru the model tables
            index = 0

            ' One edit session wraps all row writes. Cancel, a null HydroID and the Catch stop it
            ' without saving, and only the normal end saves.
            ApConfig.startEditor(geodatabase, pSourceFeatureClass2)

            For Each targetApLayer As ESRI.PRIREFEN.ApFramework.ApLayer In targetLayers.Values
                index = index + 1

                ' Continue reports false once the user cancels, for example with Esc; edits are
                ' then discarded and the cancel code goes back up the chain.
                If Not pTrackCancel.Continue() Then
                    ApConfig.stopEditor(geodatabase, False, "")
                    exMessage = CStr(ApGlobals.appMessages.CancelError)
                    Exit Function
                End If
                ' The target layer's extra parameters are split on ";" and "=". PARAMLAYER names
                ' the source layer tag, and PARAMFIELD names the source field whose domain selects
                ' features.
                valueMappingCollection = targetApLayer.GetAdditionalParams("", ";", "=", False)
                ' With no parameters, layerName and hMSTableName keep the values from the previous
                ' target table.
                If Not valueMappingCollection Is Nothing Then
                    layerName = valueMappingCollection.GetValueString("PARAMLAYER", "")
                    hMSTableName = valueMappingCollection.GetValueString("PARAMFIELD", "")
                End If

                pApLayer = apLayers.GetApLayerByTagName(layerName)
                pSourceFeatureLayer = CType(pApLayer.pLayer, IFeatureLayer)
                pSourceFeatureClass2 = pSourceFeatureLayer.FeatureClass

                pTargetTable = CType(modelTables(targetApLayer.Name), ITable)
                targetApLayer.Fields.UpdateFieldsIndex(pTargetTable)
                pApLayer.Fields.UpdateFieldsIndex(pSourceFeatureClass2)

                pSourceField = pSourceFeatureClass2.Fields.Field(pApLayer.Fields.GetApFieldByTagName(hMSTableName).index)
                pCodedValueDomain = CType(pSourceField.Domain, ICodedValueDomain)
                ' The code looked up is the domain code matching the target layer's tag name, so
                ' each target table receives only the source features carrying that code.
                codeVal = HMSFunctions.ReturnCodedValueDomainCode2(pCodedValueDomain, targetApLayer.TagName)


                qfModelTable = New QueryFilter
                ' The code is quoted as a string and its apostrophes are doubled, so code A'B
                ' becomes field = 'A''B'.
                qfModelTable.WhereClause = pSourceField.Name & " = '" & Replace(codeVal, "'", "''") & "'"

                'need to query the source table here to fetch the one corresponding to the specific model table attributes only rather than all attributes
                pFeatureCursor = pSourceFeatureClass2.Search(qfModelTable, False)
                pFeature = pFeatureCursor.NextFeature()
                ' The HYDROID position is taken from the field indexes refreshed just above
                ' against the source feature class.
                index2 = pApLayer.Fields.GetApFieldByTagName("HYDROID").index

                While Not pFeature Is Nothing
                    sourceVal = pFeature.Value(index2)
                    ' One null HydroID stops the whole run and discards all edits made so far,
                    ' including rows already stored for earlier tables.
                    If IsDBNull(sourceVal) Then
                        exMessage = "Null HydroID found for " & pApLayer.AliasName & " layer!"
                        ApConfig.stopEditor(geodatabase, False, "")
                        Exit Function
                    End If
                    ' The HydroID is converted with Val and then CLng, so a stored 42.0 finds the
                    ' target row for 42. Features with no matching row are skipped.
                    pRow = m_hmsFunctions.ReturnRowFromModelTables(modelTables, CLng(Val(sourceVal)), targetApLayer.Name)
                    If Not pRow Is Nothing Then
                        ' FindField returns -1 for a missing field. The > 0 test also skips a
                        ' field found at position 0.
                        indexFeatureId = pTargetTable.FindField("FEATUREID")
                        If indexFeatureId > 0 Then
                            pRow.Value(indexFeatureId) = CDbl(Val(sourceVal))
                        End If

                        apFields = targetApLayer.Fields
                        For Each apField In apFields.Values
                            ' Each target field may name a SOURCELAYER, SOURCEFIELD, PRIMARYKEY
                            ' and FOREIGNKEY. The current feature's PRIMARYKEY value is matched
                            ' against FOREIGNKEY in SOURCELAYER, and that feature's SOURCEFIELD is
                            ' copied into the target field of the same name.
                            valueMappingCollection = apField.GetAdditionalParams("", ";", "=", False)
                            If Not valueMappingCollection Is Nothing Then
                                sourceFeatureLayer2Name = valueMappingCollection.GetValueString("SOURCELAYER", "")
                                sourceFieldName = valueMappingCollection.GetValueString("SOURCEFIELD", "")
                                primarykeyFieldName = valueMappingCollection.GetValueString("PRIMARYKEY", "")
                                pForeignkeyName = valueMappingCollection.GetValueString("FOREIGNKEY", "")
                                'Need to join to the source feature layer and then to the one actually being updated as follows:
                                apSourceLayer = apLayers.GetApLayerByTagName(sourceFeatureLayer2Name)

                                pSourceFeatureLayer2 = CType(apSourceLayer.pLayer, IFeatureLayer)
                                sourceFeatureClass = pSourceFeatureLayer2.FeatureClass
                                apSourceLayer.Fields.UpdateFieldsIndex(sourceFeatureClass)
                                foreignKeyField = sourceFeatureClass.Fields.Field(apSourceLayer.Fields.GetApFieldByTagName(pForeignkeyName).index)
                                fromApPrimaryKeyVal = pFeature.Value(pApLayer.Fields.GetApFieldByTagName(primarykeyFieldName).index)

                                qfModelTable = New QueryFilter
                                ' The key value is joined without quotes, so it works as a numeric
                                ' comparison. For example, a key of 12 gives "field = 12".
                                qfModelTable.WhereClause = foreignKeyField.Name & " = " & fromApPrimaryKeyVal

                                pSourceFeatureCursor2 = sourceFeatureClass.Search(qfModelTable, False)
                                pSourceFeature2 = pSourceFeatureCursor2.NextFeature()
                                ' Only the first matching feature is read, and the cursor is
                                ' released at once, so later matches are ignored.
                                Marshal.ReleaseComObject(pSourceFeatureCursor2)
                                pSourceFeatureCursor2 = Nothing

                                If Not pSourceFeature2 Is Nothing Then
                                    pApField = apSourceLayer.Fields.GetApFieldByTagName(sourceFieldName)
                                    If Not pApField Is Nothing Then
                                        indexSource = pApField.index

                                        ' A source field index of 0 is treated as not found and
                                        ' leaves the target field unchanged.
                                        If indexSource > 0 Then
                                            Dim indexNew As Long = pRow.Table.FindField(apField.Name)
                                            If indexNew > 0 Then
                                                pRow.Value(indexNew) = pSourceFeature2.Value(indexSource)
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        ' The row is written once, after FEATUREID and all mapped fields are set.
                        pRow.Store()
                    End If
                    pFeature = pFeatureCursor.NextFeature()
                End While
                ' The feature cursor is released before the next target table opens its own.
                If pFeatureCursor IsNot Nothing Then
                    Marshal.ReleaseComObject(pFeatureCursor)
                    pFeatureCursor = Nothing
                End If
                If modelTables.Count > 1 Then
                    pProgressBar.Step()
                    ' The index is joined straight onto the text, giving for example "Preparing
                    ' data for model export2.. Hit Esc to Cancel".
                    pProgressBar.Message = "Preparing data for model export" & index & ".. Hit Esc to Cancel"
                End If
            Next

            ' The edit session is saved only after every target table in this node has been
            ' filled.
            ApConfig.stopEditor(geodatabase, True, "")

        Catch ex As Exception
            ' Any error discards the edits of this node and sends the full exception text up the
            ' chain.
            ApConfig.stopEditor(geodatabase, False, "")
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Runs on every exit. It hides the progress bar and releases a feature cursor left
            ' open by an error or an early exit.
            If Not pProgressBar Is Nothing Then
                pProgressBar.Hide()
            End If
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try
    End Function

End Class
