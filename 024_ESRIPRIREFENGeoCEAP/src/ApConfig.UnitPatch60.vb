' Runs a grid of offset trials over a functional patch layer to find the best placement of
' sampling circles. For each (x, y) offset pair it builds a center point class and a circle
' polygon class, sums the patch-masked fit grid inside each circle with zonal statistics, and
' writes ValueSum and, when dLevel is positive, an IsValid flag onto the circles. Each trial is
' then summarized into a "_Summary" table. The trial with the most valid circles wins, with ties
' going to the larger total ValueSum, and it is copied to a "_Best" class that then receives valid
' circles from other trials that lie clear of the winner's valid area. The geoprocessor's output,
' overwrite and snap settings are saved first and restored in the outer Finally, and the list of
' circle layers is returned.
#Region "Option Statements"

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

#End Region

Partial Public Class ApConfig
	Inherits ApConfigWork

#Region "Constants"

#End Region

#Region "UnitPatch Methods"

	''' <summary>
	''' Returns every circle layer that was added, one per offset pair reached, even when a later
	''' step fails. dR drives the offset spacing, nSteps sets how many offsets run along each axis,
	''' and dLevel is the ValueSum threshold for IsValid.
	''' </summary>
	Public Shared Function DoUnitPatch60(ByVal cApLayers As ApLayers, ByVal dR As Double, nSteps As Double, dLevel As Double, Optional ByVal debugLevel As Integer = 15) As List(Of IFeatureLayer)

		Dim pGeoProcessor As IGeoProcessor
		Dim bAddOutputsToMap As Boolean, bOverwriteOutput As Boolean
		Dim snapRasterVal As String = Nothing
		Dim pFCursor As IFeatureCursor
		Dim otherCursor As IFeatureCursor
		Dim pFLList As List(Of IFeatureLayer)
		Dim pCurMouse As IMouseCursor
		Dim i As Integer
		Dim i0 As Integer = 0
		' t0 times the whole run, while t00 is reset after each progress message so that each "dt"
		' covers only the step just finished.
		Dim t0 As Long = System.DateTime.Now.Ticks
		Dim t00 As Long = System.DateTime.Now.Ticks
		Dim fcCenter As IFeatureClass
		Dim msg As String

		Dim x0 As Double = 0
		Dim y0 As Double = 0
		Dim fcCircle As IFeatureClass
		Dim pPatchFL As IFeatureLayer
		Dim fnLayer As ApLayer
		Dim fitGridName As String, centerLayerName As String, textLayer As String
		Dim sR As String
		Dim stepDX As Integer
		Dim aL As ApLayer
		Dim cName As String, zTableName As String
		Dim pWS As IWorkspace
		Dim pMap As IMap
		Dim pFL_C As IFeatureLayer
		Dim pFL As IFeatureLayer
		Dim pFC As IFeatureClass
		Dim fcName As String, msgsubject As String
		Dim sFL_C_Plotting As String = "SUM"
		Dim ExpressionIsValid As String
		' This Python code block for CalculateField returns 1 when val >= level and 0 otherwise.
		' For example, with level 10, a ValueSum of 12 gives 1 and 9.5 gives 0. The four- and
		' eight-space indents are needed because Python depends on indentation.
		Dim sFunctionCalcIsValid As String = "def IsOK(val, level):"
		sFunctionCalcIsValid = sFunctionCalcIsValid & vbCrLf & Space(4) & "i = 0"
		sFunctionCalcIsValid = sFunctionCalcIsValid & vbCrLf & Space(4) & "if(val>=level):"
		sFunctionCalcIsValid = sFunctionCalcIsValid & vbCrLf & Space(8) & "i = 1"
		sFunctionCalcIsValid = sFunctionCalcIsValid & vbCrLf & Space(4) & "else:"
		sFunctionCalcIsValid = sFunctionCalcIsValid & vbCrLf & Space(8) & "i = 0"
		sFunctionCalcIsValid = sFunctionCalcIsValid & vbCrLf & Space(4) & "return i"
		Dim sr1 As ISpatialReference
		Dim pDS As IDataset
		Dim oTable As ITable

		Dim tcursor As ICursor
		Dim tFeature As IFeature
		Dim SelectedFL As IFeatureLayer

		Try
			pCurMouse = New MouseCursor
			pCurMouse.SetCursor(2)

			'initialize pFLList
			pFLList = New List(Of IFeatureLayer)
			Dim pGPUtilities2 As IGPUtilities2 = DirectCast(New GPUtilities, IGPUtilities2)
			pGeoProcessor = New GeoProcessor

			' These values are saved so the Finally block can put the geoprocessor back as it
			' found it after this method changes them.
			bAddOutputsToMap = pGeoProcessor.AddOutputsToMap
			bOverwriteOutput = pGeoProcessor.OverwriteOutput
			snapRasterVal = CStr(pGeoProcessor.GetEnvironmentValue("SnapRaster"))

			pGeoProcessor.AddOutputsToMap = False
			pGeoProcessor.OverwriteOutput = True


			Dim args As IVariantArray
			' fnLayer supplies the base name cName, used for the map and every output. Its
			' TargetLocation holds the center classes, zonal tables and summary table, and its
			' FullDataPath holds the circle and "_Best" outputs.
			fnLayer = cApLayers.GetApLayerByTagName(LN_EFMHD)
			cName = fnLayer.Name

			pPatchFL = DirectCast(cApLayers.GetApLayerByTagName(LN_FUNCTIONALPATCH).pLayer, IFeatureLayer)
			pFC = pPatchFL.FeatureClass
			sr1 = DirectCast(pFC, IGeoDataset).SpatialReference
			Dim fi_p_HYDROID As Integer = pFC.Fields.FindField("HYDROID")		'this is the unique identifier

			aL = cApLayers.GetApLayerByTagName(LN_FITGRID)
			' Snapping to the fit grid keeps the extracted raster aligned with the fit grid's own
			' cells.
			pGeoProcessor.SetEnvironmentValue("SnapRaster", aL.FullDataPathFC)

			pGeoProcessor.AddOutputsToMap = True

			fitGridName = "%scratchworkspace%\FitGrid"

			args = New VarArray
			args.Add(aL.FullDataPathFC)
			args.Add(pPatchFL)
			args.Add(fitGridName)
			' Clips the fit grid to the patch features, writing it to the scratch workspace as
			' FitGrid. AddOutputsToMap is True only for this call, so the clipped grid appears on
			' the map. That grid is the value raster for every zonal statistics run below.
			pGeoProcessor.Execute("ExtractByMask", args, Nothing)

			pGeoProcessor.AddOutputsToMap = False

			pWS = DirectCast(pApProgMgr.pUtils.OpenFeatureWorkspace(fnLayer.TargetLocation), IWorkspace)
			' Reuses a map named cName when one exists and activates it; otherwise a new map with
			' that name is created.
			pMap = pApProgMgr.pUtils.GetMapByName(pApProgMgr.pMxDoc, cName)
			If pMap Is Nothing Then
				pMap = pApProgMgr.pUtils.CreateMap(pApProgMgr.pMxDoc, cName, True)
			Else
				pApProgMgr.pMxDoc.ActiveView = DirectCast(pMap, IActiveView)
			End If

			pMap.AddLayer(pPatchFL)
			pMap.AddLayer(aL.pLayer)


			'************************************************************************************************************************************************************
			'* Begin creating the FishNet Layer
			'************************************************************************************************************************************************************
			fnLayer.TargetDataset = fnLayer.Name

			' Adds a trailing backslash when missing, so the names appended below form paths
			' inside these folders.
			Dim inputFolder As String = CStr(IIf(fnLayer.FullDataPath.EndsWith("\"), fnLayer.FullDataPath, fnLayer.FullDataPath & "\"))
			Dim cir_resultsFolder As String = CStr(IIf(fnLayer.TargetLocation.EndsWith("\"), fnLayer.TargetLocation, fnLayer.TargetLocation & "\"))

			' CInt rounds to the nearest integer, with halves going to the even one. For example,
			' dR = 1000 and nSteps = 3 give a step of 250, so x0 and y0 each take 0, 250, 500 and
			' 750, which makes 16 trials. dR = 100 and nSteps = 2 give 33.
			Dim stepSize As Integer = CInt(dR / (nSteps + 1))
			For i = 0 To CInt(nSteps)
				x0 = CInt(i * stepSize)
                For j = 0 To CInt(nSteps)
                    y0 = CInt(j * stepSize)
                    ' The offset label names every output of this trial. For x0 = 250 and y0 = 500
                    ' it is "250_500", giving cName_Center_250_500, cName_Circle_250_500 and
                    ' cName_TBL_250_500.
                    sR = CStr(x0) & "_" & CStr(y0)

                    centerLayerName = cName & "_Center_" & sR
                    textLayer = cName & "_Circle_" & sR
                    zTableName = cName & "_TBL_" & sR

                    msg = "Construct " & centerLayerName & "... " & GetDSMsg(t00)
                    SetMsg(msg)
                    t00 = System.DateTime.Now.Ticks

                    ' Each trial has its own Try, so a failure is logged under its offset label
                    ' and the loop moves on to the next offset.
                    Try
                        pCurMouse.SetCursor(2)

                        aL = New ApLayer
                        With aL
                            .TagName = centerLayerName
                            .Name = centerLayerName
                            .LayerType = ApLayer.ApLayerType.None
                            .ShapeType = esriGeometryType.esriGeometryPoint
                            .CanCreate = ApLayer.ApLayerCreation.DuringProcess

                            .Fields = fnLayer.Fields

                            .TargetLocation = fnLayer.TargetLocation
                            .TargetDataset = fnLayer.TargetDataset
                        End With

                        ' Creates an empty point class in the target workspace with fnLayer's
                        ' fields and the patch class's OID name, shape name and spatial reference.
                        pApProgMgr.pUtils.CreateFeatureLayerFromApLayer(aL, pWS, pFC.OIDFieldName, pFC.ShapeFieldName, sr1)
                        fcCenter = DirectCast(aL.pLayer, IFeatureLayer).FeatureClass

                        ' The circle class for this offset is written to inputFolder & textLayer.
                        ' That same path is used below as the zone input. stepDX comes back from
                        ' this call and is reported in the next message as the number of circles.
                        fcCircle = ConstructCirclesDXDY(pPatchFL, fcCenter, dR, x0, y0, dLevel, CStr(inputFolder & textLayer), stepDX, debugLevel)

                        Dim pFL1 As IFeatureLayer = New FeatureLayer
                        pFL1.FeatureClass = fcCenter
                        pFL1.Name = fcCenter.AliasName
                        pFL_C = pFL1
                        ' Both the center and circle layers go into the map but stay hidden. Only
                        ' the circle layer is tracked in pFLList for the summary and best-layer
                        ' steps.
                        pMap.AddLayer(pFL_C)
                        pFL_C.Visible = False

                        Dim pFL2 As IFeatureLayer = New FeatureLayer
                        pFL2.FeatureClass = fcCircle
                        pFL2.Name = fcCircle.AliasName
                        pFL = pFL2
                        pMap.AddLayer(pFL)
                        pFL.Visible = False

                        pFLList.Add(pFL)

                        msg = stepDX & " circle polygons are created and saved to " & s & ". Getting Zonal Values.... dt=" & GetDSMsg(t00)
                        SetMsg(msg)
                        t00 = System.DateTime.Now.Ticks

                        fcName = CStr(cir_resultsFolder & zTableName)

                        ' Zonal statistics use each circle's OID as its zone and FitGrid as the
                        ' values. "DATA" ignores NoData cells. The output table keys its rows by
                        ' the zone value, which is why the join below uses the OID name with "_1"
                        ' appended.
                        args = New VarArray
                        args.Add(inputFolder & textLayer)
                        args.Add(fcCircle.OIDFieldName)
                        args.Add(fitGridName)
                        args.Add(fcName)
                        args.Add("DATA")
                        pGeoProcessor.AddOutputsToMap = False

                        pGeoProcessor.Execute("ZonalStatisticsAsTable_sa", args, Nothing)

                        msg = "Done with ZonalStatistics. Updating ValueSum, IsValid fields on " & stepDX & " features. dt = " & GetDSMsg(t00)
                        SetMsg(msg)
                        t00 = System.DateTime.Now.Ticks
                        pCurMouse.SetCursor(2)

                        oTable = TryToOpenTableFromString(fcName, pGPUtilities2)

                        ' The sum field is looked up as "SUM", then "SUM_", and finally a dialog
                        ' lists the table's numeric fields. sFL_C_Plotting is declared outside the
                        ' loop, so once it changes, later trials check the new name first. If the
                        ' dialog is cancelled, the name stays "SUM_".
                        If oTable.Fields.FindField(sFL_C_Plotting) < 0 Then
                            sFL_C_Plotting = "SUM_"
                            If oTable.Fields.FindField(sFL_C_Plotting) < 0 Then
                                Dim oDlg As IListDialog
                                Dim pField As IField
                                Dim optItems2 As String()
                                Dim optItems2Index As Integer = 0

                                'add list box
                                oDlg = New ListDialog
                                ' optItems2 mirrors the dialog entries in the same order, so
                                ' oDlg.Choice indexes it directly.
                                optItems2 = New String() {}
                                For i0 = 0 To oTable.Fields.FieldCount - 1
                                    pField = oTable.Fields.Field(i0)
                                    If pField.Type = esriFieldType.esriFieldTypeDouble OrElse pField.Type = esriFieldType.esriFieldTypeSingle OrElse pField.Type = esriFieldType.esriFieldTypeInteger OrElse pField.Type = esriFieldType.esriFieldTypeSmallInteger Then
                                        ReDim Preserve optItems2(optItems2Index)
                                        optItems2(optItems2Index) = pField.Name
                                        oDlg.AddString(pField.Name)
                                        optItems2Index += 1
                                    End If
                                Next i0
                                If oDlg.DoModal("Select a field", 0, pApProgMgr.pApp.hWnd) Then
                                    sFL_C_Plotting = optItems2(oDlg.Choice)
                                End If
                            End If
                        End If

                        'Join the Zone_table to the pCircleLayer
                        JoinTableToLayer(DirectCast(pFL, IGeoFeatureLayer), oTable, CStr(fcCircle.OIDFieldName), fcCircle.OIDFieldName & "_1")

                        ' After the join, field names are qualified by table name, so the
                        ' expression reads the zonal sum as !cName_TBL_x_y.SUM! and copies it into
                        ' the circle layer's own ValueSum.
                        ExpressionIsValid = "!" & zTableName & "." & sFL_C_Plotting & "!"
                        msgsubject = fcCircle.AliasName & ".ValueSum"

                        args = New VarArray
                        args.Add(pFL.Name)
                        args.Add(msgsubject)
                        args.Add(ExpressionIsValid)
                        args.Add("PYTHON")
                        pGeoProcessor.Execute("CalculateField_management", args, Nothing)
                        pCurMouse.SetCursor(2)


                        msg = "ValueSum field values are calculated. dt=" & GetDSMsg(t00)
                        SetMsg(msg)
                        t00 = System.DateTime.Now.Ticks


                        ' IsValid is calculated only when dLevel is positive. Otherwise this
                        ' method leaves that field untouched.
                        If dLevel > 0 Then
                            ExpressionIsValid = msgsubject
                            msgsubject = fcCircle.AliasName & "." & FN_IsValid
                            args = New VarArray
                            args.Add(pFL.Name)
                            args.Add(msgsubject)
                            ' InvariantCulture keeps a dot as the decimal separator in the Python
                            ' call, so 2.5 is written as "IsOK(!…ValueSum!,2.5)" on any system
                            ' locale.
                            args.Add("IsOK(!" & ExpressionIsValid & "!," & dLevel.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                            args.Add("Python")
                            args.Add(sFunctionCalcIsValid)
                            pGeoProcessor.Execute("CalculateField_management", args, Nothing)
                            pCurMouse.SetCursor(2)

                            msg = "IsValid field values are calculated. dt=" & GetDSMsg(t00)
                            SetMsg(msg)
                            t00 = System.DateTime.Now.Ticks
                        End If

                    Catch ex As Exception
                        ' If the failure comes after pFLList.Add, the layer stays in the list and
                        ' is still summarized later.
                        Write2Log("DoUnitPatch60 " & sR & ": " & ex.ToString)
                    Finally

                        ' The join is removed and the zonal table deleted on every pass, whether
                        ' or not the trial succeeded. Errors here are ignored so that cleanup
                        ' never stops the offset loop.
                        Try
                            pDS = CType(oTable, IDataset)

                            args = New VarArray
                            args.Add(pFL.Name)
                            args.Add(pDS.Name)
                            pGeoProcessor.Execute("RemoveJoin_Management", args, Nothing)

                            If pDS.CanDelete Then pDS.Delete()

                            pCurMouse.SetCursor(2)

                            msg = "RemoveJoin_Management(" & pFL.Name & "," & pDS.Name & ") . dt=" & GetDSMsg(t00)
                            SetMsg(msg)
                            t00 = System.DateTime.Now.Ticks
                        Catch Exception2 As Exception

                        End Try

                    End Try
                Next j
			Next i

			fcName = FN_ValidCount
			msgsubject = "ValueSum"
			Dim fcName3 As String = FN_LayerName
			' The summary table gets one row per trial: the circle layer name (text, length 80),
			' the count of valid circles (long) and their ValueSum total (double). In each
			' AddField call the sixth argument is the field length.
			Dim strsummaryTableName As String = CStr(cir_resultsFolder & cName & "_Summary")

			msg = "Construct " & cName & "_Summary table. dt=" & GetDSMsg(t00)
			SetMsg(msg)
			t00 = System.DateTime.Now.Ticks

			args = New VarArray
			args.Add(fnLayer.TargetLocation)
			args.Add(cName & "_Summary")
			pGeoProcessor.Execute("CreateTable_management", args, Nothing)

			args = New VarArray
			args.Add(strsummaryTableName)
			args.Add(fcName3)
			args.Add("TEXT")
			args.Add("")
			args.Add("")
			args.Add("80")
			args.Add("")
			args.Add("NULLABLE")
			args.Add("")
			pGeoProcessor.Execute("AddField_management", args, Nothing)

			args = New VarArray
			args.Add(strsummaryTableName)
			args.Add(fcName)
			args.Add("LONG")
			args.Add("")
			args.Add("")
			args.Add("")
			args.Add("")
			args.Add("NULLABLE")
			args.Add("")
			pGeoProcessor.Execute("AddField_management", args, Nothing)

			args = New VarArray
			args.Add(strsummaryTableName)
			args.Add(msgsubject)
			args.Add("DOUBLE")
			args.Add("")
			args.Add("")
			args.Add("")
			args.Add("")
			args.Add("NULLABLE")
			args.Add("")
			pGeoProcessor.Execute("AddField_management", args, Nothing)

			Dim pTable As ITable = TryToOpenTableFromString(strsummaryTableName, Nothing)
			If pTable IsNot Nothing Then
				Try
					With pTable
						DirectCast(pMap, ITableCollection).AddTable(pTable)
						Dim pIValidCount As Integer
						Dim pISumValue As Integer
						Dim pILayerName As Integer
						Dim pIValueSum As Integer
						Dim nFCCount As Integer
						Dim sValueSum As Double, value2 As Double
						' pIFeatureCount starts at Integer.MinValue, so the first layer is always
						' selected, even with zero valid circles, and later layers replace it only
						' by beating it.
						Dim pIFeatureCount As Integer = Integer.MinValue
						Dim pISumValueMAX As Double = Double.MinValue

						' Rows are inserted inside an edit session, and CleanupEditSession in the
						' Finally closes it even when a layer fails.
						pGPUtilities2.SetupEditSession(pTable)
						pIValidCount = .Fields.FindField(fcName)
						pISumValue = .Fields.FindField(msgsubject)
						pILayerName = .Fields.FindField(fcName3)

						tcursor = .Search(Nothing, False)

						For Each pFL In pFLList
							Try
								fcCircle = pFL.FeatureClass

								pIValueSum = fcCircle.Fields.FindField("ValueSum")

								Dim pQueryFilter As IQueryFilter = New QueryFilter
								' Only circles with IsValid = 1 are counted. A ValueSum that fails
								' CDbl, such as a null, is skipped by the empty Catch, so that
								' circle adds to neither the sum nor the count.
								pQueryFilter.WhereClause = "IsValid=1"

								pFCursor = fcCircle.Search(pQueryFilter, False)
								tFeature = pFCursor.NextFeature
								sValueSum = 0 : nFCCount = 0
								While Not tFeature Is Nothing
									Try
										value2 = CDbl(tFeature.Value(pIValueSum))
										sValueSum = sValueSum + value2
										nFCCount += 1
									Catch ex As Exception
									End Try
									tFeature = pFCursor.NextFeature
								End While

								' Selection prefers more valid circles and breaks ties on the
								' larger total. For example, A has 12 circles totalling 340 and B
								' has 12 totalling 410, so B is chosen. Then C has 13 totalling
								' 100 and replaces B.
								If (nFCCount > pIFeatureCount) Then
									pIFeatureCount = nFCCount
									pISumValueMAX = sValueSum
									SelectedFL = pFL
								ElseIf (nFCCount = pIFeatureCount) Then
									If (sValueSum > pISumValueMAX) Then
										pISumValueMAX = sValueSum
										SelectedFL = pFL
									End If
								End If

								' This summary row is written for each layer that gets this far,
								' whether or not it was selected.
								With .CreateRow
									.Value(pILayerName) = fcCircle.AliasName
									.Value(pIValidCount) = nFCCount
									.Value(pISumValue) = sValueSum
									.Store()
								End With
								pCurMouse.SetCursor(2)


							Catch ex As Exception
								Write2Log("DoUnitPatch60 " & pFL.Name & ": " & ex.ToString)
							Finally
								If pFCursor IsNot Nothing Then
									ReleaseComObject(pFCursor)
									pFCursor = Nothing
								End If
							End Try
						Next pFL

					End With
				Catch ex As Exception
				Finally
					If tcursor IsNot Nothing Then
						ReleaseComObject(tcursor)
						tcursor = Nothing
					End If
					If pGPUtilities2 IsNot Nothing Then pGPUtilities2.CleanupEditSession(False)
				End Try


				If SelectedFL IsNot Nothing Then
					msg = "Constructing " & cName & "_BestCircles layer from " & SelectedFL.Name & " dt=" & GetDSMsg(t00)
					SetMsg(msg)
					t00 = System.DateTime.Now.Ticks

					' The copy of the winning trial is added to the map because AddOutputsToMap is
					' True for this call only.
					pGeoProcessor.AddOutputsToMap = True
					args = New VarArray
					args.Add(SelectedFL)
					args.Add(CStr(inputFolder & cName & "_Best"))
					pGeoProcessor.Execute("CopyFeatures_management", args, Nothing)


					args = New VarArray
					args.Add(inputFolder & cName & "_Best")
					args.Add(fcName3)
					args.Add("TEXT")
					args.Add("")
					args.Add("")
					args.Add("80")
					args.Add("")
					args.Add("NULLABLE")
					args.Add("")
					pGeoProcessor.Execute("AddField_management", args, Nothing)

					args = New VarArray
					args.Add(inputFolder & cName & "_Best")
					args.Add(fcName3)
					' The layer name is wrapped in double quotes so the Python expression yields a
					' string literal.
					Dim FieldValue As String = CStr("""" & SelectedFL.Name & """")
					args.Add(FieldValue)
					args.Add("PYTHON")
					pGeoProcessor.Execute("CalculateField_management", args, Nothing)


					msg = "Done, constructing " & cName & "_BestCircles layer from " & SelectedFL.Name & ". dt=" & GetDSMsg(t00)
					SetMsg(msg)
					t00 = System.DateTime.Now.Ticks

					pGeoProcessor.AddOutputsToMap = False

					Dim layername As String = "FLWithNullData"
					msg = "ValueSum is NULL"
					' The temporary layer selects the copied circles whose ValueSum is null, and
					' DeleteFeatures then removes exactly those from "_Best".
					args = New VarArray
					args.Add(inputFolder & cName & "_Best")
					args.Add(layername)
					args.Add(msg)
					pGeoProcessor.Execute("MakeFeatureLayer_management", args, Nothing)

					args = New VarArray
					args.Add(layername)
					pGeoProcessor.Execute("DeleteFeatures_Management", args, Nothing)

					pCurMouse.SetCursor(2)
					Dim FITCircle0 As IFeatureClass = DirectCast(TryToOpenFeatureClassFromString(inputFolder & cName & "_Best", pGPUtilities2), ESRI.ArcGIS.Geodatabase.IFeatureClass)
					If FITCircle0 IsNot Nothing Then
						' Dissolving the winner on FN_IsValid merges its circles into one feature
						' per flag value. The IsValid = 1 feature is then the union of the winning
						' valid circles.
						Dim fcName2 As String = CStr("%scratchworkspace%\" & SelectedFL.Name & "_Dsld")
						args = New VarArray
						args.Add(SelectedFL)
						args.Add(fcName2)
						args.Add(FN_IsValid)
						pGeoProcessor.Execute("Dissolve_management", args, Nothing)

						Dim iAdded As Integer = 0
						Try
							Dim sPatchPoly As IPolygon
							Dim fcQF As IQueryFilter
							Dim otherFL As IFeature, newFL As IFeature
							Dim rel As IRelationalOperator
							Dim indexDestinationLayer As Integer = FITCircle0.Fields.FindField(fcName3)
							Dim FITCircle1 As IFeatureClass = DirectCast(TryToOpenFeatureClassFromString(fcName2, pGPUtilities2), ESRI.ArcGIS.Geodatabase.IFeatureClass)
							' If the dissolve output lacks a plain FN_IsValid field, the field
							' name prefixed with the winning layer's name is queried instead.
							If FITCircle1.Fields.FindField(FN_IsValid) >= 0 Then
								Dim pQueryFilter As IQueryFilter = New QueryFilter
								pQueryFilter.WhereClause = FN_IsValid & "=1"
								fcQF = pQueryFilter
							Else
								Dim pQueryFilter As IQueryFilter = New QueryFilter
								pQueryFilter.WhereClause = SelectedFL.Name & "_" & FN_IsValid & "=1"
								fcQF = pQueryFilter
							End If

							pFCursor = FITCircle1.Search(fcQF, False)
							tFeature = pFCursor.NextFeature

							' Only the first matching dissolved feature is read. With no valid
							' area in the winner, nothing is added.
							If tFeature IsNot Nothing Then
								rel = DirectCast(CType(tFeature.ShapeCopy, IPolygon), IRelationalOperator)

								' Every other trial's valid circles that are disjoint from the
								' winner's valid union are copied into "_Best" and tagged with
								' their source layer name. The test is made only against that
								' union, so circles added from different trials are not checked
								' against one another.
								For Each pFL In pFLList
									Try
										If (Not pFL.Name = SelectedFL.Name) Then
											fcCircle = pFL.FeatureClass 'add those that do not intersect

											Dim pQueryFilter As IQueryFilter = New QueryFilter
											pQueryFilter.WhereClause = FN_IsValid & "=1"
											fcQF = pQueryFilter
											otherCursor = fcCircle.Search(fcQF, False)
											otherFL = otherCursor.NextFeature
											While (Not otherFL Is Nothing)
												sPatchPoly = DirectCast(otherFL.ShapeCopy, IPolygon) 'otherpatch

												If rel.Disjoint(sPatchPoly) Then
													newFL = FITCircle0.CreateFeature
													Dim pRowBuffer As IRow = newFL
													' CopyAttributes fills the new row from the other
													' circle before the name and shape are set, so the
													' explicit values below take precedence.
													CopyAttributes(pRowBuffer, otherFL)
													newFL = DirectCast(pRowBuffer, IFeature)

													If (indexDestinationLayer >= 0) Then
														newFL.Value(indexDestinationLayer) = fcCircle.AliasName
													End If

													newFL.Shape = sPatchPoly 'otherpatch
													newFL.Store()
													iAdded += 1
													msg = iAdded & " unit patche(s) added to " & inputFolder & cName & "_Best layer."
													SetMsg(msg)
												End If

												otherFL = otherCursor.NextFeature
											End While
										End If
										pCurMouse.SetCursor(2)

									Catch ex As Exception
									Finally
										' Each layer's cursor is released in its own Finally so
										' the loop does not keep COM cursors open while it moves
										' through the remaining layers.
										If otherCursor IsNot Nothing Then
											ReleaseComObject(otherCursor)
											otherCursor = Nothing
										End If
									End Try
								Next pFL
							End If
						Catch ex As Exception

						Finally
							If pFCursor IsNot Nothing Then
								ReleaseComObject(pFCursor)
								pFCursor = Nothing
							End If
						End Try

					End If 'FITCircle0 isnot nothing

				End If 'SelectedFL isnot nothing
			Else
				' This branch runs only when the new summary table could not be opened. In that
				' case no best layer is built.
				msg = "Construct " & cName & "_Summary table failed. dt=" & GetDSMsg(t00)
				SetMsg(msg)
				t00 = System.DateTime.Now.Ticks
			End If 'pTable

		Catch ex As Exception
			Write2Log("DoGeoEFMwork60A" & ex.ToString)
		Finally
			' The saved AddOutputsToMap, OverwriteOutput and SnapRaster values are restored here,
			' whether the run succeeded or failed.
			If pGeoProcessor IsNot Nothing Then
				pGeoProcessor.AddOutputsToMap = bAddOutputsToMap
				pGeoProcessor.OverwriteOutput = bOverwriteOutput
				pGeoProcessor.SetEnvironmentValue("SnapRaster", snapRasterVal)
			End If
			' Cursor type 1 ends the busy state set by the repeated SetCursor(2) calls, and the
			' final message reports the time since t0 for the whole run.
			If pCurMouse IsNot Nothing Then pCurMouse.SetCursor(1)
			msg = "Patch creation process completed. dt=" & GetDSMsg(t0)
			pApProgMgr.SetMsg(msg)
		End Try

		Return pFLList

	End Function

#End Region

End Class
