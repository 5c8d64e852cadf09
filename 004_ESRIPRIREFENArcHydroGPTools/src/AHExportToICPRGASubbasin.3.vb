' Exports Green and Ampt soil and land-use parameters for subwatersheds to an XML file for ICPR,
' as an ArcGIS geoprocessing tool. ParameterInfo builds seven parameters: four input layers or
' tables whose defaults come from the Arc Hydro document's configuration, an RAI folder, the
' output XML file and a derived completion flag. Validate and Execute both run InternalValidate,
' put the configured default layer into any of the first four inputs that fail, and then validate
' again. Execute then resolves the inputs against templates of required fields and records the
' chosen folders in the configuration. It copies RAI files, exports the geodatabase to a temporary
' XML file, appends the configuration's ApFunctions block and transforms the result into the final
' file. ParameterInfo creates m_gpUtilities and loads m_apProgMgr, and Validate caches
' m_parameters, so the other members rely on those calls having run first.
Imports System.IO
Imports System.Runtime.InteropServices
Imports MSXML2

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing

Imports ApUniqueIDMgr
Imports ApFramework9
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The COM class, interface and event GUIDs plus the ProgId are how the geoprocessing framework
''' locates and creates this tool through COM.
''' </summary>
<ComClass("33028ea9-5ad4-4a7c-84ec-6afdd0e8d618", "572619d8-c7c4-4798-ab89-aa64d8841e5c", "27ec9c28-f47b-452a-bd52-bc01502dfba6"),
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHExportToICPRGASubbasin")>
Public Class AHExportToICPRGASubbasin
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    ''' <summary>
    ''' Used only to read the "ahdocument" and "ahprojectname" environment settings.
    ''' </summary>
    Dim m_geoProcessor As IGeoProcessor
    Dim m_ahdName As String
    Dim m_ahProjName As String
    Dim m_configNodeName As String
    ''' <summary>
    ''' Holds the configuration loaded from the Arc Hydro document; Execute replaces it with a
    ''' freshly loaded instance before writing settings back.
    ''' </summary>
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Cached parameter definitions, filled on the first Validate call and reused by Execute as the
    ''' schema for InternalValidate.
    ''' </summary>
    Dim m_parameters As IArray

    ''' <summary>
    ''' Created inside ParameterInfo, so Validate and Execute can only use it after the parameter
    ''' list has been built at least once.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Dim m_metaDataFile As String = "ExportToICPRGAParams_archydro.xml" 'name of the medata file for the class
    ''' <summary>
    ''' Returned by HelpContext as the topic inside the help file named by HelpFile.
    ''' </summary>
    Dim m_helpContextID As Long = 60060004

    Sub New()
        m_geoProcessor = New GeoProcessor()
    End Sub

    ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' FullName looks the tool up in the factory by this same string, so the two must stay
            ' identical.
            Name = "ExportToICPRGAParams"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            DisplayName = "Export to ICPR Green and Ampt Parameters"
        End Get
    End Property

    ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' Any failure while building parameters makes the property return Nothing rather than
            ' a partly filled array.
            Try
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array

                'test for configuration keyword
                If ApProgMgrInMap Is Nothing Then
                    ' Without a configuration manager in the map there is nothing to take defaults
                    ' from, so the tool exposes an empty parameter list.
                    Return [paramArray]
                End If

                Dim pAHProjName As String, pParam As IGPParameterEdit
                Dim pAHLayer As ApLayer
                'get the required ApLayers

                'get input polygon layer
                m_gpUtilities = New GPUtilities
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' The document path may be replaced here before it is loaded; LoadXml returns the
                ' configuration node name that every later lookup and save is keyed on.
                m_ahdName = CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", pAHProjName)
                ' The order of these four inputs is fixed: Validate and Execute address them as
                ' elements 0 to 3 and read validation messages 0 to 3 for them by position.
                pParam = GetGPParameterFromApLayer("", pAHLayer, "in_subwatershed_features", _
                                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam)

                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", pAHProjName)
                pParam = GetGPParameterFromApLayer("", pAHLayer, "in_soil_landuse_precip_features", _
                                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam)

                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", pAHProjName)
                pParam = GetGPParameterFromApLayer("", pAHLayer, "in_soil_lookup_table", _
                                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam)

                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", pAHProjName)
                pParam = GetGPParameterFromApLayer("", pAHLayer, "in_landuse_lookup_table", _
                                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam)

                Dim sDefault As String
                ' The default RAI folder is read from GreenAmptCalculation/RAIDirectorySCurve;
                ' Execute writes the chosen folder back to the same key, so the next run suggests
                ' it.
                sDefault = ApProgMgrInMap.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectorySCurve", "")
                pParam = GetGPParameterFolder(sDefault, "rai_path", "RAI Path - Green and Ampt Parameters", _
                                esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam)

                'ICPR Export XML path
                Dim sSuggest As String
                ' Suggests a file beside the project's raster location, e.g. location "D:\work"
                ' with project "P1" gives "D:\work\P1_ExportICPRGAParams.xml".
                sSuggest = m_apProgMgr.GetRasterLocation(m_configNodeName, "") _
                    & "\" & m_ahProjName & "_ExportICPRGAParams.xml"
                ' Restricting the file domain to the "xml" extension keeps the output picker to
                ' XML files.
                Dim xmlDomain As IGPFileDomain = New GPFileDomain
                xmlDomain.AddType("xml")
                pParam = GetGPParameterFile(xmlDomain, sSuggest, "icprexport_xmlpath", "Export Location for ICPR XML - Green and Ampt Parameters", _
                                esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pParam)

                'The output GP parameter
                pParam = GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", _
                                esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                [paramArray].Add(pParam)

                ParameterInfo = [paramArray]

            Catch ex As Exception
                ' The caller gets Nothing instead of an exception, and Validate then caches that
                ' value.
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            'get the full set of parameter from local variable
            'set default values
            'validate only through InternalValidate
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' The code reads message i as the status of parameter i, which is why errors on
            ' messages 0 to 3 are answered with the matching configured layer tag.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim bNeedUpdate As Boolean
            Dim pAHLayer As ApLayer, pGPValue, pDefaultGPValue As IGPValue
            Dim pParam As IGPParameter
            Dim pAHProjName As String

            Dim pMessage As IGPMessage
            pMessage = gpMessages.GetMessage(0)
            ' An invalid or empty subwatershed input is replaced by the layer mapped to
            ' "Subwatershed" in the configuration.
            If pMessage.IsError Then
                pParam = paramvalues.Element(0)
                pGPValue = m_gpUtilities.UnpackGPValue(pParam)
                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", pAHProjName)
                pDefaultGPValue = GPValueFromApLayer(pAHProjName, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pDefaultGPValue, pParam)
                bNeedUpdate = True
            End If

            pMessage = gpMessages.GetMessage(1)
            ' Same substitution for the combined soil, land-use and precipitation polygons.
            If pMessage.IsError Then
                pParam = paramvalues.Element(1)
                pGPValue = m_gpUtilities.UnpackGPValue(pParam)
                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", pAHProjName)
                pDefaultGPValue = GPValueFromApLayer(pAHProjName, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pDefaultGPValue, pParam)
                bNeedUpdate = True
            End If

            pMessage = gpMessages.GetMessage(2)
            ' Same substitution for the soil lookup table.
            If pMessage.IsError Then
                pParam = paramvalues.Element(2)
                pGPValue = m_gpUtilities.UnpackGPValue(pParam)
                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", pAHProjName)
                pDefaultGPValue = GPValueFromApLayer(pAHProjName, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pDefaultGPValue, pParam)
                bNeedUpdate = True
            End If

            pMessage = gpMessages.GetMessage(3)
            ' Same substitution for the land-use lookup table.
            If pMessage.IsError Then
                pParam = paramvalues.Element(3)
                pGPValue = m_gpUtilities.UnpackGPValue(pParam)
                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", pAHProjName)
                pDefaultGPValue = GPValueFromApLayer(pAHProjName, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pDefaultGPValue, pParam)
                bNeedUpdate = True
            End If

            If bNeedUpdate Then
                ' Validation runs again only when a default was packed in, so the returned
                ' messages describe the substituted values.
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            Return gpMessages

        Catch ex As Exception
            ' Errors during validation yield Nothing instead of raising.
            Validate = Nothing
        End Try
    End Function

    Sub Execute(ByVal paramvalues As IArray, _
                ByVal trackcancel As ITrackCancel, _
                ByVal envMgr As IGPEnvironmentManager, _
                ByVal message As IGPMessages) Implements IGPFunction.Execute

        Dim gpMessages As IGPMessages
        Try
            ' Unlike Validate, this pass does not update values or add messages to the caller; it
            ' only drives the default substitution below.
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bNeedUpdate As Boolean
            Dim pParam As IGPParameter, pGPValue, pDefaultGPValue As IGPValue
            Dim pAHLayer As ApLayer
            Dim pAHProjName As String

            Dim pMessage As IGPMessage
            pMessage = gpMessages.GetMessage(0)
            If pMessage.IsError Then
                pParam = paramvalues.Element(0)
                pGPValue = m_gpUtilities.UnpackGPValue(pParam)
                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", pAHProjName)
                pDefaultGPValue = GPValueFromApLayer(pAHProjName, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pDefaultGPValue, pParam)
                bNeedUpdate = True
            End If

            pMessage = gpMessages.GetMessage(1)
            If pMessage.IsError Then
                pParam = paramvalues.Element(1)
                pGPValue = m_gpUtilities.UnpackGPValue(pParam)
                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPrecipPoly", pAHProjName)
                pDefaultGPValue = GPValueFromApLayer(pAHProjName, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pDefaultGPValue, pParam)
                bNeedUpdate = True
            End If

            pMessage = gpMessages.GetMessage(2)
            If pMessage.IsError Then
                pParam = paramvalues.Element(2)
                pGPValue = m_gpUtilities.UnpackGPValue(pParam)
                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", pAHProjName)
                pDefaultGPValue = GPValueFromApLayer(pAHProjName, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pDefaultGPValue, pParam)
                bNeedUpdate = True
            End If

            pMessage = gpMessages.GetMessage(3)
            If pMessage.IsError Then
                pParam = paramvalues.Element(3)
                pGPValue = m_gpUtilities.UnpackGPValue(pParam)
                pAHLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", pAHProjName)
                pDefaultGPValue = GPValueFromApLayer(pAHProjName, pAHLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pDefaultGPValue, pParam)
                bNeedUpdate = True
            End If

            If bNeedUpdate Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' After substitution only the first input's status decides whether to stop; errors on
            ' the other inputs do not end the run here.
            bNeedUpdate = False
            pMessage = gpMessages.GetMessage(0)
            If pMessage.IsError Then
                message.AddError(2, "in_soil_landuse_features not defined properly.")
                bNeedUpdate = True
            End If

            If bNeedUpdate Then
                Return
            End If

            'get the parameter values, which may be needed outside of package message
            Dim pGPParam As IGPParameter
            Dim pSubVal, pLUSPVal, pSoilPTable, pLUPTable As IGPValue
            ' The four inputs are unpacked in their fixed order so each can be paired with its
            ' template layer below.
            pGPParam = paramvalues.Element(0)
            pSubVal = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPParam = paramvalues.Element(1)
            pLUSPVal = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPParam = paramvalues.Element(2)
            pSoilPTable = m_gpUtilities.UnpackGPValue(pGPParam)
            pGPParam = paramvalues.Element(3)
            pLUPTable = m_gpUtilities.UnpackGPValue(pGPParam)


            ' The environment and document are read again and loaded into a new manager, so the
            ' settings written below go into the instance saved at the end.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            ' Maps each template layer tag to the user's value; GetApLayersByGPValueCollection
            ' pairs them by that tag.
            Dim pColl As System.Collections.Hashtable = New Hashtable
            Dim pALayer As ApLayer
            Dim pFields As ApFields
            Dim pField As ApField
            'define icprga layer
            Dim pALayers As ApLayers = New ApLayers
            ' Each template lists the fields the export needs from that input: the subwatershed
            ' needs HydroID and Name.
            pALayer = pALayers.Create("Subwatershed", True)
            pFields = pALayer.Fields
            pField = pFields.Create("HydroID")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("Name")
            pFields.Add(pField, pField.TagName)
            pALayers.Add(pALayer, pALayer.TagName)
            pColl.Add(pALayer.TagName, pSubVal)

            'landuse layer
            pALayer = pALayers.Create("SoilLUPrecipPoly", True)
            pFields = pALayer.Fields
            pField = pFields.Create("HydroID")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("KeyFrom")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SoilCode")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("LandUseCode")
            pFields.Add(pField, pField.TagName)
            pALayers.Add(pALayer, pALayer.TagName)
            pColl.Add(pALayer.TagName, pLUSPVal)

            ' Soil lookup rows give saturated conductivity, storage, suction and porosity per
            ' SoilCode.
            pALayer = pALayers.Create("SoilLookup", True)
            pFields = pALayer.Fields
            pField = pFields.Create("SoilCode")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("KSat")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SoilStorage")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SoilSuction")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("Porosity")
            pFields.Add(pField, pField.TagName)
            pALayers.Add(pALayer, pALayer.TagName)
            pColl.Add(pALayer.TagName, pSoilPTable)

            ' Land-use lookup rows give impervious percentage and DCIA per LandUseCode.
            pALayer = pALayers.Create("LandUseLookup", True)
            pFields = pALayer.Fields
            pField = pFields.Create("LandUseCode")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("PctImp")
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DCIA")
            pFields.Add(pField, pField.TagName)
            pALayers.Add(pALayer, pALayer.TagName)
            pColl.Add(pALayer.TagName, pLUPTable)

            'get ApLayers
            Dim AHLayers As ApLayers
            Dim sError As String
            AHLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pALayers, pColl, sError)
            ' Any resolution error is reported and the run stops before any file or configuration
            ' is written.
            If Not (sError = "") Then
                message.AddError(2, sError)
                Return
            End If

            'ArcHydroTools will access project file and generate the results in geodatabase
            'Export geodatabase to individual xml files
            'ICPR4 import will access the xml files.
            'One extra step of transformation is required between export and import

            Dim sVal As String
            'get RAI files path
            pParam = paramvalues.Element(4)
            ' The RAI folder is stored in the freshly loaded configuration and, when present, in
            ' the map's manager too, so both agree.
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            sVal = pGPValue.GetAsText()
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectorySCurve", sVal)
            If Not (ApProgMgrInMap Is Nothing) Then
                ApProgMgrInMap.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "RAIDirectorySCurve", sVal)
            End If

            'get icpr xml file path
            pParam = paramvalues.Element(5)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim pFileInfo As System.IO.FileInfo
            ' FileInfo splits the output path; its directory becomes XMLTargetDirectory and holds
            ' every file written below.
            pFileInfo = New System.IO.FileInfo(pGPValue.GetAsText())
            Dim sXMLdir As String = pFileInfo.DirectoryName
            m_apProgMgr.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", sXMLdir)
            If Not (ApProgMgrInMap Is Nothing) Then
                ApProgMgrInMap.SetFunctionParam(m_configNodeName, "GreenAmptCalculation", "XMLTargetDirectory", sXMLdir)
            End If

            'Copy RAI files to xml file directory
            If Directory.Exists(sVal) Then
                Dim sRAIDir As String
                sRAIDir = sXMLdir & "\RAI"
                If Not Directory.Exists(sRAIDir) Then
                    Directory.CreateDirectory(sRAIDir)
                End If
                CopyFiles(sVal, sRAIDir, "rai")
            End If

            'Following code gets default xml file and export project to the xml file
            Dim sICPRXMLFile As String = "GIS2ICPRTmpFileGAParams.xml"
            ' The export control file path is stored in the configuration relative to the
            ' application folder, so the application path is prefixed.
            Dim sNodePath As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "ICPRExportControlGAParams")
            sNodePath = ApConfigBasic.getAppPath + sNodePath
            ArcHydroOp.ExportGDBToXML(ApProgMgrInMap, sXMLdir, sICPRXMLFile, sNodePath, m_configNodeName, m_ahProjName, m_apProgMgr.iProgDebug, trackcancel, message, sError)

            If Not (sError = "") Then
                message.AddError(2, sError)
                Return
            End If
            ' The export wrote the temporary file into the XML directory, so the bare name is
            ' widened to its full path for loading.
            sICPRXMLFile = sXMLdir & "\" & sICPRXMLFile

            'Following code copies <ApFunctions> block from GCM.xml to GIS2ICPR.xml which will be used for transformation.
            'ICPR ApFunction is different between GCM and ICPR programs
            Dim xmlDoc As DOMDocument
            xmlDoc = New DOMDocument
            xmlDoc.load(sICPRXMLFile)


            'get ApFunctions node from GCM.xml
            Dim xmlNode, xmlCloneNode As IXMLDOMNode
            xmlNode = m_apProgMgr.pXMLMgr.DOMDoc.selectSingleNode("//" & m_configNodeName & "/ProgParams/ApFunctions")
            ' A deep clone copies the whole ApFunctions subtree, leaving the configuration's own
            ' node in place for the save at the end.
            xmlCloneNode = xmlNode.cloneNode(True)

            'insert node in GIS2ICPR.xml
            xmlNode = xmlDoc.lastChild
            xmlNode.appendChild(xmlCloneNode)
            xmlDoc.save(sICPRXMLFile)

            'Do an additional XML translation to get input file for ICPR
            Dim sICPRExportXMLFile As String
            ' The final output goes to exactly the file the user chose; the stylesheet path again
            ' comes from the configuration relative to the application folder.
            sICPRExportXMLFile = pFileInfo.FullName
            sNodePath = m_apProgMgr.GetFunctionParam(m_configNodeName, "GreenAmptCalculation", "GWIS2ICPRXMLGAParams")
            sNodePath = ApConfigBasic.getAppPath + sNodePath
            ArcHydroOp.TransformXML(sICPRXMLFile, sICPRExportXMLFile, sNodePath, m_apProgMgr.iProgDebug, trackcancel, message, sError)
            If Not (sError = "") Then
                message.AddError(2, sError)
                Return
            End If
            ' Configuration changes are saved to the document only after a successful transform;
            ' any earlier return leaves the document file unchanged.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            'set output value
            pParam = paramvalues.Element(6)
            ' Marks the derived output so downstream models can tell the export finished.
            pParam.Value.SetAsText("True")

        Catch ex As Exception
            ' Any unexpected exception is reported as a tool error with its full text instead of
            ' escaping to the framework.
            message.AddError(2, ex.ToString())
        Finally

        End Try


    End Sub

    ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim nameObject As IGPFunctionFactory
            nameObject = New AHGPFunctionFactory
            ' Resolves this tool's name object through the factory, using the same string as Name.
            FullName = nameObject.GetFunctionName("ExportToICPRGAParams")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' The tool supplies no custom renderer for its outputs.
        GetRenderer = Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            ' Paired with HelpContext to open the tool's help topic.
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' No license check is made; the tool always reports itself as licensed.
        IsLicensed = True
    End Function

    ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing lets the framework use its default dialog.
            DialogCLSID = Nothing
        End Get
    End Property

End Class
