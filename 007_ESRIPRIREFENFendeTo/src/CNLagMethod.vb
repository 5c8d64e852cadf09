' Computes a basin lag for each selected subbasin feature in ArcMap from its curve number, its
' slope and the length of its longest flow path, and writes the result and a method label back
' into the subbasin layer. OnCreate sets up the command and its help topic. OnClick checks that
' the document is saved and that configuration loads, then calls CNLagWp. CNLagWp defines the
' required layers and fields, lets the framework resolve them to map layers, and passes them to
' CNLagWk. CNLagWk edits the features inside one edit operation and reports its outcome back
' through the shared exMessage string, which OnClick then displays.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports System.Math
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Editor

''' <summary>
''' ArcMap command registered for COM under the three GUIDs below; the base class supplies the
''' caption, category and help properties filled in by OnCreate.
''' </summary>
<ComClass(CNLagMethod.ClassId, CNLagMethod.InterfaceId, CNLagMethod.EventsId)> _
Public Class CNLagMethod
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "E80B4648-0730-40B2-ACB9-3237E16AC5DA"
    Public Const InterfaceId As String = "CE7478B2-017D-47F1-B4C6-8C1177503B11"
    Public Const EventsId As String = "B6B5B0C2-03D0-45AF-BCB2-AC2933B34C76"
#End Region

