' Builds a meteorologic model file and, where allowed, a matching gage file from a subbasin
' polygon layer and a gage polygon layer, run as a map command. OnClick checks that the map
' document is saved and the configuration loads. GageWeightsWp then resolves the two input layers
' through the layer-definition framework and hands them to GageWeightsWk. GageWeightsWk intersects
' the layers, or reuses an earlier intersection, and stores each piece's area share of its gage
' and of its subbasin. It then writes, for every subbasin, each overlapping gage with a volume
' weight, and passes a status or error text back through a ByRef string that OnClick shows to the
' user.
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework



''' <summary>
''' A toolbar command whose COM identity is fixed by the three GUID constants below; the base
''' command fields set in OnCreate supply its caption, category and help.
''' </summary>
<ComClass(GageWeights.ClassId, GageWeights.InterfaceId, GageWeights.EventsId)> _
Public Class GageWeights
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "a2288227-81c2-4da8-aeb2-89d280f1465c"
    Public Const InterfaceId As String = "3fa1a1dc-4e00-4a68-8104-77b44b0a64b5"
    Public Const EventsId As String = "651b2098-3a2a-4a83-aa8d-2ab301f4cdea"
#End Region
    ''' <summary>
    ''' The application hook is stored once in OnCreate; the document, focus map and active view are
    ''' read again on every click, so they follow whichever map is current.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' Shared geoprocessor that runs the intersect and delete-field tools; its AddOutputsToMap
    ''' setting is saved before the intersection and restored after the percentage pass.
    ''' </summary>
    Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    ''' <summary>
    ''' Created fresh at the start of each GageWeightsWk run; it opens the intersection output and
    ''' opens and closes the edit sessions around the percentage updates.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Fills the base command fields and resolves the help topic; the configuration must be loaded
    ''' before the help parameter lookup can read it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Gage Weights"
        m_message = "Gage Weights"
        m_name = m_category & "_" & m_caption

        m_toolTip = m_caption
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GageWeights", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyHelpTargetPage), "", "")
        ' Falls back to the caption when no help page is configured, so the help URL built later
        ' always has a topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    ''' <summary>
    ''' Entry point for the command: it validates the document and configuration, then runs the
    ''' workflow and reports whatever text comes back in sb.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            Dim sb As String = ""

            ' The workflow reads the map name and workspace paths, so an unsaved document stops
            ' the run here with a prompt.
            If Not (ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True)) Then
                sb = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(sb, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' Configuration is reloaded on each click, and a failed load ends the run before any
            ' layer or file work starts.
            If Not (ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")) Then
                sb = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(sb, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' Cursor style 2 stays set while the long-running intersection and file writing
            ' happen.
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' GageWeightsWp returns its result only through sb: empty means no message, and any
            ' other text is shown or suppressed below.
            GageWeightsWp(sb)

            If Not (sb = "") Then
                ' A message equal to the text of 20000 counts as a silent cancel, so no dialog
                ' appears; any other non-empty text is shown.
                If sb <> CStr(20000) Then
                    MsgBox(sb, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If

        Catch ex As System.Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Declares the two input layers and their required fields, asks the framework to match them to
    ''' map layers, and then calls GageWeightsWk. If the framework returns no layers and no error,
    ''' exMessage stays empty and OnClick shows nothing.
    ''' </summary>
    Private Sub GageWeightsWp(ByRef exMessage As String)
        Try

            Dim pApField As ApField
            Dim pApFields As ApFields
            Dim pApLayer As ApLayer
            Dim pApLayers = New ApLayers

            ' The "Subbasin" definition needs NAME and HYDROID; the NAME values become the
            ' subbasin labels in the met file.
            pApLayer = pApLayers.Create("Subbasin", True, ApLayer.ApLayerType.FeatureLayer)

            pApFields = pApLayer.Fields
            pApField = pApFields.Create("NAME", ApField.ApFieldMustExist.FieldIsNullble, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.FieldIsNullble, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApLayer.Fields = pApFields
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' The "GagePoly" definition needs NAME and HYDROID as well; its canvas coordinate
            ' fields may be empty.
            pApLayer = pApLayers.Create("GagePoly", True, ApLayer.ApLayerType.FeatureLayer)

            pApFields = pApLayer.Fields
            pApField = pApFields.Create("NAME", ApField.ApFieldMustExist.FieldIsNullble, esriFieldType.esriFieldTypeString)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.FieldIsNullble, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("CANVASX", ApField.ApFieldMustExist.EmptyFieldIsValid, esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("CANVASY", ApField.ApFieldMustExist.EmptyFieldIsValid, esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FROMCANVASX", ApField.ApFieldMustExist.EmptyFieldIsValid, esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FROMCANVASX", ApField.ApFieldMustExist.EmptyFieldIsValid, esriFieldType.esriFieldTypeDouble)
            pApFields.Add(pApField, pApField.TagName)
            pApLayer.Fields = pApFields
            pApLayers.Add(pApLayer, pApLayer.TagName)


            Dim pColl_Layer_Function As dCollection
            Dim pColl_Basins_Param As New dCollection

            ' Each parameter is keyed by a resource string, so the framework finds it by the
            ' configured key name rather than by its position in the collection.
            pColl_Basins_Param.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyHelpFunctionName))
            pColl_Basins_Param.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(Me.m_helpTopic), " ", "_"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyHelpFileAndTopic))
            pColl_Basins_Param.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyHelpTargetPage))
            ' Tells the framework how many layers must be resolved; here the value is 1.
            pColl_Basins_Param.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyLayerNumRequired))
            pColl_Basins_Param.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyFunctionScratchWS))
            pColl_Basins_Param.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.keyFunctionConfigNode))

            ' The returned collection holds the resolved layers at index 0 and an ApError at index
            ' 1 when resolution fails.
            pColl_Layer_Function = ApConfigWork.apProgMgr.GetApLayersByCollection(pApLayers, pColl_Basins_Param)
            If (pColl_Layer_Function Is Nothing) Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            End If

            pApLayers = pColl_Layer_Function.GetValue(0)
            ' When the layers are missing, the error message is passed on if there is one; with no
            ' error object the method ends quietly.
            If (pApLayers Is Nothing) Then
                Dim pApError As ApError
                pApError = CType(pColl_Layer_Function.GetValue(1), ApError)
                If Not (pApError Is Nothing) Then
                    exMessage = pApError.Message
                    Exit Sub
                End If
            Else
                GageWeightsWk(pApLayers, exMessage)
            End If

        Catch ex As System.Exception
            exMessage = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole computation and file writing, and reports its outcome in exMessage. The
    ''' function result is set to the text of 20000 only when the user cancels the file dialog or
    ''' refuses to overwrite the met file. Every exit path, including cancels and errors, passes
    ''' through the Finally block, which closes the writers and streams and releases the cursors.
    ''' </summary>
    Public Function GageWeightsWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String

        ' Counts the feature stores since the edit session was last reopened; it drives the
        ' restart every 1000 rows in the percentage loop.
        Dim intCurrentYear As Long = 0
        Dim rowsOC As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim rowsOC1 As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeat As IFeature
        Dim vKey As Object

        Dim tableP As ITable
        Dim pDisplayTable As IDisplayTable
        Dim pDataset As IDataset
        Dim pGeoDataset As IGeoDataset

        Dim rowP As IRow
        Dim colP As ICursor
        Dim line As StreamWriter = Nothing
        Dim line1 As StreamWriter = Nothing
        Dim gageFileStream As FileStream
        Dim metFileStream As FileStream
        Dim unitSys As String
        Dim vArr As IVariantArray
        Dim outFeatureClass As IFeatureClass
        Dim apFeature As IFeature
        Dim newFeatureLayer As IFeatureLayer
        Dim outFileInfo As FileInfo
        Dim overWrite As Boolean
        Dim totalPctArea As Double
        Dim fromRatioToPctTo As Double
        Dim pctAreaCount As Integer
        Dim outFields As ESRI.ArcGIS.esriSystem.ISet
        Dim outRows As ESRI.ArcGIS.esriSystem.ISet

        Dim featToA As IFeature
        Dim joinedRelationship1 As IRelationshipClass
        Dim joinedRelationship As IRelationshipClass
        Dim classOC_ArAreaField As Integer
        Dim classOC_pctField As Integer
        Dim classOC_pctToField As Integer
        Dim classOC_keyFromField As Integer
        Dim classOC_keyToField As Integer
        Dim classOC_ArAreaToField As Integer
        Dim classOC_ArAreaFromField As Integer
        Dim pGPUtilities As IGPUtilities2

        Dim statusBar As IStatusBar
        Dim prgBar As IStepProgressor = Nothing
        Dim classOC_pct1Field As Integer
        Dim presentFeature As IFeature
        Dim resourcePath As String
        Dim metPath As String
        Dim gagePath As String
        Dim metFilePathForm As frmMetFileSelection
        Dim outFCPath As String
        Dim modelFileName As String
        Dim hmsVersion As String
        Dim blnErr As Boolean


        m_gpUtilities = New GPUtilities
        Try

            Dim pApLayerGage As ApLayer
            Dim featureLayerGage As IFeatureLayer
            Dim featureClassGage As IFeatureClass
            Dim apFldGageName As ApField
            Dim apFldGageHydroId As ApField

            ' UpdateFieldsIndex must run before any ApField.index is read, because those indexes
            ' are looked up against this specific feature class.
            pApLayerGage = apLayers.GetApLayerByTagName("GagePoly")
            featureLayerGage = pApLayerGage.pLayer
            featureClassGage = featureLayerGage.FeatureClass
            pApLayerGage.Fields.UpdateFieldsIndex(featureClassGage)
            apFldGageName = pApLayerGage.Fields.GetApFieldByTagName("NAME")
            apFldGageHydroId = pApLayerGage.Fields.GetApFieldByTagName("HYDROID")

            Dim pApLayerSub As ApLayer
            Dim featureLayerSub As IFeatureLayer
            Dim featureClassSub As IFeatureClass
            Dim apFldSubName As ApField
            Dim apFldSubHydroId As ApField

            pApLayerSub = apLayers.GetApLayerByTagName("Subbasin")
            featureLayerSub = pApLayerSub.pLayer
            featureClassSub = featureLayerSub.FeatureClass
            pApLayerSub.Fields.UpdateFieldsIndex(featureClassSub)
            apFldSubName = pApLayerSub.Fields.GetApFieldByTagName("NAME")
            apFldSubHydroId = pApLayerSub.Fields.GetApFieldByTagName("HYDROID")

            ' The subbasin class's workspace holds the intersection output, and its extent bounds
            ' the gage query later on.
            pDataset = featureClassSub
            Dim pWorkspace As IWorkspace = pDataset.Workspace
            pGeoDataset = featureClassSub
            resourcePath = ApConfigWork.apProgMgr.GetRasterLocation(HMSConfig.HMSConfigNodeName, m_map.Name)
            ' Adds a trailing backslash so that file names can be appended directly, for example
            ' "C:\data" becomes "C:\data\".
            resourcePath = IIf(Right(resourcePath, 1) = "\", resourcePath, resourcePath & "\")
            modelFileName = ApConfigWork.apProgMgr.pMap.Name


            ' The default met file is named after the map, inside the configured raster location.
            metPath = resourcePath & modelFileName & ".met"
            ' Only one selection form is kept in the shared slot, so any earlier instance is
            ' closed before a new one replaces it.
            If Not HMSMetFileSelectionForms.MetFilePathForm Is Nothing Then
                HMSMetFileSelectionForms.MetFilePathForm.Close()
            End If
            metFilePathForm = New frmMetFileSelection(resourcePath)
            HMSMetFileSelectionForms.MetFilePathForm = metFilePathForm
            HMSMetFileSelectionForms.MetFilePathForm.txtMetFile.Text = metPath
            HMSMetFileSelectionForms.MetFilePathForm.ShowDialog()
            ' After the dialog closes, an empty shared form slot is treated as a cancel.
            If HMSMetFileSelectionForms.MetFilePathForm Is Nothing Then
                GageWeightsWk = CStr(20000)
                Exit Try
            End If

            metPath = HMSMetFileSelectionForms.MetFilePathForm.txtMetFile.Text
            ' Replaces the last four characters of the chosen path, so "C:\m\basin.met" becomes
            ' "C:\m\basin.gage".
            gagePath = metPath.Substring(0, metPath.Length - 4) & ".gage"
            outFileInfo = New FileInfo(metPath)

            ' Declining to overwrite the met file cancels the run; accepting deletes the old file
            ' so the new one starts empty.
            If outFileInfo.Exists Then
                Dim overwrite1 As MsgBoxResult = MsgBox(metPath & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Met File Overwrite")
                If overwrite1 = MsgBoxResult.No Then
                    GageWeightsWk = CStr(20000)
                    Exit Try
                End If
                outFileInfo.Delete()
            End If
            metFileStream = New FileStream(metPath, FileMode.OpenOrCreate, FileAccess.Write)
            line = New StreamWriter(CType(metFileStream, Stream))

            ' The gage file is handled more softly. If it exists and the user answers No,
            ' overWrite stays False, the existing gage file is kept and only the met file is
            ' written.
            outFileInfo = New FileInfo(gagePath)
            If outFileInfo.Exists Then
                Dim overwrite1 As MsgBoxResult = MsgBox(gagePath & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Gage File Overwrite")
                If overwrite1 = MsgBoxResult.Yes Then
                    overWrite = True
                    outFileInfo.Delete()
                End If
            Else
                overWrite = True
            End If

            hmsVersion = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "HMSModel", "HMSVersion", "", "")
            ' With no HMSVersion parameter configured, a built-in default version string is
            ' written to both files.
            hmsVersion = IIf(hmsVersion = "", "3.4.0", hmsVersion)

            ' The gage file header is written only when a new gage file is allowed; its name comes
            ' from the met file's base name.
            If (overWrite) Then
                gageFileStream = New FileStream(gagePath, FileMode.OpenOrCreate, FileAccess.Write)
                line1 = New StreamWriter(CType(gageFileStream, Stream))

                'Gage ID
                line1.WriteLine("Gage Manager: " + System.IO.Path.GetFileNameWithoutExtension(metFileStream.Name))
                'HMS version
                line1.WriteLine("     Version: " & hmsVersion)
                'End gage manager
                line1.WriteLine("End:")
                line1.WriteLine("")
            End If

            pGPUtilities = New GPUtilities
            'as this process is in every function and its time consuming to call formatfilename function every time ,cache the filename
            outFCPath = pWorkspace.PathName & "\" & pApLayerSub.TargetDataset & "\" & featureClassGage.AliasName & "_" & pApLayerSub.Name
            ' Any failure to open is swallowed, which leaves outFeatureClass as Nothing and
            ' triggers the intersection below.
            Try
                outFeatureClass = pGPUtilities.OpenFeatureClassFromString(outFCPath)
            Catch openEx As System.Exception
            End Try

            ' The intersection and its percentage fields are built only when the output does not
            ' exist yet; otherwise the stored PCTTO values are reused as they are.
            If (outFeatureClass Is Nothing) Then
                Dim GP As GeoProcessor
                GP = New GeoProcessor

                m_app.StatusBar.Message(0) = "Intersecting " & featureClassGage.AliasName & " with " & pApLayerSub.Name & "..."
                m_mousecursor.SetCursor(2)

                ' Outputs are forced onto the map during the tool run, and the earlier setting is
                ' put back after the percentage loop.
                Dim add_outputs As Boolean = m_geoProcessor.AddOutputsToMap
                m_geoProcessor.AddOutputsToMap = True

                ' Set up the variant array of parameters that will be passed
                ' into the tool
                vArr = New VarArray
                ' The two inputs are passed by alias as one semicolon-separated list, and ONLY_FID
                ' keeps just the source feature ID columns in the output.
                vArr.Add(featureClassGage.AliasName + " ; " + featureClassSub.AliasName)
                vArr.Add(outFCPath)
                vArr.Add("ONLY_FID")

                ' Execute the tool 
                m_geoProcessor.Execute("Intersect_analysis", vArr, Nothing)

                outFeatureClass = CType(m_gpUtilities.OpenDatasetFromLocation(outFCPath), IFeatureClass)

                ' An extra HydroID_1 column is dropped from the output when it is present.
                If (outFeatureClass.FindField("HydroID_1") <> -1) Then
                    vArr = New VarArray
                    vArr.Add(outFCPath)
                    vArr.Add("HydroID_1")

                    m_geoProcessor.Execute("DeleteField_management", vArr, Nothing)
                End If

                ' Adds the key and percentage columns that the loop below fills; each call reports
                ' problems through exMessage.
                GDBHelper.AddFieldToObjectClass(outFCPath, "KEYFROM", "LONG", exMessage, False)
                GDBHelper.AddFieldToObjectClass(outFCPath, "KEYTO", "LONG", exMessage, False)
                GDBHelper.AddFieldToObjectClass(outFCPath, "PCTFROM", "DOUBLE", exMessage, False)
                GDBHelper.AddFieldToObjectClass(outFCPath, "PCTTO", "DOUBLE", exMessage, False)

                newFeatureLayer = New FeatureLayer
                newFeatureLayer.FeatureClass = outFeatureClass

                ' Joins both source classes onto the output through the FID_ columns written by
                ' the intersect, so each display row carries the gage and subbasin attributes next
                ' to the piece.
                GDBHelper.JoinTableToLayer(newFeatureLayer, featureClassGage, "FID_" + featureClassGage.AliasName, featureClassGage.OIDFieldName, exMessage)

                GDBHelper.JoinTableToLayer(newFeatureLayer, featureClassSub, "FID_" + featureClassSub.AliasName, featureClassSub.OIDFieldName, exMessage)

                ' The stores in the loop below run inside this edit session.
                m_gpUtilities.SetupEditSession(outFeatureClass)


                ' The index for each area field is taken from the class that owns it, because each
                ' class may name its area field differently.
                classOC_pctField = outFeatureClass.FindField("PCTFROM")
                classOC_pctToField = outFeatureClass.FindField("PCTTO")
                classOC_keyFromField = outFeatureClass.FindField("KEYFROM")
                classOC_keyToField = outFeatureClass.FindField("KEYTO")
                classOC_ArAreaField = featureClassGage.FindField(featureClassGage.AreaField.Name)
                classOC_ArAreaToField = featureClassSub.FindField(featureClassSub.AreaField.Name)
                classOC_ArAreaFromField = outFeatureClass.FindField(outFeatureClass.AreaField.Name)

                m_app.StatusBar.Message(0) = "Computing area percentage..."

                Dim dataset_gage As IDataset
                dataset_gage = featureClassGage
                Dim dataset_sub As IDataset
                dataset_sub = featureClassSub

                Dim pDataset2 As IDataset
                pDataset2 = outFeatureClass

                ' The joined display table supplies the source areas and IDs, and rowP.OID finds
                ' the matching output feature, which is the one actually updated.
                pDisplayTable = newFeatureLayer
                tableP = pDisplayTable.DisplayTable
                colP = tableP.Search(Nothing, False)
                rowP = colP.NextRow
                Dim gageArea, subArea, fromArea As Double

                Dim cancelTracker As ITrackCancel
                cancelTracker = New ESRI.ArcGIS.Carto.TrackCancel
                ' Checked once per row; a cancel leaves the rows already stored and skips the rest
                ' of the run.
                Do While Not rowP Is Nothing
                    If Not cancelTracker.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Exit Try
                    End If
                    presentFeature = outFeatureClass.GetFeature(rowP.OID)

                    ' Joined columns are qualified as "BrowseName.FieldName", so each lookup names
                    ' the source class explicitly.
                    gageArea = CDbl(rowP.Value(tableP.FindField(dataset_gage.BrowseName & "." & featureClassGage.AreaField.Name)))

                    fromArea = CDbl(rowP.Value(tableP.FindField(pDataset2.BrowseName & "." & outFeatureClass.AreaField.Name)))

                    presentFeature.Value(classOC_keyFromField) = rowP.Value(tableP.FindField(dataset_gage.BrowseName & "." & featureClassGage.OIDFieldName))


                    ' PCTFROM is the piece's share of its gage polygon, for example a 25 km² piece
                    ' of a 100 km² gage gives 25.
                    presentFeature.Value(classOC_pctField) = (fromArea / gageArea) * 100
                    presentFeature.Store()

                    subArea = CDbl(rowP.Value(tableP.FindField(dataset_sub.BrowseName & "." & featureClassSub.AreaField.Name)))
                    presentFeature.Value(classOC_keyToField) = rowP.Value(tableP.FindField(dataset_sub.BrowseName & "." & featureClassSub.OIDFieldName))
                    ' PCTTO is the piece's share of its subbasin, for example 25 km² of a 50 km²
                    ' subbasin gives 50. PCTTO is the value that later becomes the volume weight.
                    presentFeature.Value(classOC_pctToField) = (fromArea / subArea) * 100
                    presentFeature.Store()
                    intCurrentYear = intCurrentYear + 1
                    ' Every 1000 stores, the edit session is closed, garbage collection is forced
                    ' and the session is reopened, after which the counter restarts at 0.
                    If intCurrentYear = 1000 Then
                        m_gpUtilities.CleanupEditSession(False)
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        m_gpUtilities.SetupEditSession(outFeatureClass)
                        intCurrentYear = 0
                    End If
                    rowP = colP.NextRow
                Loop
                ' The final partial batch is closed here.
                m_gpUtilities.CleanupEditSession(False)
                m_geoProcessor.AddOutputsToMap = add_outputs
            End If

            ' This index is read on both paths, so a reused intersection supplies its stored PCTTO
            ' values.
            classOC_pct1Field = outFeatureClass.FindField("PCTTO")
            rowsOC = featureClassSub.Search(Nothing, False)
            ' The progress bar gets a range only when there is more than one subbasin.
            Dim nCount As Long = featureClassSub.FeatureCount(Nothing)
            pFeat = rowsOC.NextFeature
            statusBar = m_app.StatusBar
            prgBar = statusBar.ProgressBar
            prgBar.Show()

            If (nCount > 1) Then
                prgBar.MaxRange = nCount
                prgBar.MinRange = 0
                prgBar.Message = "Defining meteorologic model - Gage Weights."
                prgBar.StepValue = 1
                prgBar.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Defining meteorologic model - Gage Weights."


            ' The unit system comes from the PROJUNIT field of the project's basin header table;
            ' the text "English" chooses inch units in the gage file.
            unitSys = m_hmsFunctions.ReturnHMSUnit(pWorkspace, "BasinHeader" & CStr(HMSConfig.ProjectID), "PROJUNIT")

            Dim counter As Long = 0
            Dim cancelTracker1 As ITrackCancel
            cancelTracker1 = New ESRI.ArcGIS.Display.CancelTracker

            Dim precipMethod As String = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "Weighted Gage", "PrecipitationMethod", "", "")
            ' Falls back to "Weighted Gages" when no precipitation method is configured; the same
            ' text heads the parameter block further down.
            precipMethod = IIf(precipMethod = "", "Weighted Gages", precipMethod)

            '==========
            line.WriteLine("Meteorology: " + System.IO.Path.GetFileNameWithoutExtension(metFileStream.Name))
            ' The met header names the model after the met file and lists the map name as its
            ' basin model.
            line.WriteLine("   Description: Met model created with GARNEMEX-GeoHMS v6.0")
            line.WriteLine("   Last Modified Date: " + CType(Date.Now.Date, String))
            line.WriteLine("   Last Modified Time: " + Date.Now.ToString("HH:mm:ss"))
            line.WriteLine("   Version: " & hmsVersion)
            line.WriteLine("   Unit System: " & unitSys)
            line.WriteLine("   Precipitation Method: " & precipMethod)
            line.WriteLine("Basin Model List: " & modelFileName)
            line.WriteLine("End:")
            line.WriteLine("")

            Dim blnGageErr As Boolean

            ' Only gages whose shapes intersect the subbasin layer's extent are listed; each one
            ' gets a block in the met file and, when allowed, in the gage file.
            rowsOC1 = HMSFunctions.SpatialQuery(featureClassGage, pGeoDataset.Extent, esriSpatialRelEnum.esriSpatialRelIntersects, nCount)

            apFeature = rowsOC1.NextFeature()
            Dim gageName As Object
            Do While Not (apFeature Is Nothing)
                gageName = apFeature.Value(apFldGageName.index)
                ' A gage with a null name stops the whole run; the partly written files are then
                ' closed in Finally.
                If IsDBNull(gageName) Then
                    blnGageErr = True
                    exMessage = "Gage polygon with Null name found. Assign names and try again!"
                    Exit Try
                Else
                    line.WriteLine("Gage: " & gageName)
                    line.WriteLine("   Type: Recording")
                    line.WriteLine("End:")
                    line.WriteLine("")

                    If (overWrite) Then
                        line1.WriteLine("Gage: " & gageName)
                        line1.WriteLine("     Unit System: " & unitSys)

                        ' The comparison ignores case, so "english" also gives IN; any other unit
                        ' text gives MM.
                        If (StrComp(unitSys, "English", vbTextCompare) = 0) Then
                            line1.WriteLine("     Units: IN")
                        Else
                            line1.WriteLine("     Units: MM")
                        End If
                        line1.WriteLine("     Gage Type: Precipitation")
                        line1.WriteLine("     Start Time: 1 January 2000, 00:00")
                        line1.WriteLine("     End Time: 2 January 2000, 00:00")
                        line1.WriteLine("End:")
                        line1.WriteLine("")
                    End If
                    apFeature = rowsOC1.NextFeature()
                End If
            Loop

            ' The gage cursor is released right away; Finally checks it again, so releasing it
            ' here and setting it to Nothing stops a second release.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rowsOC1)
            rowsOC1 = Nothing

            ' Closes the list of gages with the method parameter block, before any subbasin
            ' weights are written.
            line.WriteLine("Precip Method Parameters: " & precipMethod)
            line.WriteLine("   Use GARNEMEX1 Weighting Scheme: Yes")
            line.WriteLine("   Set Missing Data to Zero: Yes")
            line.WriteLine("   Use Indexing: No")
            line.WriteLine("   Allow Depth Override: No")
            line.WriteLine("End:")
            line.WriteLine("")


            ' A fresh cursor restarts the subbasin scan from the first feature.
            rowsOC = featureClassSub.Search(Nothing, False)
            pFeat = rowsOC.NextFeature

            ' Two in-memory one-to-one relationships link each subbasin to its intersection pieces
            ' through KEYTO, and each piece to its gage through KEYFROM.
            joinedRelationship = GDBHelper.JoinObjectClassesInMemory(CType(outFeatureClass, IObjectClass), CType(featureClassSub, IObjectClass), esriRelCardinality.esriRelCardinalityOneToOne, "KEYTO", featureClassSub.OIDFieldName, exMessage)
            joinedRelationship1 = GDBHelper.JoinObjectClassesInMemory(CType(outFeatureClass, IObjectClass), CType(featureClassGage, IObjectClass), esriRelCardinality.esriRelCardinalityOneToOne, "KEYFROM", featureClassGage.OIDFieldName, exMessage)

            Do While Not pFeat Is Nothing
                counter = counter + 1
                If (cancelTracker1.Continue = False) Then
                    Exit Try
                End If
                vKey = pFeat.Value(apFldSubName.index)
                If IsDBNull(vKey) Then
                    blnErr = True
                    exMessage = "Subbasin with Null name found. Assign names and try again!"
                    Exit Try
                Else
                    line.WriteLine("Subbasin: " & vKey)
                    pctAreaCount = 0
                    totalPctArea = 0.0

                    ' Collects the pieces of this subbasin. nCount is reset to the number of
                    ' pieces so that the last piece can be detected.
                    outRows = joinedRelationship.GetObjectsRelatedToObject(pFeat)
                    outRows.Reset()
                    featToA = outRows.Next()
                    nCount = outRows.Count

                    Do While Not (featToA Is Nothing)

                        ' Follows KEYFROM to the gage that the piece came from, whose name goes
                        ' into the weight entry.
                        outFields = joinedRelationship1.GetObjectsRelatedToObject(featToA)
                        outFields.Reset()
                        apFeature = outFields.Next()

                        gageName = apFeature.Value(apFldGageName.index)

                        If IsDBNull(gageName) Then
                            blnGageErr = True
                            exMessage = "Gage polygon with Null name found. Assign names and try again!"
                            Exit Try
                        End If

                        pctAreaCount = pctAreaCount + 1

                        Dim areaFrom As Object
                        areaFrom = featToA.Value(classOC_pct1Field)
                        ' A null PCTTO means the intersection was never completed, so the user is
                        ' asked to rebuild it.
                        If IsDBNull(areaFrom) Then
                            exMessage = "Intersect polygon with Null value found for PctTo field. Please run the intersection and try again!"
                            Exit Try
                        Else
                            ' Converts the percentage to a 0–1 ratio and rounds it to four
                            ' decimals through Format; the resulting text is turned back into a
                            ' Double on assignment.
                            fromRatioToPctTo = areaFrom / 100

                            fromRatioToPctTo = Format(fromRatioToPctTo, "0.0000")

                            ' Every piece except the last adds its rounded weight to the running
                            ' total, and the last one takes 1 minus that total. For example
                            ' 33.333, 33.333 and 33.334 give 0.3333 and 0.3333, then 1 − 0.6666 =
                            ' 0.3334, so the weights add up to exactly 1.
                            If Not (pctAreaCount = nCount) Then
                                totalPctArea = totalPctArea + fromRatioToPctTo

                                totalPctArea = Format(totalPctArea, "0.0000")

                            Else
                                fromRatioToPctTo = Format((1 - totalPctArea), "0.0000")
                            End If

                            line.WriteLine("   Gage: " & gageName)
                            line.WriteLine("   Volume Weight: " & CStr(fromRatioToPctTo))
                            ' The temporal distribution weight is written with no value.
                            line.WriteLine("   Temporal Distribution Weight: ")
                            featToA = outRows.Next()
                        End If

                    Loop
                    line.WriteLine("End:")
                End If

                pFeat = rowsOC.NextFeature

                ' The progress step depends on nCount, which at this point holds the piece count
                ' of the subbasin just written.
                If (nCount > 1) Then
                    prgBar.Step()
                    prgBar.Message = "Defining meteorologic model " + CStr(counter) + ".. Hit Esc to Cancel"
                End If

            Loop
            System.Runtime.InteropServices.Marshal.ReleaseComObject(rowsOC)
            rowsOC = Nothing

            ' The in-memory relationships and the geodataset are released explicitly once the
            ' subbasin loop ends.
            If Not joinedRelationship Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(joinedRelationship)
                joinedRelationship = Nothing
            End If
            If Not joinedRelationship1 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(joinedRelationship1)
                joinedRelationship1 = Nothing
            End If
            If Not pGeoDataset Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pGeoDataset)
                pGeoDataset = Nothing
            End If

            'raise notice
            If blnErr Then
                exMessage = "Subbasins with Null name are skipped and no entry is made in the met file!"
                Exit Try
            End If

            ' The success text names the gage file only when one was written in this run.
            If overWrite = True Then
                exMessage = "Following met and gage files are successfully created!"
                exMessage = exMessage & vbNewLine & "Met file " & metPath & "."
                exMessage = exMessage & vbNewLine & "Gage file " & gagePath & "."
            Else
                exMessage = "Met file " & metPath & " is successfully created!"
            End If


            Exit Try
        Catch ex As System.Exception
            exMessage = ex.ToString
            Exit Try
        Finally
            ' Runs on every exit. It hides the progress bar, releases any cursor still held,
            ' flushes and closes each writer before its stream and refreshes the map view.
            If Not (prgBar Is Nothing) Then
                prgBar.Hide()
            End If
            If Not (rowsOC1 Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rowsOC1)
                rowsOC1 = Nothing
            End If
            If Not (rowsOC Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(rowsOC)
                rowsOC = Nothing
            End If
            If Not (line Is Nothing) Then
                line.Flush()
                line.Close()
                line = Nothing
            End If
            If Not (metFileStream Is Nothing) Then
                metFileStream.Close()
                metFileStream = Nothing
            End If
            If Not (line1 Is Nothing) Then
                line1.Flush()
                line1.Close()
                line1 = Nothing
            End If
            If Not gageFileStream Is Nothing Then
                gageFileStream.Close()
                gageFileStream = Nothing
            End If
            m_activeview.Refresh()
        End Try

    End Function
End Class
