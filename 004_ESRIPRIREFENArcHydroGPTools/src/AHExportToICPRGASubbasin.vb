' Implements a geoprocessing tool that exports subwatershed, soil/land-use/precipitation polygons
' and the soil and land-use lookup tables to an ICPR XML file holding Green and Ampt parameters.
' ParameterInfo builds seven parameters from layers and settings in the ArcHydroTools.xml
' configuration. Validate checks them through the shared GP utilities object. Execute first
' replaces any invalid layer input with the configured layer, then resolves the layers and stores
' the chosen folders back into the configuration. It then copies RAI files, exports the
' geodatabase to a temporary XML, appends the configured function parameters and transforms the
' result with an XSLT file.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Xml
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

''' <summary>
''' The geoprocessing framework drives this class through IGPFunction2. m_gpUtilities is created
''' only inside ParameterInfo, and Validate calls ParameterInfo when m_parameters is Nothing.
''' Execute therefore needs Validate to have run on the same instance first, so that both the
''' utilities object and m_parameters are set.
''' </summary>
Public Class AHExportToICPRGASubbasin
    Implements IGPFunction2

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ExportToICPRGAParams_archydro.xml"
    ''' <summary>
    ''' Held as a Long, but HelpContext narrows it with CInt; 60060205 fits within the Integer
    ''' range, so the conversion does not overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60060205
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the default array from ParameterInfo and is replaced by the caller's values
    ''' whenever UpdateParameters runs. InternalValidate always checks incoming values against this
    ''' array.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor()
    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no manager is found in the map and the
    ''' configuration is loaded from the application folder.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name of the current map, used as the project name in layer lookups and in the
    ''' default output file name. It is only assigned when a manager already exists in the map;
    ''' otherwise it keeps its previous value.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Configuration manager shared by all members. Each entry point re-fetches it, so it reflects
    ''' the map that is current at that call.
    ''' </summary>
    Private m_apProgMgr As ApFramework.ApProgworkMgr
    ''' <summary>
    ''' Configuration node under which every GetFunctionParam, SetFunctionParam and layer lookup is
    ''' made. In the fallback path it is assigned from LoadXml's return value.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' COM registration identifiers for the class, its interface and its events.
    ''' </summary>
    Public Const ClassId As String = "33028ea9-5ad4-4a7c-84ec-6afdd0e8d618"
    Public Const InterfaceId As String = "572619d8-c7c4-4798-ab89-aa64d8841e5c"
    Public Const EventsId As String = "27ec9c28-f47b-452a-bd52-bc01502dfba6"

    ''' <summary>
    ''' This string must match the one passed to GetFunctionName in FullName, or the factory lookup
    ''' for this tool will not find it.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "ExportToICPRGAParams"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Export to ICPR Green and Ampt Parameters"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Dim paramsFunc As String
            Try
                ' Created lazily here, and nowhere else in this class, so Validate and Execute
                ' depend on this property having been read.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass()
                'GetProgMgrInMap set m_processName
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' With no manager attached to the map, a new one is built from ArcHydroTools.xml
                ' in the application folder, and the node name returned by LoadXml becomes the
                ' configuration node.
                If m_apProgMgr Is Nothing Then

                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name comes from the map's element name, so defaults differ from
                    ' map to map.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim paras As IArray = New ArrayClass
                Dim tmpParam As IGPParameterEdit3 = New GPParameterClass()
                Dim tmpParam1 As IGPParameterEdit3 = New GPParameterClass()

                ' Parameters are added in a fixed order: 0 subwatershed, 1
                ' soil/land-use/precipitation polygons, 2 soil lookup, 3 land-use lookup, 4 RAI
                ' folder, 5 output XML, 6 completion flag. Execute reads paramvalues by these
                ' indexes, so reordering here breaks it.
                Dim tmpAPLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", paramsFunc, True, ApLayer.ApLayerType.APPolygonLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                tmpParam = ApConfigGP.GetGPParameterFromApLayer("", tmpAPLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paras.Add(tmpParam)

                tmpAPLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", paramsFunc, True, ApLayer.ApLayerType.APPolygonLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                tmpParam = ApConfigGP.GetGPParameterFromApLayer("", tmpAPLayer, "in_soil_landuse_precip_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paras.Add(tmpParam)

                tmpAPLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", paramsFunc, True, ApLayer.ApLayerType.APPolygonLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                tmpParam = ApConfigGP.GetGPParameterFromApLayer("", tmpAPLayer, "in_soil_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paras.Add(tmpParam)

                tmpAPLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", paramsFunc, True, ApLayer.ApLayerType.APPolygonLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                tmpParam = ApConfigGP.GetGPParameterFromApLayer("", tmpAPLayer, "in_landuse_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paras.Add(tmpParam)

                ' The folder defaults to the RAIDirectorySCurve setting of GreenAmptCalculation.
                ' Execute writes the chosen folder back to the same setting, so the next run
                ' starts with the previous choice.
                tmpParam = ApConfigGP.GetGPParameterFolder(m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectorySCurve", "", ""), "rai_path", "RAI Path - Green and Ampt Parameters", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paras.Add(tmpParam)

                Dim tmpDsn As String
                ' The default output file is the raster location, a backslash, the project name
                ' and a fixed suffix. For example, a raster location D:\Work and a project named
                ' Basin give D:\Work\Basin_ExportICPRGAParams.xml.
                tmpDsn = m_apProgMgr.GetRasterLocation(m_configNodeName, "") & "\" & m_ahProjName & "_ExportICPRGAParams.xml"
                Dim domFileLocation As IGPFileDomain = New GPFileDomain
                domFileLocation.AddType("xml")

                tmpParam1 = ApConfigGP.GetGPParameterFile(domFileLocation, tmpDsn, "icprexport_xmlpath", "Export Location for ICPR XML - Green and Ampt Parameters", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paras.Add(tmpParam1)
                ' A derived output that starts as False; Execute sets it to True only after every
                ' step has succeeded.
                tmpParam1 = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                paras.Add(tmpParam1)
                Return paras
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
                ' On any failure the exception is logged and the property returns Nothing instead
                ' of a partial array.
                ParameterInfo = Nothing
            Finally
                ' Forces a collection and waits for finalizers after every call, successful or
                ' not, so wrappers of objects released here are finalized before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, _
                             ByVal updateValues As Boolean, _
                             ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            ' The first validation uses the default parameters built by ParameterInfo, which also
            ' creates m_gpUtilities as a side effect.
            If Me.m_parameters Is Nothing Then Me.m_parameters = Me.ParameterInfo
            If updateValues Then
                ' When the framework asks for updates, m_parameters is replaced by the current
                ' values before InternalValidate compares against it.
                Call UpdateParameters(paramvalues, envMgr)
            End If
            ' If anything above throws, the exception is logged and returned as an error message.
            Validate = m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, updateValues, True, envMgr)

            ' Messages produced by validation are passed on for any tool-specific adjustment.
            Call UpdateMessages(paramvalues, envMgr, Validate)
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            ' Error code 2 is the same code this class uses for every error it reports.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function
    'execute
    Public Sub Execute(ByVal paramvalues As IArray, _
                       ByVal trackcancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, _
                       ByVal message As IGPMessages) Implements IGPFunction2.Execute
        ' bRevalidate records whether any input was replaced with a configured layer. tmpPrjFile
        ' receives error text from the helper calls, and any non-empty value aborts the run.
        Dim bRevalidate As Boolean = False
        Dim tmpApLayer As ApLayer
        Dim paramsFunc As String
        Dim tmpPrjFile As String
        Try
            ' Validation here neither updates values nor adds messages; its results are only used
            ' to find which of the first four inputs are invalid.
            Dim Messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            'needed for mgr parmas..
            'GetProgMgrInMap set m_processName
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then

                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Each of the first four inputs that failed validation is replaced by the layer
            ' registered in the configuration under the matching tag. This lets the tool run when
            ' the user leaves an input empty but the map already holds the configured layer.
            If Messages.GetMessage(0).IsError Then
                Dim in_layer As IGPParameter = paramvalues.Element(0)

                m_gpUtilities.UnpackGPValue(in_layer)

                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", paramsFunc, True, ApLayer.ApLayerType.APPolygonLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                ' Converts the configured layer into a GP value; paramsFunc is passed along
                ' exactly as GetApLayer left it.
                Dim pSubbasinLyr As IGPValue = ApConfigGP.GPValueFromApLayer(paramsFunc, tmpApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                ' Writes the configured layer into the parameter in place, so the later unpacking
                ' reads the replacement value.
                m_gpUtilities.PackGPValue(pSubbasinLyr, in_layer)
                bRevalidate = True
            End If

            If Messages.GetMessage(1).IsError Then
                Dim soil_landuse_precip_in_layer As IGPParameter = paramvalues.Element(1)

                m_gpUtilities.UnpackGPValue(soil_landuse_precip_in_layer)
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", paramsFunc, True, ApLayer.ApLayerType.APPolygonLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                Dim pSoilLanduseLayer As IGPValue = ApConfigGP.GPValueFromApLayer(paramsFunc, tmpApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pSoilLanduseLayer, soil_landuse_precip_in_layer)
                bRevalidate = True
            End If

            If Messages.GetMessage(2).IsError Then
                Dim soil_lookup_in_layer As IGPParameter = paramvalues.Element(2)
                m_gpUtilities.UnpackGPValue(soil_lookup_in_layer)

                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", paramsFunc, True, ApLayer.ApLayerType.APPolygonLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                Dim pSoilDefaultsLayer As IGPValue = ApConfigGP.GPValueFromApLayer(paramsFunc, tmpApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pSoilDefaultsLayer, soil_lookup_in_layer)
                bRevalidate = True
            End If

            If Messages.GetMessage(3).IsError Then
                Dim landuse_lookup_in_layer As IGPParameter = paramvalues.Element(3)

                m_gpUtilities.UnpackGPValue(landuse_lookup_in_layer)

                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", paramsFunc, True, ApLayer.ApLayerType.APPolygonLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNo, ApLayer.ApHas.ApHasNo, Nothing)
                Dim pLanduseDefaultsLayer As IGPValue = ApConfigGP.GPValueFromApLayer(paramsFunc, tmpApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pLanduseDefaultsLayer, landuse_lookup_in_layer)
                bRevalidate = True
            End If
            ' Validation runs again only if a value was replaced, so the error check below sees
            ' the repaired inputs.
            If bRevalidate Then Messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bExit As Boolean = False

            ' Only the subwatershed input is checked after the repair step; the other inputs
            ' continue even if they are still invalid.
            If Messages.GetMessage(0).IsError Then 'not defined properly
                message.AddError(2, "in_soil_landuse_features not defined properly.")
                bExit = True
            End If

            If bExit Then Return

            ' Each input is unpacked into its value. The tags below are paired with these values
            ' in the same order as the parameters.
            Dim in_layer2 As IGPParameter = paramvalues.Element(0)
            Dim in_subwatershed_features As IGPValue = m_gpUtilities.UnpackGPValue(in_layer2)

            Dim landuse_params As IGPParameter = paramvalues.Element(1)
            Dim in_soil_landuse_precip_features As IGPValue = m_gpUtilities.UnpackGPValue(landuse_params)

            Dim default_params As IGPParameter = paramvalues.Element(2)
            Dim in_soil_lookup_table As IGPValue = m_gpUtilities.UnpackGPValue(default_params)

            Dim landuse_def_params As IGPParameter = paramvalues.Element(3)
            Dim in_landuse_lookup_table As IGPValue = m_gpUtilities.UnpackGPValue(landuse_def_params)

            'set for missing GDB layers
            'GetProgMgrInMap set m_configNodeName,m_processName

            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then

                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' Maps each layer tag to the value the user supplied, so the resolver can match
            ' configuration layers to the chosen inputs.
            Dim paramVals As New Hashtable() 'determine which layers need to be added, then add them and repopulate gp tool
            Dim pApLayers As ApLayers = New ApLayers()
            Dim pAPLayer As ApLayer

            ' Each ApLayer lists its fields with ApFieldExist, declaring the fields the export
            ' expects. For example, SoilLUPrecipPoly must carry HYDROID, KEYFROM, SOILCODE and
            ' LANDUSECODE, which are the keys joining the polygons to subwatersheds and to both
            ' lookup tables.
            pAPLayer = pApLayers.Create("Subwatershed", True)
            With pAPLayer.Fields
                Dim pField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("NAME", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
            End With
            pApLayers.Add(pAPLayer, pAPLayer.TagName)
            ' Hashtable.Add throws on a duplicate key, so each tag may appear only once among the
            ' four layers.
            paramVals.Add(pAPLayer.TagName, in_subwatershed_features)

            pAPLayer = pApLayers.Create("SoilLUPrecipPoly", True)
            With pAPLayer.Fields
                Dim pField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("KEYFROM", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("SOILCODE", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("LANDUSECODE", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
            End With
            pApLayers.Add(pAPLayer, pAPLayer.TagName)
            paramVals.Add(pAPLayer.TagName, in_soil_landuse_precip_features)

            pAPLayer = pApLayers.Create("SoilLookup", True)
            With pAPLayer.Fields
                Dim pField As ApField = .Create("SOILCODE", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("KSAT", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("SOILSTORAGE", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("SOILSUCTION", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("POROSITY", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
            End With
            pApLayers.Add(pAPLayer, pAPLayer.TagName)
            paramVals.Add(pAPLayer.TagName, in_soil_lookup_table)

            pAPLayer = pApLayers.Create("LandUseLookup", True)
            With pAPLayer.Fields
                Dim pField As ApField = .Create("LANDUSECODE", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("PCTIMP", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
                pField = .Create("DCIA", ApField.ApFieldMustExist.ApFieldExist)
                .Add(pField, pField.TagName)
            End With
            pApLayers.Add(pAPLayer, pAPLayer.TagName)
            paramVals.Add(pAPLayer.TagName, in_landuse_lookup_table)
            Dim spatialRef As ISpatialReference = Nothing
            Dim existingProj As String = ""
            'FOR LANDUSE PARAMETER LOOKUP, MAY NEED TO POPULATE MISSING ApProgMgr.apLayer parameters
            ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, paramVals, tmpPrjFile, spatialRef, existingProj, False)
            ' A non-empty tmpPrjFile after layer resolution is reported as an error, and the run
            ' stops before any settings are written.
            If tmpPrjFile <> "" Then
                message.AddError(2, tmpPrjFile)
                Exit Sub
            End If

            ' Parameter 4 is the RAI folder. Its text is saved to the configuration even if the
            ' folder does not exist.
            Dim pinputTabParam As IGPParameter = paramvalues.Element(4)
            Dim pinputTabVal As IGPValue = m_gpUtilities.UnpackGPValue(pinputTabParam)
            Dim rasterFolder As String = pinputTabVal.GetAsText

            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectorySCurve", rasterFolder, "")

            Dim pControlFileParam As IGPParameter = paramvalues.Element(5)
            Dim pControlFileVal As IGPValue = m_gpUtilities.UnpackGPValue(pControlFileParam)

            ' Only the directory of the chosen output file is kept here. It is stored as
            ' XMLTargetDirectory and is also the folder for the temporary XML and the RAI copy.
            Dim pControlFile As New System.IO.FileInfo(pControlFileVal.GetAsText)
            Dim tmpXMLFolder As String = pControlFile.DirectoryName

            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", tmpXMLFolder, "")

            Dim tmpFolder As String
            ' RAI files are copied only when the source folder exists. They go to an RAI subfolder
            ' next to the output XML, which is created if missing.
            If System.IO.Directory.Exists(rasterFolder) Then
                tmpFolder = tmpXMLFolder & "\RAI"
                message.AddMessage("Copying RAI files to output location " & tmpFolder & "...")
                If Not System.IO.Directory.Exists(tmpFolder) Then
                    System.IO.Directory.CreateDirectory(tmpFolder)
                End If
                ' Copies files with the rai extension from the source folder into the new
                ' subfolder.
                ApConfigGP.CopyFiles(rasterFolder, tmpFolder, "rai")
            End If

            'create the icpr3 xml from GIS to icpr as gis2icprxml regardless of existing GDB
            'ALWAYS CREATE GIS2ICPRXML XML, allow existing GDB for target
            Dim tmpICPRXmlFile As String = "GIS2ICPRTmpFileGAParams.xml"
            Dim ctlFile As String
            ' The export control file is named in the configuration and resolved relative to the
            ' application folder.
            ctlFile = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "ICPRExportControlGAParams", "", "")
            ctlFile = ApConfig.AppPath() & ctlFile

            message.AddMessage("Exporting to XML...")
            ' Writes the geodatabase contents to the temporary file GIS2ICPRTmpFileGAParams.xml
            ' inside the output folder, following the control file.
            Call ApHydro.ArcHydroOp.ExportGDBToXML(ApConfigGP.ApProgMgrInMap, tmpXMLFolder, tmpICPRXmlFile, _
                                                      ctlFile, m_configNodeName, m_ahProjName, ApConfigBasic.ProgDebugLevel, _
                                                      trackcancel, message, tmpPrjFile)
            ' Export failures come back as text in tmpPrjFile, which ends the run before the
            ' temporary XML is opened.
            If tmpPrjFile <> "" Then
                message.AddError(2, tmpPrjFile)
                Exit Sub
            End If

            'MODIFY tmpICPRXmlFile with prj.xml
            tmpICPRXmlFile = tmpXMLFolder & "\" & tmpICPRXmlFile
            ' Reloads the temporary XML and appends a deep copy of the configuration's ApFunctions
            ' node under the document's last child. ImportNode is required because the node
            ' belongs to a different XmlDocument.
            Dim prjXmlDoc As New XmlDocument()
            prjXmlDoc.Load(tmpICPRXmlFile)
            Dim ndFuncClone As XmlNode = m_apProgMgr.XMLMgr.XMLDoc.SelectSingleNode("//" & m_configNodeName & "/ProgParams/ApFunctions").CloneNode(True)
            prjXmlDoc.LastChild.AppendChild(prjXmlDoc.ImportNode(ndFuncClone, True))
            prjXmlDoc.Save(tmpICPRXmlFile)

            'now convert ICPR XML's to GIS->ICPR
            Dim xmlSourceFile As String = pControlFile.FullName
            Dim xsltFile As String
            ' The XSLT file is also named in the configuration and resolved relative to the
            ' application folder.
            xsltFile = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "GWIS2ICPRXMLGAParams", "", "")
            xsltFile = ApConfig.AppPath() & xsltFile

            message.AddMessage("Transforming XML...")
            ' Passes the enriched temporary XML, the full path from parameter 5 and the XSLT file
            ' to the transform.
            Call ApHydro.ArcHydroOp.TransformXML(ApConfigGP.ApProgMgrInMap, tmpICPRXmlFile, xmlSourceFile, xsltFile, ApConfigBasic.ProgDebugLevel, _
                                                        trackcancel, message, tmpPrjFile)
            If tmpPrjFile <> "" Then
                message.AddError(2, tmpPrjFile)
                Exit Sub
            End If

            ' Index 6 is the derived completion flag; reaching this line means every earlier step
            ' succeeded.
            Dim in_getOutputParam As IGPParameter = paramvalues.Element(6)
            in_getOutputParam.Value.SetAsText("True")
        Catch ex As Exception
            ' Any exception becomes a tool error carrying the full exception text, and the flag
            ' stays False.
            message.AddError(2, ex.ToString())
            Return
        End Try

    End Sub

    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            ' Resolves the tool's name object through the function factory, using the same string
            ' as Name.
            Dim nmFact As IGPFunctionFactory = New AHGPFunctionFactory()
            FullName = nmFact.GetFunctionName("ExportToICPRGAParams")
        End Get
    End Property

    '' GetRenderer should always be set to Nothing.
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            ' CInt of 60060205 stays within the Integer range.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        ' Reports the tool as licensed unconditionally.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing leaves the framework's standard tool dialog in use.
            Return Nothing
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            ' Any exception raised while reading the messages is logged, not propagated.
            If Messages.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
    ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replaces the stored parameters with the caller's current values, so later
            ' InternalValidate calls in Validate and Execute check against what the user entered.
            Me.m_parameters = paramvalues
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

End Class