#Region "Global Variables"
    ''' <summary>
    ''' The application is captured in OnCreate, while the document, map and view are refreshed on
    ''' every click so that the focus map of that moment is used.
    ''' </summary>
    Dim m_app As IApplication
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_activeview As IActiveView
    Dim m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Shared helpers for selection handling and unit conversion used by CNLagWk.
    ''' </summary>
    Dim m_hmsFunctions As New HMSFunctions
    Dim m_helpTopic As String
    Dim m_utilsGen As New ApFramework.ApUtilsGen

#End Region

#Region "Overridden Class Methods"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        MyBase.m_bitmap = Nothing
        MyBase.m_category = HMSConfig.ToolsCategory
        MyBase.m_caption = "CN Lag"
        MyBase.m_message = "Curve Number Lag Method"
        MyBase.m_name = m_category & "_" & m_caption
        MyBase.m_toolTip = m_caption

        ' Configuration must be loaded before the help file name and the function parameters below
        ' can be read.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        MyBase.m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, _
                                                              "CNLagMethod", _
                                                              ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apFunctionInfoSearchkeyFunctionName), "", "")
        ' Falls back to the caption when the configuration gives no help topic, so the help link
        ' built in CNLagWp always has an anchor.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            Dim exMessage As String = ""
            ' The command needs a saved document and stops before touching any data if there is
            ' none.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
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
            m_mousecursor.SetCursor(2)
            ' CNLagWp and CNLagWk report both errors and success only through exMessage, so any
            ' non-empty text ends up in a message box, including the completion message.
            CNLagWp(exMessage)
            If exMessage <> "" Then
                ' A message equal to this numeric code is dropped without a message box.
                If exMessage <> CStr(20000) Then
                    MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub

#End Region
    Private Sub CNLagWp(ByRef exMessage As String)

        Try
            Dim apLayers As New ApLayers
            Dim pLayer As ApLayer
            Dim pFields As ApFields
            Dim pField As ApField
            ' Describes the inputs by tag name: the subbasin layer must have slope, curve number
            ' and HydroID fields, while the lag and method fields are optional outputs.
            pLayer = apLayers.Create("Subbasin", True, ApLayer.ApLayerType.FeatureLayer)

            pFields = pLayer.Fields
            pField = pFields.Create("BASINSLOPE", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeDouble)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("BASINCN", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeDouble)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("HYDROID", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("BASINLAG", ApField.ApFieldMustExist.Optional, esriFieldType.esriFieldTypeDouble)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("LAGMETHOD", ApField.ApFieldMustExist.Optional, esriFieldType.esriFieldTypeString)
            pFields.Add(pField, pField.TagName)
            pLayer.Fields = pFields
            apLayers.Add(pLayer, pLayer.TagName)

            ' Each flow path is linked to its subbasin through DRAINID, and its length is read
            ' from LONGESTFL.
            pLayer = apLayers.Create("LongestFlowpath", True, ApLayer.ApLayerType.FeatureLayer)
            pFields = pLayer.Fields
            pField = pFields.Create("LONGESTFL", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeDouble)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DRAINID", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)
            pLayer.Fields = pFields
            apLayers.Add(pLayer, pLayer.TagName)
            Dim dVar As New dCollection

            ' Function title, help link, debug level, map name and configuration node are keyed by
            ' resource strings, which the framework uses when it resolves the layer definitions.
            dVar.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apFuncTitle))
            dVar.Add(ApConfig.AppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), _
                     ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apFuncHelpFileName))
            dVar.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apFunctionInfoSearchkeyFunctionName))
            dVar.Add(ApConfigBasic.ProgDebugLevel, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apProgDebugLevel))
            dVar.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apFuncInputMap))
            dVar.Add(HMSConfig.HMSConfigNodeName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apFunctionConfigNode))
            ' The returned collection holds the resolved layers under key "0" and, when they could
            ' not be resolved, an error object under key "1".
            Dim dparamView As dCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(apLayers, dVar)
            If IsNothing(dparamView) Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                Exit Sub
            Else
                apLayers = dparamView.GetValue(CStr(0))
                If IsNothing(apLayers) Then
                    Dim apiError As ApError = dparamView.GetValue(CStr(1))
                    If Not IsNothing(apiError) Then
                        exMessage = apiError.Message
                    End If
                Else
                    ' Runs the computation only when every layer was resolved; otherwise the
                    ' framework's error text becomes the message.
                    CNLagWk(apLayers, exMessage)
                End If
            End If

        Catch ex As Exception
            exMessage = ex.ToString
            Exit Sub
        End Try
    End Sub
    Public Function CNLagWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As Long

        Dim basinLayer As ApLayer = apLayers.GetApLayerByTagName("Subbasin")
        Dim pFLayer As IFeatureLayer = basinLayer.pLayer
        Dim pFcls As IFeatureClass = pFLayer.FeatureClass
        ' Field indexes are looked up against the actual feature class here, and the index values
        ' read below are only valid after this call.
        basinLayer.Fields.UpdateFieldsIndex(pFcls)
        Dim basinSlopeField As Long = basinLayer.Fields.GetApFieldByTagName("BASINSLOPE").index
        Dim basinCNField As Long = basinLayer.Fields.GetApFieldByTagName("BASINCN").index
        Dim basinLagField As Long = basinLayer.Fields.GetApFieldByTagName("BASINLAG").index
        Dim lagMtdField As Long = basinLayer.Fields.GetApFieldByTagName("LAGMETHOD").index
        Dim pFieldID As Long = basinLayer.Fields.GetApFieldByTagName("HYDROID").index

        Dim defPointLayer As ApLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
        Dim pPointFLayer As IFeatureLayer = defPointLayer.pLayer
        Dim pDrainFcls As IFeatureClass = pPointFLayer.FeatureClass
        defPointLayer.Fields.UpdateFieldsIndex(pDrainFcls)
        Dim longestFlField As Long = defPointLayer.Fields.GetApFieldByTagName("LONGESTFL").index
        ' The whole field object is kept because its real name, not its tag, is needed to build
        ' the query against flow paths.
        Dim pPointDrainIDField As ApField = defPointLayer.Fields.GetApFieldByTagName("DRAINID")

        Dim pGeoDataset As IGeoDataset = pFcls
        Dim totalRecords, currentRecord As Long
        Dim bIgnoreCurrent As Boolean = False
        Dim pSelectionSet As ISelectionSet = Nothing
        Dim cnt As Long = 0

        Dim pQfilterPoint As IQueryFilter
        Dim pCursor As IFeatureCursor = Nothing
        Dim pStepPro As IStepProgressor = Nothing
        Try
            Dim retVal As Long
            ' Gets a cursor over the features to process, their count and the saved selection; a
            ' non-zero return means failure.
            retVal = m_hmsFunctions.GetSelectionFeatureLayer(pFLayer, pCursor, totalRecords, pSelectionSet, bIgnoreCurrent)
            If retVal <> 0 Then
                exMessage = "Could not get the selection set for " & basinLayer.Name & ",Operation cancelled!"
                GoTo getout
            End If
            Dim pUnitsPerMeter As Double
            Dim unitScalefactor As Double
            exMessage = m_hmsFunctions.ReturnMetersPerUnit(pGeoDataset, m_map, pUnitsPerMeter, unitScalefactor, False)
            If exMessage <> "" Then
                GoTo getout
            End If
            ' Multiplying the meters-per-unit factor by feet per meter gives feet per layer unit,
            ' so flow path lengths enter the lag formula in feet.
            pUnitsPerMeter *= 3.280839895

            Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar = m_app.StatusBar
            pStepPro = pStatusBar.ProgressBar
            pStepPro.Show()
            ' The progressor is set up only when there is more than one record, and the Step calls
            ' inside the loop are guarded by the same test.
            If totalRecords > 1 Then
                pStepPro.MaxRange = totalRecords
                pStepPro.MinRange = 0
                pStepPro.Message = "Computing basin lag."
                pStepPro.StepValue = 1
                pStepPro.Position = 0
            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing basin lag.."

            Dim pDataset As IDataset = pFcls
            Dim pWorkspace As IWorkspace = pDataset.Workspace
            ' The feature class is registered as versioned before editing starts.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

            ' All lag updates belong to one edit operation; StopEditing(True) at the end saves
            ' them, while every failure path calls StopEditing(False) to discard them.
            ApConfigWork.Editor.StartEditing(pWorkspace)
            ApConfigWork.Editor.StartOperation()
            Dim pCancelTracker As ITrackCancel = New CancelTracker
            currentRecord = 0
            m_mousecursor.SetCursor(2)
            Dim pFeature As IFeature
            Dim varBinID As Object
            pFeature = pCursor.NextFeature
            Dim basinSlope As Double
            Dim basinCN As Double
            Dim basinLag As Double
            Dim isNullValue As Boolean = False
            Dim pDrainCursor As IFeatureCursor
            Dim pDrainFeature As IFeature
            Dim longestFl As Double
            Dim longestFlFt As Double
            While Not (pFeature Is Nothing)
                currentRecord += 1
                ' On cancel the edits are discarded and the function exits; the Finally block
                ' still releases the cursor and hides the progressor.
                If Not pCancelTracker.Continue Then
                    exMessage = "Operation cancelled!"
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(False)
                    Exit Function
                End If
                ' HydroID is the key that links a subbasin to its flow path, so a null value stops
                ' the whole run instead of skipping one feature.
                varBinID = pFeature.Value(pFieldID)
                If IsDBNull(varBinID) Then
                    exMessage = "Null value found for DrainID!"
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(False)
                    GoTo getout
                End If
                pQfilterPoint = New QueryFilter
                ' Val makes the clause numeric; for example, a HydroID of 25 gives the clause
                ' "DRAINID = 25", built with the field's real name.
                pQfilterPoint.WhereClause = pPointDrainIDField.Name & " = " & Val(varBinID) & ""
                pDrainCursor = pDrainFcls.Search(pQfilterPoint, False)
                ' Only the first matching flow path is used, and having none at all aborts the run
                ' and rolls back all edits.
                pDrainFeature = pDrainCursor.NextFeature
                If pDrainFeature Is Nothing Then
                    exMessage = "Compute flow path for the drainage area and try again!"
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainCursor)
                    pDrainCursor = Nothing
                    ApConfigWork.Editor.StopOperation("")
                    ApConfigWork.Editor.StopEditing(False)
                    GoTo getout
                End If
                ' The per-feature search cursor is released at once so that COM cursors do not
                ' pile up across the loop.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDrainCursor)
                pDrainCursor = Nothing
                ' Null or zero slope, curve number or flow length marks the feature as skipped;
                ' zero is excluded because curve number and slope are divisors in the formula.
                varBinID = pFeature.Value(basinSlopeField)
                If IsDBNull(varBinID) Then
                    isNullValue = True
                ElseIf varBinID = 0 Then
                    isNullValue = True
                End If
                varBinID = pFeature.Value(basinCNField)
                If IsDBNull(varBinID) Then
                    isNullValue = True
                ElseIf varBinID = 0 Then
                    isNullValue = True
                End If
                varBinID = pDrainFeature.Value(longestFlField)
                If IsDBNull(varBinID) Then
                    isNullValue = True
                ElseIf varBinID = 0 Then
                    isNullValue = True
                End If
                If Not isNullValue Then
                    basinSlope = pFeature.Value(basinSlopeField)
                    basinCN = pFeature.Value(basinCNField)
                    longestFl = pDrainFeature.Value(longestFlField)
                    longestFlFt = longestFl * pUnitsPerMeter
                    ' Uses the curve number retention term, 1000/CN - 10, plus 1; for example, a
                    ' length of 10000 ft, CN 80 and slope 4 gives 1584.9 × 3.5^0.7 (2.404) / (1900
                    ' × 2) ≈ 1.00.
                    basinLag = longestFlFt ^ 0.8 * (1000 / basinCN - 10 + 1) ^ 0.7 / (1900 * basinSlope ^ 0.5)
                    pFeature.Value(basinLagField) = basinLag
                    pFeature.Value(lagMtdField) = "CNLag"
                    pFeature.Store()
                Else
                    cnt += 1
                End If
                ' The flag is reset for each feature so that one skipped feature does not cause
                ' later ones to be skipped.
                isNullValue = False
                pFeature = pCursor.NextFeature
                If totalRecords > 1 Then
                    pStepPro.Step()
                    pStepPro.Message = "Computing basin lag" & currentRecord & ".. Hit Esc to Cancel"
                End If
            End While
            ' Skipped features do not fail the run; they only change the final message.
            If cnt > 0 Then
                exMessage = "Some feature(s) might have been skipped due to Null value for the required field(s)!"
            Else
                exMessage = m_caption + " successfully completed."
            End If

            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)
            ' Restores the user's original selection unless the selection helper said to ignore
            ' it.
            If bIgnoreCurrent = False Then
                m_hmsFunctions.ReAssignSelectionSet(m_map, pFLayer, pSelectionSet)
            End If
        Catch ex As Exception
            ' Discards pending edits only if an edit session is still open, because some failure
            ' paths have already stopped editing.
            If ApConfigWork.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            exMessage = ex.ToString
        Finally
            ' Runs on every exit from the Try, including the GoTo and Exit Function paths, so the
            ' cursor is released and the progressor hidden each time.
            If Not (pCursor Is Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not (pStepPro Is Nothing) Then
                pStepPro.Hide()
            End If
            m_activeview.Refresh()
        End Try
' Early failures jump here after the Finally block has run, leaving their text in exMessage.
getout:
    End Function
End Class
