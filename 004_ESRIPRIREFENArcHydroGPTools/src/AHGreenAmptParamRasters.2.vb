' Defines a geoprocessing tool that reads a soil and land-use polygon layer, a soil lookup table,
' a land-use lookup table and an optional DEM, and passes them with six optional output rasters to
' ArcHydroOp.GreenAmptRasters. ParameterInfo builds ten parameters in a fixed order, and Validate
' and Execute read them back purely by position (0 to 2 inputs, 3 to 8 outputs, 9 the DEM), so
' that order must stay in step across all three. ParameterInfo sets the shared fields
' m_gpUtilities, m_apProgMgr, m_configNodeName and m_ahProjName, and Validate stores the
' definitions in m_parameters, so both must have run before Execute. When a required input or the
' DEM fails validation, Validate and Execute swap in the value of the matching configured layer
' and validate again. Execute then maps each layer tag to its value, resolves the set into layers,
' runs the computation and adds each named output raster to the map when the host allows.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils

''' <summary>
''' The three ComClass GUIDs are the class, interface and event identifiers that COM registration
''' records for this type, and the ProgId is the string name it can be created by; changing any of
''' them detaches existing registrations.
''' </summary>
<ComClass("ecf4ce3f-1475-46ee-a29e-53a431e13846", "6655d266-33d9-4fc8-b172-8c43ba96db04", "59488713-f0fa-4711-8ac5-c771a925f2a3"), _
 System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGreenAmptParamRasters")> _
Public Class AHGreenAmptParamRasters
    Implements IGPFunction


    ''' <summary>
    ''' Topic identifier inside the help file named by HelpFile; HelpContext hands it back as an
    ''' Integer, a range this value fits.
    ''' </summary>
    Private m_helpContextID As System.Int64 = 60060003
    ''' <summary>
    ''' Name of the tool's metadata document, handed out as is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "CreateGreenAmptParamRasters_archydro.xml"

#Region " Private Members"

    Private m_geoProcessor As IGeoProcessor2
    ''' <summary>
    ''' Created lazily in ParameterInfo only; Validate and Execute call it directly, so
    ''' ParameterInfo has to run before either of them.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
    ''' <summary>
    ''' Parameter definitions built by ParameterInfo, stored on the first Validate and handed to
    ''' every InternalValidate call in Validate and Execute as the definitions the incoming values
    ''' are checked against.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Progress manager that supplies the configured layers; both ParameterInfo and Execute take it
    ''' from the map when one is found there, or else create one and load it from the XML file.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap and to every GetApLayer call; it is assigned only when a new
    ''' manager loads the XML file, so a later lookup uses the node returned by the earlier load,
    ''' and the very first lookup gets Nothing.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Full path of the configuration file; ApConfig.appPath is joined to the file name with no
    ''' separator added, so that path has to end in one.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a manager is found in the map, from the name of the map element; when a new
    ''' manager is created it keeps its earlier value, which is Nothing on the first call.
    ''' </summary>
    Private m_ahProjName As String

#End Region


