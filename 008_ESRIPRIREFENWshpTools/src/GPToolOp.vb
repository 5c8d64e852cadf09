' Computes one watershed parameter by running an ArcGIS geoprocessing tool named in the field's
' additional parameters, then reading the value back from the tool's output table. Evaluate and
' GetGlobalParameter take the watershed feature from the supporting-data collection and hand it to
' ExecuteGPTool. ExecuteGPTool selects that one feature into the temporary layer "wshed_ML1" and
' builds the tool's arguments from the GPCOMMAND tokens. After executing the tool it finds the
' output row whose id equals the watershed's HydroID. That value goes into the field itself or,
' when a DerivedParams layer is configured, into each derived field whose Desc names an output
' column. Error text accumulates in the collection's MSG entry, and the geoprocessor's
' AddOutputsToMap setting is put back before returning.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Exposed to COM under the GUID and ProgId below so it can be created as an IWSHParamOp; between
''' calls it keeps only the progress manager captured by the last run.
''' </summary>
<Guid("c4a9bb7d-9438-48de-bc2b-ee77dae418c2"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.WSHPTools.GPToolOp")> _
Public Class GPToolOp
    Implements IWSHParamOp
#Region "COM GUIDS (DO NOT MODIFY)"
    ''' <summary>
    ''' Must stay equal to the Guid attribute on the class, since both identify the same COM class.
    ''' </summary>
    Public Const ClassId As String = "c4a9bb7d-9438-48de-bc2b-ee77dae418c2"
    Public Const InterfaceId As String = "9e73dfbd-9b1a-43a6-ba89-262d28d3c8b2"
    Public Const EventsId As String = "c5a43a70-3381-45b5-ad9e-82660e99b790"
#End Region
    ''' <summary>
    ''' Replaced from the PROGMGR entry at the start of every ExecuteGPTool run; its string parser,
    ''' unique-name and temp-file helpers are used while building the tool arguments.
    ''' </summary>
    Private pApProgmgr As ApFramework.ApProgworkMgr

    ''' <summary>
    ''' Computes the parameter for the local watershed, whose feature is in the LOCALFEATURE entry.
    ''' The raster, zonal raster and polygon arguments are not read, and the outcome is carried by
    ''' the field values and the MSG entry of dSupportingData.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApFramework.ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, _
                             Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                             Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                             Optional ByRef dSupportingData As ApFramework.dCollection = Nothing, _
                             Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim pWshFeature As IFeature
        ' The global flag only changes the wording of error messages ("local" here).
        Dim bGlobal As Boolean = False
        Try
            ' dSupportingData is required even though it is declared optional; any exception from
            ' here on is only written to the log.
            pWshFeature = dSupportingData.GetValue("LOCALFEATURE")
            ExecuteGPTool(pApField, pWshFeature, dSupportingData, bGlobal)

        Catch ex As Exception
            ApConfigBasic.write2Log("CentroidXOp.execute,-37 " & ex.Message, False)
        End Try
    End Function
    ''' <summary>
    ''' Same computation for the global watershed, whose feature is in the MFEATURE entry; returns
    ''' ExecuteGPTool's result, or 1 if an exception escapes it.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApFramework.ApField, _
                                       Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                                       Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, _
                                       Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, _
                                       Optional ByRef dSupportingData As ApFramework.dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Dim iReturn As Short = 0
        Dim pMFeature As IFeature
        Dim bGlobal As Boolean = True

        Try
            pMFeature = dSupportingData.GetValue("MFEATURE")

            iReturn = ExecuteGPTool(pApField, pMFeature, dSupportingData, bGlobal)
        Catch ex As Exception
            iReturn = 1
            ApConfigBasic.write2Log("CentroidXOp.GetGlobalParameter,-55 " & ex.Message, False)
        End Try

        GetGlobalParameter = iReturn

    End Function
    ''' <summary>
    ''' Returns iError, which only the outer Catch sets to 1; problems detected along the way set
    ''' iret instead, leave through cleanup and are reported in MSG.
    ''' </summary>
    Private Function ExecuteGPTool(pApField As ApField, pWshFeature As IFeature, _
                                      dSupportingData As dCollection, Optional ByVal bglobal As Boolean = False) As Integer
        Dim slog As String
        Dim iError As Integer = 0
        Dim pFeatCursor As ICursor
        Dim vWshFID As Object
        Dim bTabError As Boolean = False
        Dim sMsg As String
        Dim iret As Integer = 0
        ' Progress marker only, put into the exception message to show how far the run got.
        Dim LineNumber As Long
        Dim s As String
        Dim gp As IGeoProcessor
        Dim pOutFC As ITable
        Dim pOutQFilter As IQueryFilter
        Dim pFeature As IRow
        Dim sWshLclFClayer As String
        Dim bGpAddOutputsTomap As Boolean

        Try
            iError = 0
            iret = 0
            slog = ""
            LineNumber = 0
            ' Existing MSG text is kept and new errors are appended to it, so one collection can
            ' gather messages from several parameters.
            sMsg = CStr(dSupportingData.GetValueString("MSG", ""))
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            Dim pMap As IMap = dSupportingData.GetValue("MAP")
            Dim sToolbox As String = dSupportingData.GetValueString("TOOLBOX", "")
            ' The watershed's HydroID is the key later matched against the id column of the tool's
            ' output table.
            vWshFID = pWshFeature.Value(pWshFeature.Fields.FindField("HydroID"))
            If IsDBNull(vWshFID) Then
                iret = 1
                slog = "HydroID not populated for watershed with OID= " & CStr(pWshFeature.OID)
                ' Leaving the Try with GoTo runs the Finally block first, which adds slog to MSG
                ' because iret is 1.
                GoTo cleanup
            End If

            LineNumber = 10

            Dim pArgArray, pArgArrayAll As IVariantArray
            pArgArray = New VarArray

            ' Additional parameters are read as key=value pairs separated by semicolons;
            ' GPCOMMAND, CONVERSION and RESULTFIELD are the keys used here.
            Dim pParamsDic As dCollection = pApField.GetAdditionalParams("", ";", "=", False)
            Dim sGPToolCommand As String = pParamsDic.GetValueString("GPCOMMAND", "")
            Dim sParamConversions As String = pParamsDic.GetValueString("CONVERSION", "")

            Dim params() As String

            ' GPCOMMAND is split on spaces: the first token is the tool name and each later token
            ' describes one argument, in order. The loop below treats the returned count as the
            ' number of tokens; for example "MyTool GLOBALWATERSHED DEM out|tab" gives tool MyTool
            ' and three argument descriptors.
            Dim iparam As Integer = pApProgmgr.pUtilsSup.StringParser(sGPToolCommand, " ", params)
            Dim sGPToolName As String = params(0)

            Dim pGPUtilities2 As IGPUtilities2

            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

            pGPUtilities2 = New GPUtilities

            Dim pGPresult As IGeoProcessorResult

            ' Saved so the setting can be restored after it is switched off below.
            bGpAddOutputsTomap = gp.AddOutputsToMap
            LineNumber = 20

            Dim spathUnzip As String

            Dim stemplocation As String = dSupportingData.GetValueString("TempLocation", "")
            If stemplocation = "" Then
                stemplocation = ApConfigWSHP.GetTempRasterWorkspace("")
            End If
            ' Guarantees a trailing backslash so generated file names can be appended directly to
            ' the temp folder.
            spathUnzip = IIf(Right(stemplocation, 1) = "\", stemplocation, stemplocation & "\")

            Dim pWshlayer As IFeatureLayer
            ' A framework layer entry is preferred over a plain feature layer entry; when neither
            ' exists, the feature class path is used as the MakeFeatureLayer input.
            Dim pApWshlayer As ApLayer = dSupportingData.GetValue("WATERSHEDLAYER")
            If Not pApWshlayer Is Nothing Then
                pWshlayer = pApWshlayer.pLayer
            Else
                pWshlayer = dSupportingData.GetValue("WATERSHEDFLAYER")
            End If

            LineNumber = 30

            Dim pWshLclFClayer As IFeatureLayer = New FeatureLayer

            Dim pWshFC As IFeatureClass = pWshFeature.Class
            pWshLclFClayer.FeatureClass = pWshFC

            Dim pWshQFilter As IQueryFilter
            Dim ssubbasinFC As String

            Dim pdatasetname As IDataset

            LineNumber = 35
            LineNumber = 36
            pWshQFilter = New QueryFilter

            LineNumber = 37
            ' Restricts the temporary layer to exactly this watershed, e.g. "OBJECTID=7" when the
            ' OID field is OBJECTID and the feature's OID is 7.
            pWshQFilter.WhereClause = pWshFC.OIDFieldName & "=" & CStr(pWshFeature.OID)
            LineNumber = 38
            pdatasetname = pWshFC

            Dim sFDname As String = ""
            If Not pWshFC.FeatureDataset Is Nothing Then
                sFDname = pWshFC.FeatureDataset.Name
            End If

            LineNumber = 39
            ' Turned off for the run so the temporary layer and tool outputs are not added to the
            ' map.
            If bGpAddOutputsTomap = True Then
                gp.AddOutputsToMap = False
            End If

            ' Catalog path of the watershed feature class, with the feature dataset name, if any,
            ' between the workspace path and the class name.
            ssubbasinFC = pdatasetname.Workspace.PathName & "\" & sFDname & "\" & pdatasetname.Name
            LineNumber = 40

            Try
                pArgArrayAll = New VarArray
                If pWshlayer Is Nothing Then
                    pArgArrayAll.Add(ssubbasinFC)
                Else
                    pArgArrayAll.Add(pWshlayer)
                End If

                ' Fixed name shared by the tool arguments, the CalculateField step and both delete
                ' steps.
                sWshLclFClayer = "wshed_ML1"
                pArgArrayAll.Add(sWshLclFClayer)
                pArgArrayAll.Add(pWshQFilter.WhereClause)

                ' Creates the temporary layer holding only the selected watershed feature, so
                ' tools that take the watershed as input see that single feature.
                pGPresult = gp.Execute("MakeFeatureLayer_management", pArgArrayAll, Nothing)

            Catch ex As Exception
                iret = 1
                slog = slog & vbCrLf & ex.ToString
                GoTo cleanup
            End Try

            LineNumber = 50
            Dim sValue As String
            Dim sdataset As String
            Dim sParamDes As String
            Dim ilayer As Integer
            ' Arguments are appended in the same order as their tokens, since Execute passes them
            ' to the tool by position.
            For ilayer = 1 To iparam - 1
                sParamDes = params(ilayer)
                ' A "|" inside a token stands for a space, because spaces already separate tokens;
                ' "out|tab" becomes "out tab".
                sParamDes = sParamDes.Replace("|", " ")

                ' These keywords are replaced by the name of the temporary single-watershed layer.
                If Trim(UCase(sParamDes)) = "GLOBALWATERSHED" Or Trim(UCase(sParamDes)) = "DRAINAGEAREA" Then
                    sParamDes = sWshLclFClayer
                    pArgArray.Add(sWshLclFClayer)
                ElseIf UCase(sParamDes) = Trim(UCase(pApField.TagName)) Then
                    sParamDes = pApField.Name
                    pArgArray.Add(sParamDes)
                Else
                    'Check the additional parameters
                    If Not pApField.ApLayers Is Nothing Then
                        ' Any other token is looked up among the field's layers by tag name. When
                        ' no layer matches, or the matching input layer has no loaded layer, the
                        ' token itself is passed to the tool unchanged.
                        For Each papLayer As ApLayer In pApField.ApLayers.Values
                            If Trim(UCase(sParamDes)) = Trim(UCase(papLayer.TagName)) Then
                                If papLayer.ForInput Then
                                    'Check if layer exist
                                    If papLayer.pLayer Is Nothing Then
                                        Exit For 'It will return an error because the parameter will not be found in
                                    End If
                                    sValue = papLayer.pWorkSpace.PathName
                                    If papLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                                        Dim pFeatLayer As IFeatureLayer = papLayer.pLayer
                                        Dim sDSName As String = ""
                                        If Not pFeatLayer.FeatureClass.FeatureDataset Is Nothing Then
                                            sDSName = pFeatLayer.FeatureClass.FeatureDataset.Name
                                        End If
                                        If sDSName <> "" Then
                                            sValue = sValue & "\" & sDSName  'Add the feature dataset name to the shpfile path
                                        End If
                                        ' Feature classes are addressed by workspace path,
                                        ' optional feature dataset and alias name; rasters and
                                        ' other layer types use the layer name instead.
                                        sParamDes = sValue & "\" & pFeatLayer.FeatureClass.AliasName
                                    ElseIf papLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                                        Dim pRasterLayer As IRasterLayer = papLayer.pLayer
                                        sParamDes = sValue & "\" & pRasterLayer.Name
                                    Else
                                        sParamDes = sValue & "\" & papLayer.Name
                                    End If
                                Else 'Layer is output
                                    ' Marks that an output layer is among the arguments, which
                                    ' makes DrainID or FeatureID preferred as the id column of the
                                    ' result table.
                                    bTabError = True
                                    sdataset = "Layers"
                                    sValue = papLayer.TargetLocation & "\" & papLayer.TargetDataset
                                    ' Outputs always go to the temp folder under a name made
                                    ' unique there, and leftover temp files of that name are
                                    ' removed before the tool runs.
                                    sValue = spathUnzip
                                    Dim sName As String = pApProgmgr.pUtils.GetUniqueName(papLayer.Name, sValue)
                                    pApProgmgr.pUtils.Try2RemoveTempFiles(spathUnzip, sName)
                                    sParamDes = sValue & sName
                                End If
                                Exit For
                            End If

                        Next
                    End If

                    pArgArray.Add(sParamDes)

                    ' slog collects the resolved arguments, so a later error message shows what
                    ' the tool was called with.
                    slog = slog & vbCrLf & sParamDes

                End If
            Next

            If sToolbox <> "" Then
                slog = slog & vbCrLf & sToolbox
                ' Adding the toolbox lets a custom tool named in GPCOMMAND be found by Execute.
                gp.AddToolbox(sToolbox)
            End If
            Try
                ' On failure only the geoprocessor's error-level messages are appended to slog,
                ' after the argument list gathered above.
                pGPresult = gp.Execute(sGPToolName, pArgArray, Nothing)
            Catch ex As Exception
                iret = 1
                If Not gp Is Nothing Then
                    If gp.GetReturnMessages.Count > 0 Then
                        For ilayer = 0 To gp.GetReturnMessages.Count - 1
                            If gp.GetReturnMessages.GetMessage(ilayer).IsError Then
                                If slog = "" Then
                                    slog = gp.GetReturnMessages.GetMessage(ilayer).Description
                                Else
                                    slog = slog & vbCrLf & gp.GetReturnMessages.GetMessage(ilayer).Description
                                End If
                            End If
                        Next
                    End If

                End If
                GoTo cleanup
            End Try

            ' The tool's first output is decoded into a table; the cursor below reads all of its
            ' rows without a filter.
            pGPUtilities2.DecodeTableView(pGPresult.GetOutput(0), pOutFC, pOutQFilter)

            pFeatCursor = pOutFC.Search(Nothing, False)
            pFeature = pFeatCursor.NextRow
            Dim lFieldcount As Long

            ' The field count comes from the first row; an empty output table leaves pFeature
            ' Nothing, so the row loop below never runs.
            If Not pFeature Is Nothing Then
                lFieldcount = pFeature.Fields.FieldCount
            End If
            LineNumber = 100
            Dim pDerivedParamFields As ApFields = Nothing
            If Not pApField.ApLayers Is Nothing Then
                If Not pApField.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                    ' When a DerivedParams layer is present, its fields receive the values and the
                    ' field itself is not assigned.
                    pDerivedParamFields = pApField.ApLayers.GetApLayerByTagName("DerivedParams").Fields 'It is important that the layers are requested first
                End If
            End If

            Dim bHasCollection As Boolean = False
            If Not pDerivedParamFields Is Nothing Then
                If pDerivedParamFields.Count > 0 Then
                    bHasCollection = True
                End If
            End If

            Dim lResultValueField As Long
            Dim sResultField As String
            ' The result column is the first one found among RESULTFIELD, then the field's Name,
            ' AliasName, TagName and Desc. For example, with RESULTFIELD unset and no column named
            ' like Name, a column named like AliasName is used.
            If Not bHasCollection Then
                lResultValueField = -1
                If Not pParamsDic Is Nothing Then
                    sResultField = "" & pParamsDic.GetValueString("RESULTFIELD", "")
                End If
                If sResultField <> "" Then
                    lResultValueField = pOutFC.FindField(sResultField)
                End If

                If lResultValueField < 0 Then
                    lResultValueField = pOutFC.FindField(pApField.Name)
                End If
                If lResultValueField < 0 Then
                    lResultValueField = pOutFC.FindField(pApField.AliasName)
                End If
                If lResultValueField < 0 Then
                    lResultValueField = pOutFC.FindField(pApField.TagName)
                End If
                If lResultValueField < 0 Then
                    lResultValueField = pOutFC.FindField(pApField.Desc)
                End If
            End If

            Dim vResValue As String = ""
            If bHasCollection Then
                For Each papfield1 In pDerivedParamFields.Values
                    ' Every derived field is reset to 0 first, so fields with no matching column
                    ' or a null value end up 0.
                    papfield1.Value = 0
                Next
            Else
                If lResultValueField > -1 Then
                    pApField.Value = 0
                Else
                    ' Without a result column nothing can be read, so the run stops here with an
                    ' error in MSG.
                    iret = 1
                    slog = "Field storing the result value (RESULTFIELD= " & sResultField & " or " & pApField.Name & " ) not found in result table/feature class"
                    GoTo cleanup
                End If
            End If
            Dim lvarrayindex As Long = -1
            ' DrainID or FeatureID is tried first only when an output layer was passed. For
            ' example, a table with both DrainID and HydroID is keyed by DrainID in that case, and
            ' by HydroID otherwise.
            If bTabError Then
                lvarrayindex = pOutFC.FindField("DrainID")
                If lvarrayindex = -1 Then lvarrayindex = pOutFC.FindField("FeatureID")
            End If
            If lvarrayindex = -1 Then lvarrayindex = pOutFC.FindField("HydroID")
            If lvarrayindex = -1 Then
                iret = 1
                slog = "DrainID/FeatureID and HydroID fields not found in result table. At least one of these fields must be populated with the HydroID of the input watershed"
                GoTo cleanup
            End If
            ' Rows are scanned until the first whose id, as text, equals the watershed's HydroID,
            ' e.g. id 42 matches HydroID 42. Later rows with the same id are not read, and if no
            ' row matches the values stay 0.
            While Not pFeature Is Nothing

                If Not IsDBNull(pFeature.Value(lvarrayindex)) Then
                    If CStr(pFeature.Value(lvarrayindex)) = vWshFID Then
                        If bHasCollection Then
                            LineNumber = 150
                            Dim ifld As Integer
                            Dim pfieldTemp As IField
                            For ifld = 0 To CLng(lFieldcount - 1)
                                LineNumber = 152
                                pfieldTemp = pFeature.Fields.Field(ifld)
                                LineNumber = 160
                                ' Geometry, OID and the id fields are skipped. Every other result
                                ' column is copied into the derived parameter whose Desc equals
                                ' the column name, and columns with no such parameter are ignored.
                                ' A null value is not copied, so that parameter keeps its 0.
                                If pfieldTemp.Type <> esriFieldType.esriFieldTypeGeometry And _
                                pfieldTemp.Type <> esriFieldType.esriFieldTypeOID And _
                                UCase(pfieldTemp.Name) <> "HYDROID" And _
                                UCase(pfieldTemp.Name) <> "DRAINID" And _
                                UCase(pfieldTemp.Name) <> "FEATUREID" AndAlso _
                                Not IsDBNull(pFeature.Value(ifld)) Then
                                    LineNumber = 170
                                    ' The value is read through the column's name and stored as
                                    ' text.
                                    vResValue = pFeature.Value(pFeature.Fields.FindField(pfieldTemp.Name))
                                    LineNumber = 180
                                    ' Result columns are mapped to derived parameters by the
                                    ' parameter's Desc, not by its name.
                                    Dim pApfldtemp As ApFramework.ApField = pDerivedParamFields.GetApFieldByDesc(pfieldTemp.Name)
                                    LineNumber = 200
                                    If Not pApfldtemp Is Nothing Then
                                        LineNumber = 210
                                        pApfldtemp.Value = vResValue
                                    End If
                                End If
                            Next
                            Exit While
                        Else
                            ' A null result is not copied, so the parameter keeps its 0.
                            If lResultValueField > -1 AndAlso Not IsDBNull(pFeature.Value(lResultValueField)) Then
                                pApField.Value = CStr(pFeature.Value(lResultValueField))
                            End If
                        End If

                        Exit While
                    End If
                End If

                pFeature = pFeatCursor.NextRow
            End While
            LineNumber = 300
            Try
                ' In single-value mode, a CONVERSION expression is applied with CalculateField to
                ' the field's column on the temporary layer, after !TagName! references are
                ' rewritten to !Name!. With tag AREA and name DA, "!AREA! * 2" becomes "!DA! * 2";
                ' any error in this step is ignored.
                If sParamConversions <> "" Then
                    If Not bHasCollection Then
                        'need to perform the spatial analysis equivalent
                        pArgArrayAll = New VarArray
                        pArgArrayAll.Add(sWshLclFClayer)
                        pArgArrayAll.Add(pApField.Name) 'This is the variable name corresponding to the extract model database, which is also used in the
                        sParamConversions = Replace(sParamConversions, "!" & pApField.TagName & "!", "!" & pApField.Name & "!")
                        pArgArrayAll.Add(sParamConversions)
                        pArgArrayAll.Add("PYTHON")
                        pGPresult = gp.Execute("CalculateField_management", pArgArrayAll, Nothing)
                    End If
                End If
            Catch ex As Exception
            End Try

            'Delete gp layers created
            pArgArrayAll = New VarArray
            ' On the normal path the temporary layer is deleted here, so the fixed name is free
            ' for the next run.
            pArgArrayAll.Add(sWshLclFClayer)

            pGPresult = gp.Execute("Delete_management", pArgArrayAll, Nothing)
            If bGpAddOutputsTomap = True Then
                gp.AddOutputsToMap = True
            End If
        Catch ex As Exception


            If bglobal Then
                s = "global"
            Else
                s = "local"
            End If

            If iret = 0 Then
                ' When no earlier step set iret, slog holds only the argument list, so it is
                ' replaced by the exception message and the last LineNumber reached.
                slog = "GPToolOp: " & ex.Message & ", linenumber = " & CStr(LineNumber)
            End If
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the " & s & " watershed:" & vbCrLf & _
                       slog
            Else
                sMsg = sMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & " for the " & s & " watershed:" & vbCrLf & _
                       slog

            End If
            ' The only place that sets the value this method returns.
            iError = 1

        Finally
            ' After a failed tool, a missing result or id column or an exception, the "wshed_ML1"
            ' layer is deleted here and the setting put back, so a later call can create the
            ' layer again under the same name. A run that succeeded has done both already.
            If Not gp Is Nothing AndAlso (iret = 1 Or iError = 1) Then
                If sWshLclFClayer <> "" Then
                    Try
                        Dim pArgArrayDel As IVariantArray = New VarArray
                        pArgArrayDel.Add(sWshLclFClayer)
                        gp.Execute("Delete_management", pArgArrayDel, Nothing)
                    Catch eDelete As Exception
                    End Try
                End If
                If bGpAddOutputsTomap = True Then
                    gp.AddOutputsToMap = True
                End If
            End If
            ' The query filter, last row and cursor are released explicitly so their COM
            ' references end here.
            If Not pOutQFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pOutQFilter)
                pOutQFilter = Nothing
            End If
            If Not pFeature Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            pOutFC = Nothing
            gp = Nothing
            ' Failures flagged through iret are worded here, after cleanup, with slog holding the
            ' specific reason.
            If iret = 1 Then
                If bglobal Then
                    s = "global"
                Else
                    s = "local"
                End If
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & s & " watershed: " & slog & "."
                Else
                    sMsg = sMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & " for the " & s & " watershed: " & slog & "."
                End If
            End If
            ' Written back on every path, so the caller sees both earlier and new messages in the
            ' collection.
            dSupportingData.SetValue(sMsg, "MSG")

        End Try
' Reached after normal completion, after the Catch, or after the Finally when a GoTo leaves the
' Try; the result is iError in every case.
cleanup:
        ExecuteGPTool = iError
    End Function

End Class
