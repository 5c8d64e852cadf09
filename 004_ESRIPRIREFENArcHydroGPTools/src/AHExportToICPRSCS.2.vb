' Builds a geoprocessing tool that exports subwatershed data and Green and Ampt rainfall-excess
' RAI files into an ICPR XML file. ParameterInfo reads defaults from the ArcHydroTools.xml
' configuration held by the current map and declares four parameters: subwatershed features, RAI
' folder, output XML file and a derived completion flag. Validate and Execute both fill the
' subwatershed input from the configured layer when validation reports it missing. Execute saves
' the chosen folders back to the configuration and copies .rai files beside the output. It then
' exports the geodatabase to a temporary XML file and applies an XSLT transform to produce the
' final file. Execute relies on the utilities object created in ParameterInfo and the parameter
' list cached by Validate.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' COM-visible geoprocessing function; the Guid attribute and ClassId hold the same value, and the
''' tool is registered under the name "ExportToICPRGARainfallExcess".
''' </summary>
<Guid("5fb33b9f-5c9a-4fb9-b254-a95aa8006da0"), COMClass(AHExportToICPRSCS.ClassId, AHExportToICPRSCS.InterfaceId, AHExportToICPRSCS.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHExportToICPRSCS")> _
Public Class AHExportToICPRSCS
	Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "COM GUIDs"
	Public Const ClassId As String = "5fb33b9f-5c9a-4fb9-b254-a95aa8006da0"
	Public Const InterfaceId As String = "86a8314d-8f74-4ac8-8679-03657d2399a2"
	Public Const EventsId As String = "62a05d53-7d8b-46cc-9d13-12e14ac1e51b"
#End Region

	''' <summary>
	''' Created lazily in ParameterInfo; Validate and Execute call it without checking for Nothing.
	''' </summary>
	Private m_gpUtilities As IGPUtilities
	Private m_geoProcessor As IGeoProcessor
	''' <summary>
	''' Program manager found in the current map; it supplies configuration values, the map document
	''' and the project name.
	''' </summary>
	Private m_apProgMgr As ApFramework9.ApProgWorkMgr
	Private m_ahdName As String
	''' <summary>
	''' Passed to GetProgMgrInMap before anything in this class assigns it; Execute sets it from
	''' LoadXml only when no manager is found in the map.
	''' </summary>
	Private m_configNodeName As String
	Private m_ahProjName As String
	''' <summary>
	''' Parameter definitions cached by Validate on its first call and reused by Execute for
	''' internal validation.
	''' </summary>
	Private m_parameters As IArray

	Private m_metaDataFile As String = "ExportToICPRGARainfallExcess_archydro.xml"
	''' <summary>
	''' Narrowed with CInt in HelpContext; 60060005 fits in an Integer, so no overflow occurs.
	''' </summary>
	Private m_helpContextID As Long = 60060005

	Public Sub New()
		m_geoProcessor = New GeoProcessorClass

	End Sub

	Public ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
		Get
			Return "ExportToICPRGARainfallExcess"
		End Get
	End Property
	Public ReadOnly Property DisplayName As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
		Get
			Return "Export to ICPR Green and Ampt Rainfall Excess"
		End Get
	End Property

	''' <summary>
	''' Each read rebuilds the parameter array from the current map configuration, so defaults
	''' follow the active map and project.
	''' </summary>
	Public ReadOnly Property ParameterInfo As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
		Get
			Try
				Dim GPParams As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
				' The utilities object is created here and shared with Validate and Execute.
				If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
				'GP tool needs to retrieve parameters from ArcHydroTools.xml file
				'Get the application form xml that is in the current map
				m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(Me.m_configNodeName, "ArcHydroTools.xml")
				' With no ArcHydroTools.xml configuration in the map, an empty parameter list is
				' returned rather than an error.
				If m_apProgMgr Is Nothing Then Return GPParams

				' The project name identifies the map's entries in the configuration and also
				' prefixes the default output file name.
				m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)


				Dim pApLayer As ApFramework9.ApLayer
				Dim tableDisplayName As String

				'check if the appropriate table feature class exist in the current MXD			
				pApLayer = ApConfigGPNoAHD.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "Subwatershed", tableDisplayName, True)

				Dim in_HydroNet_para As IGPParameterEdit = Nothing
				' Parameter 0; Validate and Execute refill it from this same configured layer when
				' it is invalid.
				in_HydroNet_para = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
				GPParams.Add(in_HydroNet_para)

				'RAI files input 
				Dim pRAIPath As String = Me.m_apProgMgr.GetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "RAIDirectory", "")
				Dim rai_para As IGPParameterEdit
				' Parameter 1, defaulting to the RAI directory last saved under
				' GreenAmptCalculation, which Execute updates after each run.
				rai_para = ApConfigGPNoAHD.GetGPParameterFolder(pRAIPath, "rai_path", "RAI Path - Green and Ampt Excess Rain", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
				GPParams.Add(rai_para)

				'Exported ICPR XML File 
				Dim xmlPath As String = Me.m_apProgMgr.GetRasterLocation(Me.m_configNodeName, "") & "\" & Me.m_ahProjName & "_ExportICPRGAExcess.xml"

				' The file domain limits the output parameter to files with the xml extension.
				Dim xmlDomain As IGPFileDomain
				xmlDomain = New GPFileDomain
				xmlDomain.AddType("xml")

				' For example, a raster location of C:\Data and a project named Proj give
				' C:\Data\Proj_ExportICPRGAExcess.xml as the default output.
				Dim icprExport_para As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFile(xmlDomain, xmlPath, "icprexport_xmlpath", "Export Location for ICPR XML - Green and Ampt Excess Rain", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
				GPParams.Add(icprExport_para)

				' Derived output parameter 3, which Execute sets to True only after the transform
				' finishes without error.
				Dim paraDone As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
				GPParams.Add(paraDone)

				Return GPParams

			Catch ex As Exception
				' Any failure is passed on to the caller rather than returning a partial parameter list.
				Throw
			Finally
				' Forces collection so COM objects released while building parameters are
				' finalized before control returns.
				GC.Collect()
				GC.WaitForPendingFinalizers()
			End Try
		End Get
	End Property

	Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
		Try
			' Caches the definitions on first use so later validation compares against the same
			' list.
			If m_parameters Is Nothing Then m_parameters = ParameterInfo

			' The messages follow parameter order, so message 0 belongs to the subwatershed
			' features.
			Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
			Dim updateparam As Boolean = False

			Dim apLayer As ApFramework9.ApLayer
			Dim gMessage As IGPMessage
			Dim gpvalue As IGPValue
			Dim tableName As String
			Dim gpParam As IGPParameter

			'in_subwatershed_features
			gMessage = messages.GetMessage(0)
			' When the user's subwatershed value fails validation, the value is replaced with the
			' configured Subwatershed layer and packed back into the parameter.
			If gMessage.IsError Then
				gpParam = paramvalues.Element(0)
				Dim in_Subwatershed_para As IGPValue = Me.m_gpUtilities.UnpackGPValue(gpParam)
				apLayer = ApConfigGPNoAHD.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "Subwatershed", tableName, True)
				gpvalue = ApConfigGPNoAHD.GPValueFromApLayer(tableName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(gpvalue, gpParam)
				updateparam = True
			End If

			' A second pass is needed so the returned messages reflect the substituted value
			' instead of the original error.
			If updateparam Then
				messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
			End If

			Validate = messages

		Catch ex As Exception
			' An exception during validation is returned as an error message.
			Dim errMessages As IGPMessages = New GPMessagesClass
			errMessages.AddError(2, ex.Message)
			Validate = errMessages
		End Try

	End Function


	''' <summary>
	''' Each step reports failure by adding an error to message and returning early; later steps run
	''' only when earlier ones leave sErrorMsg empty.
	''' </summary>
	Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
		Try
			' Validation here passes False for updating values and reuses m_parameters cached by
			' Validate.
			Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
			Dim bMustUnpack As Boolean = False
			Dim gMessage As IGPMessage
			Dim gpvalue As IGPValue
			Dim apLayer As ApFramework9.ApLayer
			Dim tableName As String
			Dim gpParam As IGPParameter

			'in_subwatershed_features
			gMessage = messages.GetMessage(0)
			If gMessage.IsError Then
				gpParam = paramvalues.Element(0)
				Dim in_Sub_para As IGPValue = Me.m_gpUtilities.UnpackGPValue(gpParam)
				apLayer = ApConfigGPNoAHD.GetApLayer(Me.m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "Subwatershed", tableName, True)
				gpvalue = ApConfigGPNoAHD.GPValueFromApLayer(tableName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
				m_gpUtilities.PackGPValue(gpvalue, gpParam)
				bMustUnpack = True
			End If

			If bMustUnpack Then
				messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
			End If

			' The flag is reused: after the optional refill, it now marks a subwatershed input
			' that is still invalid, which ends the run.
			bMustUnpack = False
			gMessage = messages.GetMessage(0)
			If gMessage.IsError Then
				message.AddError(2, "in_subwatershed_features not defined properly.")
				bMustUnpack = True
			End If
			If bMustUnpack Then Exit Sub

			'assign parameters
			gpParam = paramvalues.Element(0)
			Dim in_Subwatershed_para As IGPValue = Me.m_gpUtilities.UnpackGPValue(gpParam)

			'test if the configuration was loaded before
			m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
			' When the map holds no loaded configuration, ArcHydroTools.xml is loaded from the
			' application folder and supplies the configuration node name.
			If m_apProgMgr Is Nothing Then
				Me.m_apProgMgr = New ApFramework9.ApProgWorkMgr
				m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
				Me.m_configNodeName = Me.m_apProgMgr.LoadXml(m_ahdName)
			Else
				m_ahProjName = Me.m_apProgMgr.pUtils.GetMapElementName(Me.m_apProgMgr.pMxDoc, Me.m_apProgMgr.pMap.Name, Me.m_apProgMgr.pMap)
			End If

			Dim hDrainage As Hashtable
			Dim pDrainField As ApFramework9.ApField
			Dim pDrainFields As ApFramework9.ApFields
			Dim pApLayer_subwatershed As ApFramework9.ApLayer
			Dim pApLayers_Sub As ApFramework9.ApLayers
			Dim pApLayers_Watershed As ApFramework9.ApLayers
			Dim sErrorMsg As String

			' Builds a temporary Subwatershed layer description with optional HYDROID and NAME
			' fields, keyed by tag name in hDrainage to the user's value.
			hDrainage = New Hashtable
			pApLayers_Sub = New ApFramework9.ApLayers
			pApLayer_subwatershed = pApLayers_Sub.Create("Subwatershed", True, ApFramework9.ApLayerType.ApFeatureLayer, ApFramework9.ApLayerCreation.ApLayerTemp, Nothing, esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.ApHasBoth, ApFramework9.ApHas.ApHasBoth, "", True)
			pDrainFields = pApLayer_subwatershed.Fields

			pDrainField = pDrainFields.Create("HYDROID", ApFramework9.ApFieldMustExist.ApFieldIsOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
			pDrainFields.Add(pDrainField, pDrainField.TagName)
			pDrainField = pDrainFields.Create("NAME", ApFramework9.ApFieldMustExist.ApFieldIsOptional, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
			pDrainFields.Add(pDrainField, pDrainField.TagName)
			pApLayers_Sub.Add(pApLayer_subwatershed, pApLayer_subwatershed.TagName)
			hDrainage.Add(pApLayer_subwatershed.TagName, in_Subwatershed_para)


			' Resolves the user's input against the layer description; any error text stops the
			' export before files are written.
			pApLayers_Watershed = ApConfigGPNoAHD.GetApLayersByGPValueCollection(Me.m_apProgMgr, Me.m_configNodeName, m_ahProjName, pApLayers_Sub, hDrainage, sErrorMsg, Nothing)
			If sErrorMsg <> "" Then
				message.AddError(2, sErrorMsg)
				Exit Sub
			End If

			'input data
			gpParam = paramvalues.Element(1)
			Dim pGPValueRaiPath As IGPValue = Me.m_gpUtilities.UnpackGPValue(gpParam)
			Dim pRaiPath As String = pGPValueRaiPath.GetAsText()
			' Saving the RAI folder makes it the default the next time ParameterInfo runs.
			Me.m_apProgMgr.SetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "RAIDirectory", pRaiPath, "")

			gpParam = paramvalues.Element(2)
			Dim pGPValueIcprXML As IGPValue = Me.m_gpUtilities.UnpackGPValue(gpParam)
			' An empty or malformed output path makes FileInfo throw, which the outer handler
			' reports as an error.
			Dim pXMLFile As FileInfo = New FileInfo(pGPValueIcprXML.GetAsText())
			Dim pXMLFolder As String = pXMLFile.DirectoryName
			Dim pRAIDirectory As String
			Me.m_apProgMgr.SetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", pXMLFolder, "")

			' RAI files are copied only when the given folder exists; otherwise the export
			' continues without them.
			If System.IO.Directory.Exists(pRaiPath) Then
				' For an output of D:\work\out.xml, the RAI files go to D:\work\RAI and the
				' temporary export is D:\work\GIS2ICPRTmpFileGAExcess.xml.
				pRAIDirectory = pXMLFolder & "\RAI"
				message.AddMessage("Copying RAI files to output location " & pRAIDirectory & "...")
				If Not System.IO.Directory.Exists(pRAIDirectory) Then
					System.IO.Directory.CreateDirectory(pRAIDirectory)
				End If
				ApConfigGPNoAHD.CopyFiles(pRaiPath, pRAIDirectory, "rai")
			End If

			'prepare the export parameters
			Dim pXMLFileName As String = "GIS2ICPRTmpFileGAExcess.xml"
			' The export control file is configured relative to the application path and prefixed
			' with it on the next line.
			Dim pICPRExportControl As String = Me.m_apProgMgr.GetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "ICPRExportControlGAExcess", "")
			pICPRExportControl = ApConfigBasic.getAppPath() & pICPRExportControl

			'export the geodatabase to xml
			message.AddMessage("Exporting to XML...")
			' Writes the intermediate XML into the output folder under the fixed temporary name,
			' reporting failure through sErrorMsg.
			ArcHydroOp.ExportGDBToXML(Me.m_apProgMgr, pXMLFolder, pXMLFileName, pICPRExportControl, Me.m_configNodeName, Me.m_ahProjName, Me.m_apProgMgr.iProgDebug, trackcancel, message, sErrorMsg)
			If sErrorMsg <> "" Then
				message.AddError(2, sErrorMsg)
				Exit Sub
			End If

			' Turns the bare temporary file name into a full path so it can serve as the transform
			' input.
			pXMLFileName = pXMLFolder & "\" & pXMLFileName
			Dim pICPRXMLFile As String = pXMLFile.FullName
			Dim pXSLTFile As String = Me.m_apProgMgr.GetFunctionParam(Me.m_configNodeName, "GreenAmptCalculation", "GWIS2ICPRXMLGAExcess", "")
			pXSLTFile = ApConfigBasic.getAppPath() & pXSLTFile
			'apply XSLT transform
			message.AddMessage("Transforming XML...")
			' The XSLT named under GWIS2ICPRXMLGAExcess converts the intermediate XML into the
			' user's chosen output file.
			ArcHydroOp.TransformXML(Me.m_apProgMgr, pXMLFileName, pICPRXMLFile, pXSLTFile, Me.m_apProgMgr.iProgDebug, trackcancel, message, sErrorMsg)
			If sErrorMsg <> "" Then
				message.AddError(2, sErrorMsg)
				Exit Sub
			End If

			'set output parameters
			gpParam = paramvalues.Element(3)
			' Marks completion through the derived parameter so downstream model steps can depend
			' on it.
			gpParam.Value.SetAsText("True")

		Catch ex As Exception
			' The full exception text, stack trace included, is reported as a geoprocessing error
			' rather than rethrown.
			message.AddError(2, ex.ToString)
		Finally
		End Try

	End Sub

	Public ReadOnly Property FullName As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
		Get
			' The name is obtained from the function factory with the same tool name that Name
			' returns.
			Dim pID As IGPFunctionFactory = New AHGPFunctionFactory
			Return CType(pID.GetFunctionName("ExportToICPRGARainfallExcess"), IName)
		End Get
	End Property

	''' <summary>
	''' No custom renderer is supplied for any parameter.
	''' </summary>
	Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
		Return Nothing
	End Function

	Public ReadOnly Property HelpContext As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
		Get
			Return CInt(m_helpContextID)
		End Get
	End Property

	Public ReadOnly Property HelpFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
		Get
			Return "Arc_Hydro_toc.chm"
		End Get
	End Property

	''' <summary>
	''' The tool is always reported as licensed.
	''' </summary>
	Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
		Return True
	End Function

	Public ReadOnly Property MetadataFile As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
		Get
			Return m_metaDataFile
		End Get
	End Property

	''' <summary>
	''' Returning Nothing leaves the standard geoprocessing dialog in use.
	''' </summary>
	Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
		Get
			Return Nothing
		End Get
	End Property

End Class
