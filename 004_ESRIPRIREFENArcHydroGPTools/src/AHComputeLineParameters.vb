' Defines a geoprocessing tool that adds configured line-segment parameter fields to a line
' feature class and then passes the line layer and the chosen parameters to ComputeLineParameters,
' which does the computation. ParameterInfo builds five parameters from the ArcHydroTools.xml
' configuration and records each one's position in the m_*Index fields. Validate, UpdateParameters
' and Execute all read those positions, so ParameterInfo must run first; Validate calls it while
' m_parameters is empty. Execute matches the user's parameter names against the LineParams and
' WshParams configuration lists, expands related and lookup-derived parameters, and adds any
' missing fields with AddField_management. After a successful run it stores the data path back
' into the configuration, so the next run offers it again.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApLayer
Imports ESRI.PRIREFEN.ApHydro.RasterHelper
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.WshpTools.ExtractParams

Public Class AHComputeLineParameters
	Implements IGPFunction2
	Private m_metaDataFile As String = "ComputeLineParameters_archydro.xml"
	''' <summary>
	''' Help context identifier returned by HelpContext, narrowed there to Integer.
	''' </summary>
	Private m_helpContextID As Long = 60020021
	''' <summary>
	''' Created lazily in ParameterInfo, and then used by Validate, Execute and UpdateParameters.
	''' </summary>
	Private m_gpUtilities As IGPUtilities2
	''' <summary>
	''' Filled from ParameterInfo on the first Validate, then replaced by the live parameter values
	''' each time UpdateParameters runs; Execute validates against whatever it holds at that point.
	''' </summary>
	Private m_parameters As IArray
	Private m_geoProcessor As GeoProcessor = New GeoProcessor
	Private m_ahdName As String
	Private m_ahProjName As String
	''' <summary>
	''' Configuration manager: reused from the map when one is open there, otherwise a new one
	''' loaded from ArcHydroTools.xml in the application folder.
	''' </summary>
	Private m_apProgMgr As ApProgworkMgr
	''' <summary>
	''' Configuration node under which this tool's parameters are looked up; LoadXml sets it when no
	''' map manager exists.
	''' </summary>
	Private m_configNodeName As String

	Private m_CUPolyIndex As Integer
	Private m_lineIndex As Integer
	Private m_DatapathIndex As Integer
	Private m_paramsIndex As Integer
	Private m_outputFCIndex As Integer
	Private m_linerasterindex As Integer

	''' <summary>
	''' COM identifiers for this class and its interfaces.
	''' </summary>
	Public Const ClassId As String = "04880d39-bb1e-433e-90dd-4fc6b1aa08fa"
	Public Const InterfaceId As String = "de2505b4-b35f-4379-8913-2546326dba27"
	Public Const EventsId As String = "d0ed30f7-2344-4ec3-a0ac-bdd2a47e4638"

	ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
		Get
			Return "ComputeLineParameters"
		End Get
	End Property

	ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
		Get
			Return "Compute Line Parameters"
		End Get
	End Property


	''' <summary>
	''' Rebuilds the parameter array and reloads the configuration manager on every call, so the
	''' offered choices follow the current configuration. If anything throws, the error is logged
	''' and Nothing is returned.
	''' </summary>
	ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
		Get
			Dim strName As String

			Try
				If m_gpUtilities Is Nothing Then
					m_gpUtilities = New GPUtilities
				End If

				' Get the xml document that holds the configurations
				m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
				If m_apProgMgr Is Nothing Then
					m_apProgMgr = New ApProgworkMgr
					m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
					m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
				Else
					m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
				End If


				Dim pParaArray As IArray = New ESRI.ArcGIS.esriSystem.Array
				Dim pInFeatures, pOutFeatures As IGPParameterEdit3
				pInFeatures = New GPParameter
				pOutFeatures = New GPParameter

				Dim pApLayer As ApLayer
				' The required line input takes its default from the configured Line layer.
				pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", strName, True, ApLayer.ApLayerType.ExistingOptional, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Nothing, ApLayer.ApHas.Nothing, Nothing)
				pInFeatures = GetGPParameterFromApLayer("", pApLayer, "in_line_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
				pParaArray.Add(pInFeatures)

				m_lineIndex = 0

				' The optional line raster takes its default in the same way, from the configured
				' LineRaster layer.
				pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LineRaster", strName, True, ApLayer.ApLayerType.ExistingOptional, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Nothing, ApLayer.ApHas.Nothing, Nothing)
				pInFeatures = GetGPParameterFromApLayer("", pApLayer, "in_line_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, 0)
				pParaArray.Add(pInFeatures)
				m_linerasterindex = 1

				Dim inParameters As IGPParameterEdit3 = New GPParameter
				Dim pStrType As IGPDataType
				Dim pMultiValue As IGPMultiValue
				Dim pCodedVals As IGPCodedValueDomain

				' input_parameters is a multi-value of strings limited by a coded value domain, in
				' which each code and its display text are the same field name.
				pStrType = New GPStringType
				pMultiValue = New GPMultiValue
				pMultiValue.MemberDataType = pStrType
				pCodedVals = New GPCodedValueDomain
				Dim ApFields As ApFields
				Dim pNode As System.Xml.XmlNode
				' Every field listed under LineParams is offered as a choice.
				pNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "LineParams", "ApFields", "", "")
				If pNode IsNot Nothing Then
					ApFields = m_apProgMgr.GetApFields(pNode)
				End If
				For Each pApfld In ApFields.Values
					pCodedVals.AddStringCode(pApfld.Name, pApfld.Name)
				Next

				' From WshParams, only fields whose additional parameters, read with ';' and '='
				' separators, have CUSTOPNAME equal to ESRI.PRIREFEN.WSHPTOOLS.GPTOOLOP are
				' offered; the value is trimmed and upper-cased before the comparison.
				pNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields", "", "")
				Dim pflds As ApFields
				If pNode IsNot Nothing Then
					pflds = m_apProgMgr.GetApFields(pNode)
				End If
				For Each pfld In pflds.Values
					Dim dc As dCollection = pfld.GetAdditionalParams("", ";", "=", False)
					If dc IsNot Nothing Then
						If Trim(UCase(dc.GetValueString("CUSTOPNAME", ""))) = "ESRI.PRIREFEN.WSHPTOOLS.GPTOOLOP" Then
							pCodedVals.AddStringCode(pfld.Name, pfld.Name)
						End If
					End If
				Next

				' The declared type is a multi-value type of strings, and the starting value is an
				' empty multi-value with the same member type.
				Dim pValueType As IGPMultiValueType
				pValueType = New GPMultiValueType
				pValueType.MemberDataType = pStrType

				inParameters.Name = "input_parameters"
				inParameters.DisplayName = "Input Parameters"
				inParameters.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
				inParameters.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
				inParameters.Domain = pCodedVals
				inParameters.DataType = pValueType
				inParameters.Value = pMultiValue
				Dim uid3 As UID = New UIDClass
				' Gives the parameter a specific control class for its dialog entry.
				uid3.Value = "{38C34610-C7F7-11D5-A693-0008C711C8C1}"
				inParameters.ControlCLSID = uid3
				pParaArray.Add(inParameters)

				' The data path parameter that follows defaults to the value saved under
				' GlobalPointDelineation/DataPath, the same key Execute writes after a successful
				' run.
				m_paramsIndex = 2
				'add data path
				pOutFeatures = GetGPParameterFolder(m_apProgMgr.GetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath", "", ""), "datapath", "Data Path", _
													esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
				pParaArray.Add(pOutFeatures)
				m_DatapathIndex = 3

				' The output is a derived feature class, whose schema UpdateParameters later fills
				' from the line input.
				pOutFeatures = GetGPParameterDerivedFeatureTypeClass("out_line_featureclass", "Output Line Feature Class")
				pParaArray.Add(pOutFeatures)
				m_outputFCIndex = 4
				Return pParaArray

			Catch ex As Exception
				Write2Log(ex.ToString, False, -1, True, "", Nothing)
			Finally
				' Forcing a collection and waiting for finalizers frees the COM wrappers created
				' while the parameters were built, on success and on failure.
				System.GC.Collect()
				System.GC.WaitForPendingFinalizers()
			End Try


		End Get
	End Property

	''' <summary>
	''' Fetches the parameter definitions on the first call. When updates are requested,
	''' UpdateParameters runs first and replaces m_parameters with the values, then internal
	''' validation runs. Any exception is logged and returned as a single error message with code 2.
	''' </summary>
	Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
	ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
		Try
			If m_parameters Is Nothing Then m_parameters = ParameterInfo
			If updateValues Then UpdateParameters(paramvalues, envMgr)
			Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
			UpdateMessages(paramvalues, envMgr, messages)
			Return messages
		Catch ex As Exception
			Write2Log(ex.ToString, False, -1, True, "", Nothing)
			Dim errMessages As IGPMessages = New GPMessagesClass
			errMessages.AddError(2, ex.Message)
			Return errMessages
		End Try
	End Function

	''' <summary>
	''' Checks the Spatial Analyst licence and revalidates, works out which fields to add and
	''' compute, adds them, and calls ComputeLineParameters. Each failure adds an error to message
	''' and ends the run; caught exceptions are reported with their full text.
	''' </summary>
	Sub Execute(ByVal paramvalues As IArray, _
	  ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
	  ByVal envMgr As IGPEnvironmentManager, _
	  ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

		Dim strErr As String
		Dim ptableLine As ITable
		Dim pMap As IMap

		Dim pLineFields, pLineParams, pFields, pRelatedParams As ApFields
		Dim pLinefield, pParamfld As ApField
		Dim pSpatialref As ISpatialReference
		Dim bCanceled As Boolean

		Dim eHydroID As esriFieldType
		Dim paraGPStream As IGPParameter
		Dim pApLayer As ApLayer
		Dim pGPOutputStream As IGPValue
		Dim strTag, strFilter As String

		Dim pGPLineGrid, pGPDatapath, pGPUserPrams, pGPLineParams As IGPValue
		Dim paraLineGrid, paraDatapath, paraUserParams, paraLineParams As IGPParameter
		Dim OutputDataPath, OutputFCName, PropValues As String
		Dim pParamNode As System.Xml.XmlNode
		Dim pOptParams, pWshParams, pOutFlds As ApFields
		Dim pfld, pfld1, pFldLookup As ApField
		Dim pGProc As GeoProcessor
		Dim rResults As IGeoProcessorResult
		Dim sErrMsg As String
		Dim pvarOper As IVariantArray
		Dim arrFlds() As String
		Dim i As Integer
		Dim strPFld As String
		Dim pOutApLayer As ApLayer
		Dim pfldOpt As ApField
		Dim pFields2Add As ApFields
		Dim pViewHydro As IQueryFilter
		Dim pBoolCreate As Boolean
		Dim dictNetworkLayer As Hashtable
		Dim pApLayers As ApLayers
		Dim pApFields As ApFields
		Dim pApfld As ApField
		Dim pApLayer1 As ApLayers
		Dim pIDSet As IDataset
		Dim pFields2Populate As ApFields
		Dim pForeLayer As ApLayer
		Dim pFeatureLayer As IFeatureLayer
		Dim pGeoDataset As IGeoDataset
		Dim ipMxDocument As IMxDocument
		Dim intCount As Integer
		Dim pField As ApField
		Dim pFields2Lookup As ApFields
		Dim pFieldUnique As ApField
		Dim pLookUpls As ApLayers
		Dim strLookupTbl As String
		Dim pDCollection As dCollection
		Dim ifldValue, ifldName As Long
		Dim pLookuptbl As ITable
		Dim pValueFld As ApField
		Dim pLookFld As ApField
		Dim ICurs As ICursor
		Dim pRow As IRow
		Dim strVFVal, strFName As String
		Dim pLookupApLayer As ApLayer
		Dim strFilePath, strTable, strField As String
		Dim bIsgdb As Boolean
		Dim objDataset As IDataset
		Dim pAppln As ESRI.ArcGIS.Framework.IApplication
		Dim pWkspace As ESRI.ArcGIS.Geodatabase.IWorkspace


		Try
			Dim strMsg As String

			' CheckSpatialAnalystLicense fills strErr when the licence is missing, and a non-empty
			' message stops the run before any work is done.
			ESRI.PRIREFEN.ApHydro.RasterHelper.CheckSpatialAnalystLicense(strErr)
			If strErr <> "" Then
				message.AddError(2, strErr)
				Return
			End If

			' Revalidates without updating values; an error-level result marks the run as
			' cancelled.
			Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
			If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
				bCanceled = True
			End If

			'get Ap config info
			m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
			If m_apProgMgr Is Nothing Then
				m_apProgMgr = New ApProgworkMgr
				m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
				m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
			Else
				m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
			End If

			' -------------------------------------------
			'get input feature class name
			Dim RivApLayer As ApLayer
			' When the line input is invalid, the value derived from the configured Line layer is
			' packed back into that parameter and the run is cancelled.
			If messages.GetMessage(m_lineIndex).IsError Then
				paraGPStream = paramvalues.Element(m_lineIndex)
				m_gpUtilities.UnpackGPValue(paraGPStream)

				RivApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line", strTag, True, ApLayer.ApLayerType.ExistingOptional, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Nothing, ApLayer.ApHas.Nothing, Nothing)
				pGPOutputStream = GPValueFromApLayer(strTag, RivApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

				m_gpUtilities.PackGPValue(pGPOutputStream, paraGPStream)
				bCanceled = True
			End If
			' Any validation error keeps bCanceled True and adds a generic error; otherwise the
			' flag is cleared, although an invalid line input sets it again just below.
			If messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
				message.AddError(2, "Input parameters not defined properly.")
			Else
				bCanceled = False
			End If

			If messages.GetMessage(m_lineIndex).IsError Then
				message.AddError(2, "in_line_features not defined properly.")
				bCanceled = True
			End If
			If bCanceled Then Return

			' -------------------------------------------
			'get input feature class name
			Dim paraLine, paraLineRaster As IGPParameter
			Dim pVarGPLine, pVarGPLineRaster As IGPValue
			' Values are read at the indices recorded by ParameterInfo.
			paraLine = paramvalues.Element(m_lineIndex)
			pVarGPLine = m_gpUtilities.UnpackGPValue((paraLine))

			paraLineRaster = paramvalues.Element(m_linerasterindex)
			pVarGPLineRaster = m_gpUtilities.UnpackGPValue((paraLineRaster))
			' --------------------------------------------
			'get output data path
			paraDatapath = paramvalues.Element(m_DatapathIndex)
			pGPDatapath = m_gpUtilities.UnpackGPValue(paraDatapath)

			paraLineParams = paramvalues.Element(m_paramsIndex)
			pGPLineParams = m_gpUtilities.UnpackGPValue(paraLineParams)

			' OutputDataPath and PropValues stay Nothing when their parameters are empty.
			If pGPDatapath.GetAsText <> "" Then
				OutputDataPath = pGPDatapath.GetAsText
			End If
			If pGPLineParams.GetAsText <> "" Then
				PropValues = pGPLineParams.GetAsText
			End If

			pParamNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "LineParams", "ApFields", "", "")
			If pParamNode IsNot Nothing Then
				pLineParams = m_apProgMgr.GetApFields(pParamNode)
			End If
			pParamNode = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "WshParams", "ApFields", "", "")
			If pParamNode IsNot Nothing Then
				pWshParams = m_apProgMgr.GetApFields(pParamNode)
			End If

			'-------------set up params

			pGProc = New GeoProcessor
			'non-essentials
			pOptParams = New ApFields

			' The multi-value text is separated by ';', so "A;B" gives two names. Each name is
			' looked up by tag and then by field name in LineParams, then the same way in
			' WshParams. A name found in neither only produces a warning, and found fields are
			' keyed by tag name.
			arrFlds = PropValues.Split(";"c)
			'build strFiled
			For i = 0 To arrFlds.Length - 1
				strPFld = arrFlds(i)
				pfldOpt = pLineParams.GetApFieldByTagName(strPFld)

				If pfldOpt Is Nothing Then
					pfldOpt = pLineParams.GetApFieldByName(strPFld)
				End If
				If pfldOpt IsNot Nothing Then
					pOptParams.Add(pfldOpt, pfldOpt.TagName)
				Else
					pfldOpt = pWshParams.GetApFieldByTagName(strPFld)
					If pfldOpt Is Nothing Then
						pfldOpt = pWshParams.GetApFieldByName(strPFld)
					End If
					If pfldOpt IsNot Nothing Then
						pOptParams.Add(pfldOpt, pfldOpt.TagName)
					Else
						message.AddWarning("Parameter " & strPFld & " is not configured and will not be computed.")
					End If
				End If
			Next
			' Collects the selected fields together with the fields they relate to.
			Dim pFields2Add2 As ApFields = New ApFields
			' process RelatedParams for each pFields2Populate
			' self referencing fields are mandatory fields (no question is asked to user in the dialog)
			'
			For Each pField In pOptParams.Values
				' For each selected field that has a RelatedParams layer, each field of that layer
				' found in LineParams is marked Required and added. The LineParams fields named in
				' that field's own RelatedParams layer are added too, so relations are followed
				' two levels deep.
				If pField.ApLayers IsNot Nothing Then
					If pField.ApLayers.GetApLayerByTagName("RelatedParams") IsNot Nothing Then
						pForeLayer = pField.ApLayers.GetApLayerByTagName("RelatedParams")
						If pForeLayer IsNot Nothing Then
							For Each pApfld In pForeLayer.Fields.Values
								pfld = pLineParams.GetApFieldByTagName(pApfld.TagName)
								If pfld IsNot Nothing Then
									Dim pForeLayer2 As ApLayer = Nothing
									If pfld.ApLayers IsNot Nothing Then
										pForeLayer2 = pfld.ApLayers.GetApLayerByTagName("RelatedParams")
										If pForeLayer2 IsNot Nothing Then
											For Each pApfld1 In pForeLayer2.Fields.Values
												pfld1 = pLineParams.GetApFieldByTagName(pApfld1.TagName)
												If pfld1 IsNot Nothing Then
													pfld1.Required = True
													pFields2Add2.Add(pfld1, pfld1.TagName)
												End If
											Next
										End If
									End If
									pfld.Required = True
									pFields2Add2.Add(pfld, pfld.TagName)
								End If
							Next
						End If
					End If
				End If
			Next

			' Selected fields are added after their related fields.
			For Each pField In pOptParams.Values
				pFields2Add2.Add(pField, pField.TagName)
			Next
			' Decodes the line input into its table and any query filter; ptableLine is replaced
			' later if required fields had to be added.
			m_gpUtilities.DecodeTableView(pVarGPLine, ptableLine, pViewHydro)


			' Map and application are set only when a configuration manager is open in the map;
			' otherwise pMap stays Nothing and no lookup table can be read.
			If ApConfigGP.ApProgMgrInMap IsNot Nothing Then
				pMap = ApConfigGP.ApProgMgrInMap.pMap
				pAppln = ApConfigGP.ApProgMgrInMap.pApp
			End If

			' Build output lookups tables for pOptParams that have parameters with lookup tables.
			pFields2Add = New ApFields
			' Expands each field into the fields actually stored. The fields of a DerivedParams
			' layer replace the field; otherwise a LOOKUPTABLE setting produces one field per
			' lookup row; otherwise the field itself is kept.
			For Each pField In pFields2Add2.Values
				pBoolCreate = False
				If pField IsNot Nothing Then
					If pField.ApLayers IsNot Nothing Then
						If pField.ApLayers.GetApLayerByTagName("DerivedParams") IsNot Nothing Then
							pApFields = pField.ApLayers.GetApLayerByTagName("DerivedParams").Fields
							If pApFields IsNot Nothing Then
								For Each pApfld In pApFields.Values
									If pApfld IsNot Nothing Then
										pFields2Add.Add(pApfld, pApfld.TagName)
										pBoolCreate = True
									End If
								Next
							End If
						End If
					End If
					If Not pBoolCreate Then
						strLookupTbl = ""
						pDCollection = pField.GetAdditionalParams("", ";", "=", False)
						If Not pDCollection Is Nothing Then
							strLookupTbl = "" & pDCollection.GetValueString("LOOKUPTABLE", "")
						End If
						If strLookupTbl <> "" Then
							If pField.ApLayers IsNot Nothing Then
								pLookUpls = pField.ApLayers
								pLookupApLayer = pLookUpls.GetApLayerByTagName(strLookupTbl)
								' Once the named lookup layer exists, the original field is not
								' added itself, even when the table or VALUEFIELD cannot be found.
								If pLookupApLayer IsNot Nothing Then
									pBoolCreate = True

									pValueFld = pLookupApLayer.Fields().GetApFieldByTagName("VALUEFIELD")
									pFieldUnique = pLookupApLayer.Fields().GetApFieldByTagName("FIELDNAME")
									If pValueFld IsNot Nothing Then
										If Not pMap Is Nothing Then
											' The lookup table is found in the map by the lookup
											' layer's name.
											pLookupApLayer.pTable = m_apProgMgr.pUtils.GetpTable(pMap, pLookupApLayer.Name, esriDatasetType.esriDTAny, "")
											pLookuptbl = pLookupApLayer.pTable
										End If
										If Not pLookuptbl Is Nothing Then
											ifldValue = pLookuptbl.FindField(pValueFld.Name)
											ifldName = -1
											If Not pFieldUnique Is Nothing Then
												ifldName = pLookuptbl.FindField(pFieldUnique.Name)
											End If
											If ifldValue > -1 Then
												ICurs = pLookuptbl.Search(Nothing, False)
												pRow = ICurs.NextRow
												pApFields = New ApFields
												While Not pRow Is Nothing
													' Each row gives a field named from the FIELDNAME
													' column, or "VALUE_" plus the value when there is
													' no such column; value 3 without that column gives
													' VALUE_3. Empty names are skipped, and the new
													' field copies type, width, decimals and null
													' setting from the parameter field.
													strVFVal = "" & pRow.Value(ifldValue)
													If ifldName > -1 Then
														strFName = "" & pRow.Value(ifldName)
													Else
														strFName = "VALUE_" & strVFVal
													End If
													If strFName <> "" Then
														pLookFld = New ApField
														pLookFld = pApFields.Create(strFName, ApField.ApFieldMustExist.MayNotExist, pField.FieldType, strFName, "VALUE_" & strVFVal, pField.FieldWidth, pField.Decimals, strFName, pField.AllowNull)
														pApFields.Add(pLookFld, pLookFld.TagName)
														pFields2Add.Add(pLookFld, pLookFld.TagName)
													End If
													pRow = ICurs.NextRow
												End While

												' The generated fields are stored as a DerivedParams
												' layer on the field.
												If pApFields.Count > 0 Then
													pForeLayer = New ApLayer
													pForeLayer = pField.ApLayers.Create("DerivedParams", True)
													pForeLayer.Fields = pApFields
													pField.ApLayers.Add(pForeLayer, pForeLayer.TagName)
												End If
												' Releases the search cursor's COM object at once
												' instead of waiting for garbage collection.
												If Not ICurs Is Nothing Then
													Marshal.ReleaseComObject(ICurs)
													ICurs = Nothing
												End If
											End If
										End If
									End If

								End If
							End If
						End If
					End If ' Not bCreate
					If Not pBoolCreate Then
						pFields2Add.Add(pField, pField.TagName)
					End If
				End If ' pfld is nothing
			Next

			'create apLayers
			dictNetworkLayer = New Hashtable
			' Describes the layers to resolve. Line needs HYDROID, gets GRIDID and gridcode when a
			' raster is given, and carries every field to add, set to MayNotExist because those
			' fields may be created next.
			pApLayers = New ApLayers
			pApLayer = pApLayers.Create("Line", True)
			pApFields = pApLayer.Fields
			pApfld = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Should)
			pApFields.Add(pApfld, pApfld.TagName)
			If pVarGPLineRaster.GetAsText <> "" Then
				pApfld = pApFields.Create("GRIDID", ApField.ApFieldMustExist.MayExist)
				pApFields.Add(pApfld, pApfld.TagName)
				pApfld = pApFields.Create("gridcode", ApField.ApFieldMustExist.MayExist)
				pApFields.Add(pApfld, pApfld.TagName)
			End If
			For Each pField In pFields2Add.Values
				pField.MustExist = ApField.ApFieldMustExist.MayNotExist
				pApFields.Add(pField, pField.TagName)
			Next
			pApLayers.Add(pApLayer, pApLayer.TagName)
			' Maps each layer tag to the GP value the user supplied, so resolution uses those
			' datasets.
			dictNetworkLayer.Add(pApLayer.TagName, pVarGPLine)
			'Generate the same for LineRaster Layers if it is potentially populated with parameters

			If pVarGPLineRaster.GetAsText <> "" Then
				' When a raster is given, a LineRaster layer that must exist is resolved together
				' with Line.
				pApLayer = pApLayers.Create("LineRaster", True, ApLayer.ApLayerType.ExistingMandatory)
				pApLayers.Add(pApLayer, pApLayer.TagName)
				dictNetworkLayer.Add(pApLayer.TagName, pVarGPLineRaster)
			End If

			' Resolution uses the line input's spatial reference. A non-empty strErr ends the run,
			' while strMsg is kept and shown later as a warning.
			pSpatialref = CType(pVarGPLine, IDEGeoDataset).SpatialReference
			pApLayer1 = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, dictNetworkLayer, strErr, pSpatialref, strMsg, False)
			If strErr <> "" Then
				message.AddError(2, strErr)
				Return
			End If
			' From here on, pApLayer is the resolved Line layer, together with its feature layer.
			pApLayer = pApLayer1.GetApLayerByTagName("Line")
			' Now, run through the parameters and add if necessary
			pFeatureLayer = CType(pApLayer.pLayer, esri.ArcGIS.Carto.IFeatureLayer)
			pGeoDataset = CType(pFeatureLayer, IGeoDataset)
			pIDSet = CType(pFeatureLayer.FeatureClass, IDataset)
			pFields2Populate = New ApFields

			' Required fields missing from the feature class are passed together to AllFieldsOk,
			' and the table is read again from the feature layer afterwards.
			For Each pOptFld In pFields2Add.Values
				If pOptFld.Required Then
					If pFeatureLayer.FeatureClass.Fields.FindField(pOptFld.Name) < 0 Then
						pFields2Populate.Add(pOptFld, pOptFld.Name)
					End If
				End If
			Next

			If pFields2Populate.Count > 0 Then
				ApConfigWork.apProgMgr.pUtils.AllFieldsOk(ApConfigWork.pApp, pApLayer, pFields2Populate, pIDSet.Workspace, "")
				pFeatureLayer = CType(pApLayer.pLayer, esri.ArcGIS.Carto.IFeatureLayer)
				ptableLine = CType(pFeatureLayer.FeatureClass, ITable)
			End If

			' Any field still missing is added with AddField_management, whose arguments come in
			' this order: table, name, type, precision, scale, length, alias, nullability,
			' required, domain.
			For Each pOptFld In pFields2Add.Values
				If pOptFld IsNot Nothing Then
					If ptableLine.FindField(pOptFld.Name) < 0 Then
						'add field
						Dim vArgs1 As IVariantArray = New VarArray
						vArgs1.Add(pVarGPLine.GetAsText)
						vArgs1.Add(pOptFld.Name)
						Select Case pOptFld.FieldType
							' Doubles pass width as precision and decimals as scale, while text
							' passes width as length.
							Case esriFieldType.esriFieldTypeDouble
								vArgs1.Add("DOUBLE")
								vArgs1.Add(pOptFld.FieldWidth)
								vArgs1.Add(pOptFld.Decimals)
								vArgs1.Add("")
							Case esriFieldType.esriFieldTypeString
								vArgs1.Add("TEXT")
								vArgs1.Add("")
								vArgs1.Add("")
								vArgs1.Add(pOptFld.FieldWidth)
							Case esriFieldType.esriFieldTypeDate
								vArgs1.Add("DATE")
								vArgs1.Add("")
								vArgs1.Add("")
								vArgs1.Add("")
							Case esriFieldType.esriFieldTypeInteger
								vArgs1.Add("LONG")
								vArgs1.Add(pOptFld.FieldWidth)
								vArgs1.Add("")
								vArgs1.Add("")
							Case esriFieldType.esriFieldTypeSmallInteger
								vArgs1.Add("SHORT")
								vArgs1.Add(pOptFld.FieldWidth)
								vArgs1.Add("")
								vArgs1.Add("")
							' Single is stored as DOUBLE, and any unlisted type also becomes
							' DOUBLE.
							Case esriFieldType.esriFieldTypeSingle
								vArgs1.Add("DOUBLE")
								vArgs1.Add(pOptFld.FieldWidth)
								vArgs1.Add(pOptFld.Decimals)
								vArgs1.Add("")
							Case Else ' restrict to doubles
								vArgs1.Add("DOUBLE")
								vArgs1.Add(pOptFld.FieldWidth)
								vArgs1.Add(pOptFld.Decimals)
								vArgs1.Add("")
						End Select
						vArgs1.Add(pOptFld.AliasName)
						vArgs1.Add("NULLABLE")
						vArgs1.Add("")
						vArgs1.Add(pOptFld.DomainName)
						' The first AddField that fails ends the run and reports the
						' geoprocessor's messages.
						rResults = pGProc.Execute("AddField_management", vArgs1, Nothing)
						If rResults.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
							strErr = ApConfigGP.ReturnGPMessages(rResults)
							message.AddError(2, strErr)
							Return
						End If
					End If
				End If
			Next

			' strErr is checked once more before the computation.
			If strErr <> "" Then
				message.AddError(2, strErr)
				Return
			End If
			If strMsg <> "" Then
				message.AddWarning(strMsg)
			End If

			' ComputeLineParameters receives the resolved layers, the data path and pFields2Add2,
			' which holds the selected and related fields before lookup expansion.
			message.AddMessage("Performing line segment parameters computation...")
			Call ComputeLineParameters(pApLayer1, pGPDatapath.GetAsText, _
			m_configNodeName, "Compute Line Parameters", False, _
			OutputFCName, strErr, pFields2Add2, OutputDataPath, pMap, "", _
			False, Nothing, message)

			' A non-empty output name is shown only as a warning.
			If OutputFCName <> "" Then
				message.AddWarning(OutputFCName)
			End If
			If strErr <> "" Then
				message.AddError(2, strErr)
				Return
			End If
			' Saving the data path under GlobalPointDelineation makes it the default that
			' ParameterInfo offers next time.
			m_apProgMgr.SetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath", pGPDatapath.GetAsText(), "")
		Catch ex As Exception
			message.AddError(2, ex.ToString)
		Finally
			' Releasing the spatial reference in Finally frees it on every exit path.
			If Not pSpatialref Is Nothing Then
				Marshal.ReleaseComObject(pSpatialref)
				pSpatialref = Nothing
			End If
		End Try
	End Sub

	ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
		Get
			' Gets the function name from the tool factory under the same name that Name returns.
			Dim pGPFnFactory As IGPFunctionFactory = New AHGPFunctionFactory
			Return CType(pGPFnFactory.GetFunctionName("ComputeLineParameters"), IName)
		End Get
	End Property

	Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
		' not implemented
		Return Nothing
	End Function

	ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
		Get
			Return m_helpContextID
		End Get
	End Property

	ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
		Get
			Return "arc_hydro_toolbox.chm"
		End Get
	End Property

	''' <summary>
	''' Always reports the tool as licensed; the Spatial Analyst licence is checked in Execute.
	''' </summary>
	Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
		Return True
	End Function

	ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
		Get
			Return m_metaDataFile
		End Get
	End Property

	''' <summary>
	''' Nothing means the tool has no custom dialog class.
	''' </summary>
	ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
		Get

			Return Nothing
		End Get
	End Property

	Private ReadOnly Property IGPFunction2_DialogCLSID() As UID
		Get
		End Get
	End Property

	Private ReadOnly Property IGPFunction2_DisplayName() As String
		Get
		End Get
	End Property

	Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

	End Sub

	Private ReadOnly Property IGPFunction2_FullName() As IName
		Get
		End Get
	End Property

	Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

	End Function

	Private ReadOnly Property IGPFunction2_HelpContext() As Integer
		Get
		End Get
	End Property

	Private ReadOnly Property IGPFunction2_HelpFile() As String
		Get
		End Get
	End Property

	Public Function IsLicensed1() As Boolean

	End Function

	Private ReadOnly Property IGPFunction2_MetadataFile() As String
		Get
		End Get
	End Property

	Private ReadOnly Property IGPFunction2_Name() As String
		Get
		End Get
	End Property

	Private ReadOnly Property IGPFunction2_ParameterInfo() As IArray
		Get
		End Get
	End Property

	''' <summary>
	''' Leaves the messages unchanged; any exception is only logged.
	''' </summary>
	Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
		Try
			If CType(Messages, IGPMessage).IsError Then
			End If

		Catch ex As Exception
			Write2Log(ex.ToString, False, -1, True, "", Nothing)
		End Try
	End Sub

	''' <summary>
	''' Keeps the latest values in m_parameters and, once a line input is set, derives the output
	''' feature class parameter from it.
	''' </summary>
	Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
		Try
			m_parameters = paramvalues

			Dim paraGPStream, paraGPWShd As IGPParameter
			Dim pGPLineData As IGPValue
			'-------------------------

			Dim pApLayer1 As ApLayers = New ApLayers
			Dim pApLayer As ApLayer
			Dim pApfld As ApField
			Dim pApFields As ApFields

			' Template Line layer with HYDROID and an optional DRAINID, used to describe the
			' output's fields.
			pApLayer = pApLayer1.Create("Line", True)
			pApFields = pApLayer.Fields
			pApfld = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Should)
			pApFields.Add(pApfld, pApfld.TagName)
			pApfld = pApFields.Create("DRAINID", ApField.ApFieldMustExist.MayExist)
			pApFields.Add(pApfld, pApfld.TagName)
			pApLayer1.Add(pApLayer, pApLayer.TagName)

			paraGPStream = paramvalues.Element(m_lineIndex)
			pGPLineData = m_gpUtilities.UnpackGPValue(paraGPStream)
			' While the line input is empty, the output parameter is left as it is.
			If Not pGPLineData.IsEmpty Then
				paraGPWShd = paramvalues.Element(m_outputFCIndex)
				pApLayer = pApLayer1.GetApLayerByTagName("Line")
				' The output parameter is updated from the template and the configured Line layer,
				' then from the input, then from the environment settings, and the result is
				' packed back into the output parameter.
				UpdateGPParameterWithFields(paraGPWShd, pApLayer, _
				GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True, ApLayer.ApLayerType.ExistingOptional, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Nothing, ApLayer.ApHas.Nothing, Nothing))

				UpdateOutputDETableWithInput(paraGPStream, paraGPWShd)

				Dim pGVlaueIn, pGValueOut As IGPValue
				pGVlaueIn = m_gpUtilities.UnpackGPValue(paraGPStream)
				pGValueOut = m_gpUtilities.UnpackGPValue(paraGPWShd)

				UpdateOutputProperties(pEnvMgr, pGVlaueIn, pGValueOut)
				m_gpUtilities.PackGPValue(pGValueOut, paraGPWShd)

			End If

		Catch ex As Exception
			Write2Log(ex.ToString, False, -1, True, "", Nothing)

		End Try
	End Sub

	Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

	End Function
End Class