#Region " Constructor"

    ''' <summary>
    ''' The constructor creates only the geoprocessor; the utilities object and the progress manager
    ''' are set up later, in ParameterInfo.
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New GeoProcessorClass()
    End Sub

#End Region


#Region " IGPFunction Members"

    ''' <summary>
    ''' This string must stay equal to the one FullName passes to the function factory, since both
    ''' identify the same tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "CreateGreenAmptParamRasters"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Create Green and Ampt Parameter Rasters"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            ' The factory is asked for the function name registered under the same string Name
            ' returns, and the result is exposed as an IName.
            Dim myFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(myFactory.GetFunctionName("CreateGreenAmptParamRasters"), IName)
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing for every parameter leaves each parameter with no custom renderer.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    'Note: if none, return an empty string, but do not return Nothing
    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get

    End Property

    ''' <summary>
    ''' No license check is made, so the tool is never reported as unlicensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing  'use the default tool dialog
        End Get
    End Property

    ''' <summary>
    ''' Builds the ten parameter definitions, each from a layer definition the progress manager
    ''' holds under a tag, in the order later read by index: three required inputs, six optional
    ''' outputs, then the optional DEM.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try

                ' Only the first call creates the utilities object; later calls, and Validate and
                ' Execute, reuse it.
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If

                ' Looks for a manager already held in the map under the current configuration
                ' node; the fallback below loads the XML file into a fresh manager and keeps the
                ' node name that load returns.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    'create a new progress manager
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    'Tem Mdb Name from the toc name
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)


                End If

                'tag to retrieve
                Dim tagRet As String

                'parameter needed by the function
                Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                ' tagRet is handed to each GetApLayer call and then, for the outputs only, to
                ' GetGPParameterFromApLayer; the three inputs and the DEM pass an empty string in
                ' its place.
                Dim pApLayer As ApFramework9.ApLayer
                Dim pParam As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit

                'dialog UI variable
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPoly", tagRet, True)
                ' Each definition carries the parameter name given here, its direction and whether
                ' it is required or optional, and is appended so its position in pArray is its
                ' index.
                pParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_soil_landuse_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArray.Add(pParam)

                ' Index 1 here and index 2 below are the two lookup tables, also required inputs.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", tagRet, True)
                pParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_soil_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArray.Add(pParam)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", tagRet, True)
                pParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_landuse_lookup_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArray.Add(pParam)

                ' Indexes 3 to 8 are the six outputs, all optional, in the order DCIA, PctImp,
                ' KSat, SSt, SSu, Porosity; Validate and Execute assume exactly this order when
                ' they unpack them.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", tagRet, True)
                Dim pPvar As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                pPvar = ApConfigGPNoAHD.GetGPParameterFromApLayer(tagRet, pApLayer, "out_dcia_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional)
                pArray.Add(pPvar)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", tagRet, True)
                pPvar = ApConfigGPNoAHD.GetGPParameterFromApLayer(tagRet, pApLayer, "out_pctimp_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional)
                pArray.Add(pPvar)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", tagRet, True)
                pPvar = ApConfigGPNoAHD.GetGPParameterFromApLayer(tagRet, pApLayer, "out_ksat_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional)
                pArray.Add(pPvar)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", tagRet, True)
                pPvar = ApConfigGPNoAHD.GetGPParameterFromApLayer(tagRet, pApLayer, "out_sst_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional)
                pArray.Add(pPvar)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", tagRet, True)
                pPvar = ApConfigGPNoAHD.GetGPParameterFromApLayer(tagRet, pApLayer, "out_ssu_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional)
                pArray.Add(pPvar)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", tagRet, True)
                pPvar = ApConfigGPNoAHD.GetGPParameterFromApLayer(tagRet, pApLayer, "out_porosity_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeOptional)
                pArray.Add(pPvar)

                ' Index 9: the DEM, an optional input.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", tagRet, True)
                pParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' The configured value is cleared, so the DEM starts empty even when a DEM layer
                ' is configured; Validate and Execute fill it from the configuration only when its
                ' own validation message is an error.
                pParam.Value = Nothing
                pArray.Add(pParam)

                Return pArray
            Catch ex As Exception

                ' Any exception, including one from the configuration lookups, makes the property
                ' return Nothing instead of a partly filled list.
                Return Nothing
            Finally
                ' Runs whether the build succeeded or not: forces a full collection and waits for
                ' finalizers, so runtime wrappers around COM objects left by the locals above are
                ' finalized before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Checks the entered values, replaces failing required inputs and a failing DEM with
    ''' configured defaults, and then passes the output values through UpdateOutputProperties once
    ''' nothing is in error.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            ' The definitions are built once and kept, so later Validate calls and Execute check
            ' against the same array.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo()
            End If
            ' InternalValidate returns one message per parameter, in parameter order, which is
            ' what lets the checks below read message n for parameter n.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim bDefault As Boolean
            Dim tagRet As String
            Dim pApLayer As ApFramework9.ApLayer
            Dim tmpValue, defaultValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim param As ESRI.ArcGIS.Geoprocessing.IGPParameter

            Dim gpMessage As IGPMessage

            'check if the input soil LU polygon exists
            gpMessage = gpMessages.GetMessage(0)
            ' When the polygon layer's message is an error, its value is replaced by the one built
            ' from the SoilLUPoly layer in the configuration, and bDefault records that something
            ' was replaced.
            If gpMessage.IsError Then
                param = paramvalues.Element(0)
                tmpValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPoly", tagRet, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(tagRet, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                ' PackGPValue writes the default back into the same element of paramvalues, so the
                ' caller sees the substituted value.
                m_gpUtilities.PackGPValue(defaultValue, param)
                bDefault = True
            End If

            ' Same substitution for the soil lookup table, from the SoilLookup layer.
            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                param = paramvalues.Element(1)
                tmpValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", tagRet, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(tagRet, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultValue, param)
                bDefault = True
            End If

            ' And for the land-use lookup table, from the LandUseLookup layer.
            gpMessage = gpMessages.GetMessage(2)
            If gpMessage.IsError Then
                param = paramvalues.Element(2)
                tmpValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", tagRet, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(tagRet, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultValue, param)
                bDefault = True
            End If

            gpMessage = gpMessages.GetMessage(9) 'the Dem input is actually the 10th parameter; but it starts from index 0 so here is 9. same as below
            If gpMessage.IsError Then
                param = paramvalues.Element(9)
                tmpValue = m_gpUtilities.UnpackGPValue(param)
                ' Unlike ParameterInfo, which starts the DEM empty, this fills it from the
                ' configured DEM layer, but only after its own validation has failed.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", tagRet, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(tagRet, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultValue, param)
                bDefault = True
            End If

            ' The values changed, so validation runs again; without it the returned messages would
            ' still report errors for values that have since been replaced.
            If bDefault Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Outputs are only passed on once no message is at error severity, so a failing input
            ' never reaches UpdateOutputProperties.
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim workDir As IGPValue
                Dim inParam As IGPParameter
                ' The value of input 0 is the second argument given to UpdateOutputProperties for
                ' every output below.
                inParam = paramvalues.Element(0)
                'unpack if we can get the folder. 
                workDir = m_gpUtilities.UnpackGPValue(inParam)
                ' While input 0 is empty, every output is left exactly as entered.
                If (Not workDir.IsEmpty) Then
                    Dim outParam As IGPParameter
                    Dim outputValue As IGPValue
                    ' For each output from index 3 to 8 that has a value, UpdateOutputProperties
                    ' is called with the environment, input 0 and that value, which is then packed
                    ' back into the same parameter.
                    outParam = paramvalues.Element(3)
                    outputValue = m_gpUtilities.UnpackGPValue(outParam)
                    ' An output left empty is skipped, so it stays unset and optional.
                    If (Not outputValue.IsEmpty) Then
                        ApConfigGPNoAHD.UpdateOutputProperties(envMgr, workDir, outputValue)
                        m_gpUtilities.PackGPValue(outputValue, outParam)
                    End If
                    outParam = paramvalues.Element(4)
                    outputValue = m_gpUtilities.UnpackGPValue(outParam)
                    If (Not outputValue.IsEmpty) Then
                        ApConfigGPNoAHD.UpdateOutputProperties(envMgr, workDir, outputValue)
                        m_gpUtilities.PackGPValue(outputValue, outParam)
                    End If

                    ' Indexes 5 to 8 follow the same pattern for the KSat, SSt, SSu and Porosity
                    ' outputs.
                    outParam = paramvalues.Element(5)
                    outputValue = m_gpUtilities.UnpackGPValue(outParam)
                    If (Not outputValue.IsEmpty) Then
                        ApConfigGPNoAHD.UpdateOutputProperties(envMgr, workDir, outputValue)
                        m_gpUtilities.PackGPValue(outputValue, outParam)
                    End If

                    outParam = paramvalues.Element(6)
                    outputValue = m_gpUtilities.UnpackGPValue(outParam)
                    If (Not outputValue.IsEmpty) Then
                        ApConfigGPNoAHD.UpdateOutputProperties(envMgr, workDir, outputValue)
                        m_gpUtilities.PackGPValue(outputValue, outParam)
                    End If

                    outParam = paramvalues.Element(7)
                    outputValue = m_gpUtilities.UnpackGPValue(outParam)
                    If (Not outputValue.IsEmpty) Then
                        ApConfigGPNoAHD.UpdateOutputProperties(envMgr, workDir, outputValue)
                        m_gpUtilities.PackGPValue(outputValue, outParam)
                    End If

                    outParam = paramvalues.Element(8)
                    outputValue = m_gpUtilities.UnpackGPValue(outParam)
                    If (Not outputValue.IsEmpty) Then
                        ApConfigGPNoAHD.UpdateOutputProperties(envMgr, workDir, outputValue)
                        m_gpUtilities.PackGPValue(outputValue, outParam)
                    End If
                End If
            End If

            ' When nothing was substituted this is the first validation's result; otherwise it is
            ' the result of the second pass.
            Return gpMessages
        Catch ex As Exception

            ' On an exception, Validate returns a single error message with its full text.
            Dim errMessages As IGPMessages = New GPMessagesClass()
            ' Code 2 is the same error code Execute attaches to its own failures.
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Re-checks the values with the same default substitution as Validate, resolves inputs and
    ''' outputs into configured layers, runs GreenAmptRasters and adds the named outputs to the map;
    ''' each failure is reported through message rather than thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            ' Both flags are False here, whereas Validate passes True for them.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim gpMessage As IGPMessage
            Dim bDefault As Boolean
            Dim tagRet As String
            Dim pApLayer As ApFramework9.ApLayer
            Dim tmpValue, defaultValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim param As ESRI.ArcGIS.Geoprocessing.IGPParameter

            'We throw the flag to exit if we just want to validate, 
            'but stil have to resolve the TOC output
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Raising bDefault on any error, not only on the four parameters checked below,
                ' guarantees a second validation pass before the run decides whether to stop.
                bDefault = True
            End If

            'check if the input soil LU polygon exists
            gpMessage = gpMessages.GetMessage(0)
            ' Inputs 0, 1 and 2 and the DEM at 9 get the same default substitution as in Validate,
            ' so a value that failed there is replaced here too.
            If gpMessage.IsError Then
                param = paramvalues.Element(0)
                tmpValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLUPoly", tagRet, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(tagRet, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultValue, param)
                bDefault = True
            End If

            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                param = paramvalues.Element(1)
                tmpValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SoilLookup", tagRet, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(tagRet, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultValue, param)
                bDefault = True
            End If

            gpMessage = gpMessages.GetMessage(2)
            If gpMessage.IsError Then
                param = paramvalues.Element(2)
                tmpValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LandUseLookup", tagRet, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(tagRet, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultValue, param)
                bDefault = True
            End If

            gpMessage = gpMessages.GetMessage(9)
            If gpMessage.IsError Then
                param = paramvalues.Element(9)
                tmpValue = m_gpUtilities.UnpackGPValue(param)
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", tagRet, True)
                defaultValue = ApConfigGPNoAHD.GPValueFromApLayer(tagRet, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(defaultValue, param)
                bDefault = True
            End If

            If bDefault Then
                ' Second pass over the substituted values; its messages replace the first ones and
                ' decide whether the run stops below.
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' This is the only stop for invalid input. Errors that remain after defaults were
            ' substituted and re-validated end the run without a message of its own; the
            ' validation messages, added to the caller's messages, carry the reason.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddMessages(gpMessages)
                Exit Sub
            End If

            'Get parameter values
            Dim pSoilPolyGrid, pSoilLookupGrid, pLuLookup As IGPValue
            Dim pDem, pKSatGrid As IGPValue
            Dim pDciaGrid As IGPValue

            ' Values are unpacked by position: 0 to 2 are the inputs, 3 is DCIA, 4 PctImp, 5 KSat,
            ' 6 SSt, 7 SSu, 8 Porosity and 9 the DEM; the output parameter objects are kept too,
            ' because their values are replaced after the run.
            param = paramvalues.Element(0)
            pSoilPolyGrid = m_gpUtilities.UnpackGPValue(param)
            param = paramvalues.Element(1)
            pSoilLookupGrid = m_gpUtilities.UnpackGPValue(param)
            param = paramvalues.Element(2)
            pLuLookup = m_gpUtilities.UnpackGPValue(param)
            Dim pPCTImpGridParam As IGPParameter
            Dim pPCTImpGridValue As IGPValue
            param = paramvalues.Element(3)
            Dim pDCIAGridParam As IGPParameter
            Dim pKSatGridParam As IGPParameter

            pDCIAGridParam = param
            pDciaGrid = m_gpUtilities.UnpackGPValue(pDCIAGridParam)

            param = paramvalues.Element(4)
            pPCTImpGridValue = m_gpUtilities.UnpackGPValue(param)
            pPCTImpGridParam = param

            Dim pSStGridParam As IGPParameter
            Dim pSStGridValue As IGPValue
            param = paramvalues.Element(5)
            pKSatGridParam = param
            pKSatGrid = m_gpUtilities.UnpackGPValue(pKSatGridParam)

            Dim pSSuGridParam As IGPParameter
            Dim pSSuGridValue As IGPValue
            Dim pPorosityGridParam As IGPParameter
            Dim pPorosityGridValue As IGPValue

            pSStGridParam = paramvalues.Element(6)
            pSStGridValue = m_gpUtilities.UnpackGPValue(pSStGridParam)
            pSSuGridParam = paramvalues.Element(7)
            pSSuGridValue = m_gpUtilities.UnpackGPValue(pSSuGridParam)
            pPorosityGridParam = paramvalues.Element(8)
            pPorosityGridValue = m_gpUtilities.UnpackGPValue(pPorosityGridParam)
            param = paramvalues.Element(9)
            pDem = m_gpUtilities.UnpackGPValue(param)

            'Create a new project manager. 
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' Same fallback as ParameterInfo: a fresh manager loads the XML file and supplies the
            ' node name, while a manager found in the map supplies the project name instead.
            If (m_apProgMgr Is Nothing) Then
                'create a new progress manager
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else

                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

            End If


            ' apUsedLayers describes each layer the operation needs by tag, and collectionValue
            ' maps the same tags to the values unpacked above; Hashtable.Add throws on a repeated
            ' key, so every tag must appear once.
            Dim apUsedLayers As ApFramework9.ApLayers
            'used to pass data between controls
            Dim collectionValue As New Hashtable

            'Add used layers
            apUsedLayers = New ApFramework9.ApLayers
            Dim pApFields As ApFramework9.ApFields
            Dim apField As ApFramework9.ApField

            ' Each input layer is created with True as its second argument, while the six outputs
            ' below use False; the geometry and feature type arguments are the same for all nine.
            pApLayer = apUsedLayers.Create("SoilLUPoly", True, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            pApFields = pApLayer.Fields
            ' Fields are declared by name with apFldExists, so the polygon layer is described as
            ' carrying SOILCODE and LANDUSECODE; each field is stored under its own tag name.
            apField = pApFields.Create("SOILCODE", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)
            apField = pApFields.Create("LANDUSECODE", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)
            'add the layers to the layers
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            ' Example: the tag SoilLUPoly is mapped to the value from parameter 0, the same tag
            ' ParameterInfo and Validate used for this input.
            collectionValue.Add(pApLayer.TagName, pSoilPolyGrid) 'grid value to pass

            ' The soil lookup table declares SOILCODE, also declared on the polygon layer, plus
            ' KSAT, SOILSTORAGE, SOILSUCTION and POROSITY.
            pApLayer = apUsedLayers.Create("SoilLookup", True, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            pApFields = pApLayer.Fields
            apField = pApFields.Create("SOILCODE", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)
            apField = pApFields.Create("KSAT", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)
            apField = pApFields.Create("SOILSTORAGE", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)
            apField = pApFields.Create("SOILSUCTION", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)
            apField = pApFields.Create("POROSITY", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)

            'add the layers to the layers
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            collectionValue.Add(pApLayer.TagName, pSoilLookupGrid)

            ' The land-use lookup table declares LANDUSECODE, also declared on the polygon layer,
            ' plus PCTIMP and DCIA.
            pApLayer = apUsedLayers.Create("LandUseLookup", True, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            pApFields = pApLayer.Fields
            apField = pApFields.Create("LANDUSECODE", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)
            apField = pApFields.Create("PCTIMP", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)
            apField = pApFields.Create("DCIA", ApFramework9.ApFieldMustExist.apFldExists, esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)
            pApFields.add(apField, apField.TagName)
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            collectionValue.Add(pApLayer.TagName, pLuLookup)

            'add DEM
            pApLayer = apUsedLayers.Create("DEM", True, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            collectionValue.Add(pApLayer.TagName, pDem)


            ' The six outputs follow, each mapped to its parameter value even when that value is
            ' empty; the map step at the end only acts on those with a value.
            pApLayer = apUsedLayers.Create("KSatGrid", False, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            collectionValue.Add(pApLayer.TagName, pKSatGrid)

            pApLayer = apUsedLayers.Create("SStGrid", False, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            collectionValue.Add(pApLayer.TagName, pSStGridValue)

            pApLayer = apUsedLayers.Create("SSuGrid", False, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            collectionValue.Add(pApLayer.TagName, pSSuGridValue)

            pApLayer = apUsedLayers.Create("PorosityGrid", False, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            collectionValue.Add(pApLayer.TagName, pPorosityGridValue)

            pApLayer = apUsedLayers.Create("DCIAGrid", False, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            collectionValue.Add(pApLayer.TagName, pDciaGrid)

            pApLayer = apUsedLayers.Create("PctImpGrid", False, ApFramework9.ApLayerType.apPolygonLayer, ApFramework9.ApLayerCreation.apCreated, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasDefaultGeodatabase, ApFramework9.ApHas.apHasDefaultGeodatabase, "", True)
            apUsedLayers.add(pApLayer, pApLayer.TagName)
            collectionValue.Add(pApLayer.TagName, pPCTImpGridValue)

            'now check if the same layers have been used before
            Dim pOutputLayers As ApFramework9.ApLayers

            Dim sMessage As String
            ' Resolves the declared layers against the configuration using the mapped values; a
            ' non-empty sMessage is reported as an error and stops the run before any computation.
            pOutputLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apUsedLayers, collectionValue, sMessage, Nothing)

            If sMessage <> "" Then
                message.AddError(2, sMessage)
                Exit Sub
            End If

            ' sMessage is empty at this point, since the check above exits otherwise, so any text
            ' it carries afterwards comes from GreenAmptRasters; trackcancel and the message list
            ' are handed on with the resolved layers.
            ArcHydroOp.GreenAmptRasters(pOutputLayers, 0, trackcancel, message, sMessage)

            If sMessage <> "" Then
                message.AddError(2, sMessage)
                Exit Sub
            End If

            ' pFullPath is only passed into GetApLayerFullPath; the path used below is that call's
            ' return value.
            Dim pFullPath As String

            ' Outputs are added to the map only when the utilities report that adding is possible.
            If m_gpUtilities.CanAddToMap Then
                Dim sFullPath As String

                'Create the TOC for output
                If pKSatGrid.IsEmpty = False Then
                    pApLayer = pOutputLayers.GetApLayerByTagName("KSatGrid")
                    sFullPath = ApConfigGPNoAHD.GetApLayerFullPath(pApLayer, pFullPath)
                    pKSatGrid = m_gpUtilities.CreateParameterValue(sFullPath, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pKSatGrid, pKSatGridParam)
                    'Assign source name
                    m_gpUtilities.AddToMap(pKSatGrid, pApLayer.Name, False, Nothing)
                    ' Setting the text after packing and adding keeps the parameter's value equal
                    ' to the path given to the map.
                    pKSatGridParam.Value.SetAsText(sFullPath)
                End If


                ' The same steps for SSt, SSu and Porosity follow, each looked up under its own
                ' tag.
                If pSStGridValue.IsEmpty = False Then
                    pApLayer = pOutputLayers.GetApLayerByTagName("SStGrid")
                    sFullPath = ApConfigGPNoAHD.GetApLayerFullPath(pApLayer, pFullPath)
                    pSStGridValue = m_gpUtilities.CreateParameterValue(sFullPath, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pSStGridValue, pSStGridParam)
                    'Assign resultGrid name
                    m_gpUtilities.AddToMap(pSStGridValue, pApLayer.Name, False, Nothing)
                    pSStGridParam.Value.SetAsText(sFullPath)
                End If

                If pSSuGridValue.IsEmpty = False Then
                    pApLayer = pOutputLayers.GetApLayerByTagName("SSuGrid")
                    sFullPath = ApConfigGPNoAHD.GetApLayerFullPath(pApLayer, pFullPath)
                    pSSuGridValue = m_gpUtilities.CreateParameterValue(sFullPath, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pSSuGridValue, pSSuGridParam)
                    'Assign resultGrid name
                    m_gpUtilities.AddToMap(pSSuGridValue, pApLayer.Name, False, Nothing)
                    pSSuGridParam.Value.SetAsText(sFullPath)
                End If

                If pPorosityGridValue.IsEmpty = False Then
                    pApLayer = pOutputLayers.GetApLayerByTagName("PorosityGrid")
                    sFullPath = ApConfigGPNoAHD.GetApLayerFullPath(pApLayer, pFullPath)
                    pPorosityGridValue = m_gpUtilities.CreateParameterValue(sFullPath, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pPorosityGridValue, pPorosityGridParam)
                    'Assign resultGrid name
                    m_gpUtilities.AddToMap(pPorosityGridValue, pApLayer.Name, False, Nothing)
                    pPorosityGridParam.Value.SetAsText(sFullPath)
                End If

                ' PctImp and DCIA complete the six outputs in the same steps.
                If pPCTImpGridValue.IsEmpty = False Then
                    pApLayer = pOutputLayers.GetApLayerByTagName("PctImpGrid")
                    sFullPath = ApConfigGPNoAHD.GetApLayerFullPath(pApLayer, pFullPath)
                    pPCTImpGridValue = m_gpUtilities.CreateParameterValue(sFullPath, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pPCTImpGridValue, pPCTImpGridParam)
                    'Assign resultGrid name
                    m_gpUtilities.AddToMap(pPCTImpGridValue, pApLayer.Name, False, Nothing)
                    pPCTImpGridParam.Value.SetAsText(sFullPath)
                End If

                If pDciaGrid.IsEmpty = False Then
                    pApLayer = pOutputLayers.GetApLayerByTagName("DCIAGrid")
                    sFullPath = ApConfigGPNoAHD.GetApLayerFullPath(pApLayer, pFullPath)
                    pDciaGrid = m_gpUtilities.CreateParameterValue(sFullPath, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pDciaGrid, pDCIAGridParam)
                    'Assign resultGrid name
                    m_gpUtilities.AddToMap(pDciaGrid, pApLayer.Name, False, Nothing)
                    pDCIAGridParam.Value.SetAsText(sFullPath)
                End If
            End If
        Catch ex As Exception
            ' Any exception ends the run with its full text as a code 2 error in the caller's
            ' message list; nothing is rethrown.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

#End Region


End Class
