' Implements the Arc Hydro "Terrain Profile" geoprocessing tool, which turns each unprocessed
' input profile polyline into Z- and M-aware profile polylines, an HTML-style table file and a
' chart image. ParameterInfo builds the parameter list from the Ap framework layer definitions and
' stores the layer set and the output parameter positions in fields. Validate caches that list,
' and Execute depends on those same fields, so ParameterInfo must have run on this instance before
' Execute. Execute resolves the parameter values into framework layers and hands them to the
' shared DoZProfileR, which does the per-line profiling, writing and charting. Execute then adds
' the output feature class to the map when allowed.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System
Imports System.Text

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geometry
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Carto

Public Class AHTerrainProfile
    Implements IGPFunction2


    ''' <summary>
    ''' Metadata file name reported through MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "TerrainProfile_archydro.xml"
    ''' <summary>
    ''' Help topic id; HelpContext narrows it from Long to Integer on return.
    ''' </summary>
    Private m_helpContextID As Long = 60050011
    ''' <summary>
    ''' Created lazily in ParameterInfo and then used by Validate and Execute for packing, unpacking
    ''' and validating values.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter list cached by Validate; it stays Nothing, and is rebuilt on the next call, while
    ''' ParameterInfo keeps failing.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Framework manager found in the map, or a new one loaded from ArcHydroTools.xml when the map
    ''' has none.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Config node name; ParameterInfo passes it while still unset, and Execute later overwrites it
    ''' with the node of the chosen configuration file.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of the jpg, xml and configuration-file parameters in the value array; they are set
    ''' by ParameterInfo from the layer count.
    ''' </summary>
    Private m_OutJpgIndex As Integer
    Private m_OutXMLIndex As Integer
    Private m_xmlconfigfileIndex As Integer
    Private mXMLFileName As String
    Private Shared i As Integer

    ''' <summary>
    ''' Layer definitions built in ParameterInfo and read again in Execute, so both calls work on
    ''' the same instance's set.
    ''' </summary>
    Private cApLayers As ApLayers
    ''' <summary>
    ''' True when the framework came from the open map; Execute only echoes it in debug messages.
    ''' </summary>
    Private bApFrameworkInMap As Boolean
    ''' <summary>
    ''' Name object obtained from the tool's function factory; any exception is swallowed and the
    ''' property then returns Nothing.
    ''' </summary>
    ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            Try
                Dim nameProvider As IGPFunctionFactory = New AHGPFunctionFactory
                Return nameProvider.GetFunctionName("TerrainProfile")
            Catch
            End Try
        End Get
    End Property
    Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function
    Function GetRenderer(ByVal gpParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

    End Function

    ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property
    ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    Function IsLicensed1() As Boolean

    End Function
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function
    ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Name = "TerrainProfile"
        End Get
    End Property
    ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            DisplayName = "Terrain Profile"
        End Get
    End Property
    ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property


    'Purpose get the parameters
    ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Dim layerName As String
            Dim appath As String
            Dim pargQMEPackname As GPParameter
            Dim cApLayer As ApLayer
            Dim outParam As IGPParameterEdit3

            Dim pargRecordSet As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3

            Dim workingParamArray As IArray = New ArrayClass

            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' Reuses a framework manager already held by the map; only then is there a project
                ' name from the map element.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' With no framework in the map, a fresh manager loads ArcHydroTools.xml from the
                ' application path and the shared flag records that it was newly created;
                ' m_ahProjName stays unset on this path.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    ApConfigGP.NewlyCreatedApFramework = True
                    bApFrameworkInMap = False
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    bApFrameworkInMap = True
                End If
                ' Reads the layer definitions under the TerrainProfile function's TargetLayers
                ' node of the configuration.
                Dim ahNode As Xml.XmlNode = m_apProgMgr.GetFunctionParamNode(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TerrainProfile[@TagName='TerrainProfile']", "ApLayers[@TagName='TargetLayers']", "", "")
                If ahNode IsNot Nothing Then
                    cApLayers = m_apProgMgr.GetApLayers(ahNode, "TagName")
                End If
                ' When the configuration supplies no layers, two polyline layers are defined in
                ' code: a 2D input line and an output line with both M and Z.
                If cApLayers Is Nothing OrElse cApLayers.Count = 0 Then

                    cApLayers = New ApLayers


                    cApLayer = New ApLayer With {
                     .Name = "ProfileLineIn",
                     .ForInput = True,
                     .LayerType = ApLayer.ApLayerType.eModelBasinLayer,
                     .CanCreate = ApLayer.ApLayerCreation.eCreateNotExist + ApLayer.ApLayerCreation.eCreateNotMustExist + ApLayer.ApLayerCreation.eCreateAppendToOutput,
                     .FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple,
                     .ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline,
                     .HasM = ApLayer.ApHas.eHasNo,
                     .HasZ = ApLayer.ApHas.eHasNo
                  }
                    cApLayers.Add(cApLayer, cApLayer.TagName)
                    cApLayer = New ApLayer With {
                    .Name = "ProfileLineOut",
                    .ForInput = True,
                    .LayerType = ApLayer.ApLayerType.eModelBasinLayer,
                    .CanCreate = ApLayer.ApLayerCreation.eCreateNotExist + ApLayer.ApLayerCreation.eCreateNotMustExist + ApLayer.ApLayerCreation.eCreateAppendToOutput,
                    .FeatureType = ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple,
                    .ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline,
                    .HasM = ApLayer.ApHas.eHasYes,
                    .HasZ = ApLayer.ApHas.eHasYes
                  }
                    cApLayers.Add(cApLayer, cApLayer.TagName)
                End If
                ' Whatever their source, the input line gets position 0 and the output line
                ' position 1. Both tags must exist in the set, because a missing one gives Nothing
                ' here.
                cApLayer = cApLayers.GetApLayerByTagName("ProfileLineIn")
                cApLayer.ForInput = True
                cApLayer.Index = 0

                cApLayer = cApLayers.GetApLayerByTagName("ProfileLineOut")
                cApLayer.ForInput = False
                cApLayer.Index = 1


                Dim pApLayer As ApLayer
                Dim pApLayerInMap As ApLayer

                ' Each definition is matched against a layer already configured in the map. When
                ' there is none, the definition itself is used; otherwise the map layer takes over
                ' the definition's position and direction.
                For Each pApLayer In cApLayers.Values
                    pApLayerInMap = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, layerName,
                             True, ApLayer.ApLayerType.eDefaultDataLayer, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ApLayer.ApHas.eHasNo, ApLayer.ApHas.eHasNo, Nothing)
                    If pApLayerInMap Is Nothing Then
                        pApLayerInMap = pApLayer

                    Else
                        pApLayerInMap.Index = pApLayer.Index
                    End If

                    pApLayerInMap.ForInput = pApLayer.ForInput
                    ' Output branch: the layer may only be appended to, and it must carry
                    ' DATECREATED (date) and LINEDESC (string), which DoZProfileR fills for every
                    ' feature it creates.
                    If pApLayer.ForInput = False Then
                        pApLayerInMap.CanCreate = ApLayer.ApLayerCreation.eCreateAppendToOutput
                        Dim appFieldList As ApFields
                        Dim appField As ApField
                        appFieldList = pApLayerInMap.Fields
                        appField = appFieldList.GetApFieldByTagName("DATECREATED")
                        If appField Is Nothing Then
                            appField = appFieldList.Create("DATECREATED", ApField.ApFieldMustExist.eMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate)
                            appFieldList.Add(appField, appField.Name)
                        End If
                        If appField IsNot Nothing Then appField.MustExist = ApField.ApFieldMustExist.eMustExist



                        appField = appFieldList.GetApFieldByTagName("LINEDESC")
                        If appField Is Nothing Then
                            appField = appFieldList.Create("LINEDESC", ApField.ApFieldMustExist.eMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                            appFieldList.Add(appField, appField.Name)
                        End If
                        If appField IsNot Nothing Then appField.MustExist = ApField.ApFieldMustExist.eMustExist

                        ' Copies the creation mode and field list back into the definition,
                        ' because Execute and DoZProfileR work from cApLayers rather than from the
                        ' map layer.
                        pApLayer.CanCreate = pApLayerInMap.CanCreate
                        pApLayer.Fields = pApLayerInMap.Fields

                        pargQMEPackname = ApConfigGP.GetGPParameterFromApLayer(layerName, pApLayerInMap, pApLayerInMap.TagName, esriGPParameterType.esriGPParameterTypeRequired)
                    Else
                        ' Input branch: requires the integer ISDONE field, which DoZProfileR uses
                        ' to select lines and then sets to 1 once a line is profiled.
                        Dim appFieldList As ApFields
                        Dim appField As ApField
                        appFieldList = pApLayerInMap.Fields
                        appField = appFieldList.GetApFieldByTagName("ISDONE")
                        If appField Is Nothing Then
                            appField = appFieldList.Create("ISDONE", ApField.ApFieldMustExist.eMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                            appFieldList.Add(appField, appField.Name)
                        Else
                            appField.MustExist = ApField.ApFieldMustExist.eMustExist
                        End If
                        pargQMEPackname = ApConfigGP.GetGPParameterFromApLayer("", pApLayerInMap, pApLayerInMap.TagName, esriGPParameterType.esriGPParameterTypeRequired)
                    End If


                    pargRecordSet = pargQMEPackname


                    workingParamArray.Add(pargRecordSet)
                Next

                outParam = New GPParameterClass
                Dim fileDomain As IGPFileDomain = New GPFileDomainClass
                fileDomain.AddType("jpg")
                fileDomain.AddType("png")
                outParam = ApConfigGP.GetGPParameterFile(fileDomain, "", "outjpg", "Output jpg File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                workingParamArray.Add(outParam)
                ' With the two default layers the jpg output is element 2, the xml output element
                ' 3 and the configuration file element 4. Each extra configured layer shifts all
                ' three by one.
                m_OutJpgIndex = cApLayers.Count
                Dim fileDomainXML As IGPFileDomain = New GPFileDomainClass
                fileDomainXML.AddType("xml")

                outParam = ApConfigGP.GetGPParameterFile(fileDomainXML, "", "outxml", "Output xml File", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)

                workingParamArray.Add(outParam)

                m_OutXMLIndex = cApLayers.Count() + 1


                Dim fileDomainConfigXML As IGPFileDomain = New GPFileDomainClass
                fileDomainConfigXML.AddType("xml")


                Dim pconfigXMLFileParam As IGPParameter = CType(ApConfigGP.GetGPParameterFile(fileDomainConfigXML, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional), IGPParameter)
                workingParamArray.Add(pconfigXMLFileParam)
                m_xmlconfigfileIndex = cApLayers.Count() + 2

                ParameterInfo = workingParamArray

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
                ParameterInfo = Nothing
            Finally

                ' Runs on both paths; it forces a collection and waits for finalizers, so objects
                ' left unreferenced by the framework lookups above are finalized before the
                ' property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property


    Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
    ''' <summary>
    ''' The parameter list is built once and cached in m_parameters. If an exception occurs, it
    ''' is logged and the function returns it as an error message.
    ''' </summary>
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            If (updateValues = True) Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' Validation compares the supplied values against the cached parameter definitions;
            ' UpdateMessages then receives the resulting messages.
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, pMessages)
            Return pMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try


    End Function

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            ' Casts the message list to IGPMessage and discards the IsError result; a failing cast
            ' is only logged and never reaches the caller.
            Call CType(Messages, IGPMessage).IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

    End Sub

    Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    ''' <summary>
    ''' Reads the configuration choice, resolves layer parameter values into framework layers, runs
    ''' the profile and publishes the output layer. Errors are reported as message -422 rather than
    ''' raised.
    ''' </summary>
    Sub Execute(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim nCategories As Integer = 0
        Dim nValues As Integer = 0
        Dim strErrorMessage As String = ""
        Dim returnValue As Integer = 0
        Dim strValue As String
        Dim bminmax As Boolean = True
        Dim distance As Double = 0


        Dim valFiIn As IGPValue
        Dim pgpParameter As IGPParameter
        Dim pApLayer As ApLayer

        Dim spatialref As ISpatialReference = Nothing
        Dim pApLayerList As ApLayers
        Dim strMessage As String = ""
        Dim outGPParam As IGPParameter = Nothing
        Dim localDebugLevel As Integer = 0
        Dim localXMLStr As String = ""
        Dim configNodeName As String
        Dim mHUCIndexes As String
        Dim MapUnits As String
        Dim pParamQMELayerName As IGPParameter
        Dim pparamValueQMELayerName As IGPValue
        Dim pAplayerQMELayerName As ApLayer
        Try

            Dim strAppFrameworkXML As String
            ' The optional configuration-file parameter selects the XML file; an empty value falls
            ' back to ArcHydroTools.xml.
            pParamQMELayerName = paramvalues.Element(m_xmlconfigfileIndex)
            pparamValueQMELayerName = m_gpUtilities.UnpackGPValue(pParamQMELayerName)
            If pparamValueQMELayerName.GetAsText() <> "" Then

                mXMLFileName = pparamValueQMELayerName.GetAsText()

            Else
                mXMLFileName = "ArcHydroTools.xml"
            End If
            ' A configuration file is initialised only when it is not loaded yet, so repeated runs
            ' with the same file reuse the loaded settings.
            If ApConfig.XMLLoaded(mXMLFileName) = False Then
                ApConfig.initConfig(mXMLFileName, False, "Ap", 0, "")
            End If
            configNodeName = ApConfigWork.GetConfigNodeName(mXMLFileName)
            m_configNodeName = configNodeName
            'b read the configure file
            If (ApConfig.AppDebugLevel And 2) = 2 AndAlso message IsNot Nothing Then
                localXMLStr = "Config Loaded from "
                strAppFrameworkXML = ApConfigWork.pApProgMgr.GetProgramParam(configNodeName, "DllPath", "")
                localXMLStr = localXMLStr & strAppFrameworkXML
                strAppFrameworkXML = ApConfigWork.pApProgMgr.GetProgramParam(configNodeName, "LoadedDateTime", "")
                localXMLStr = localXMLStr & " at " & strAppFrameworkXML
                message.AddMessage(localXMLStr)
                localXMLStr = "Run  in Map=" & bApFrameworkInMap & ", NewlyCreatedFramework=" & ApConfigGP.NewlyCreatedApFramework
                message.AddMessage(localXMLStr)

            End If
            ' Maps each layer tag to its unpacked parameter value; GetApLayersByGPValueCollection
            ' uses this table to bind the definitions to real layers.
            Dim pAplayerQMEParamList As New Hashtable()
            For Each pApL As ApLayer In cApLayers.Values

                pgpParameter = paramvalues.Element(pApL.Index)

                valFiIn = m_gpUtilities.UnpackGPValue(pgpParameter)


                ' Only the input line's dataset supplies the spatial reference that is passed on
                ' to layer resolution; the output parameter object is kept so the result path can
                ' be written back into it.
                If pApL.TagName = "ProfileLineIn" Then
                    spatialref = CType(valFiIn, IDEGeoDataset).SpatialReference
                ElseIf pApL.TagName = "ProfileLineOut" Then
                    outGPParam = paramvalues.Element(pApL.Index)

                End If
                pAplayerQMEParamList.Add(pApL.TagName, valFiIn)
                If (ApConfig.AppDebugLevel And 2) = 2 Then message.AddMessage("cApLayers: " & pApL.Index & ". " & pApL.Name & ", " & valFiIn.GetAsText())

            Next

            ' Ensures the input definition requires ISDONE even when the layer set came from the
            ' configuration, because DoZProfileR's query and update rely on it. The lookup here is
            ' by field name, while ParameterInfo looks it up by tag.
            pApLayer = cApLayers.GetApLayerByTagName("ProfileLineIn")
            If pApLayer IsNot Nothing Then
                Dim afield As ApField = pApLayer.Fields.GetApFieldByName("ISDONE")
                If afield Is Nothing Then
                    afield = New ApField With {
                        .Name = "ISDONE",
                        .FieldType = esriFieldType.esriFieldTypeInteger,
                        .MustExist = ApField.ApFieldMustExist.eMustExist
                    }
                    pApLayer.Fields.Add(afield, afield.Name)
                Else
                    afield.MustExist = ApField.ApFieldMustExist.eMustExist
                End If
            End If

            pApLayerList = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, cApLayers, pAplayerQMEParamList, strMessage, spatialref, "", False)

            ' Any text returned by layer resolution is treated as an error, and the tool stops
            ' before profiling.
            If strMessage <> "" Then

                message.AddError(2, strMessage)
                Return
            End If
            If (ApConfig.AppDebugLevel And 2) = 2 Then

                For Each pApL As ApLayer In pApLayerList.Values
                    message.AddMessage("cApLayersReturn: " & pApL.Index & ". " & pApL.Name & ", (pApLayer.pLayer Is Nothing)=" & (pApL.pLayer Is Nothing) & ", (pApLayer.pTable Is Nothing)=" & (pApL.pTable Is Nothing))
                Next
            End If

            Dim valuedJPGFileParam As IGPValue
            Dim jpgfileParameter As IGPParameter


            jpgfileParameter = paramvalues.Element(Me.m_OutJpgIndex)
            valuedJPGFileParam = m_gpUtilities.UnpackGPValue(jpgfileParameter)

            Dim valuedXMLFileParam As IGPValue
            Dim xmlfileParameter As IGPParameter


            xmlfileParameter = paramvalues.Element(Me.m_OutXMLIndex)
            valuedXMLFileParam = m_gpUtilities.UnpackGPValue(xmlfileParameter)

            ' Z values are always requested for the lines. The return code is ignored here;
            ' DoZProfileR reports its failures through the message list instead.
            DoZProfileR(pApLayerList, configNodeName, True, valuedJPGFileParam.GetAsText(), valuedXMLFileParam.GetAsText(), TrackCancel, message)


            Dim pApLayerZFit As ApLayer = pApLayerList.GetApLayerByTagName("ProfileLineOut")


            ' load result to map
            If m_gpUtilities.CanAddToMap = True Then
                valFiIn = m_gpUtilities.CreateParameterValue(pApLayerZFit.FullDataPathFC,
                                               New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(valFiIn, outGPParam)

                If m_geoProcessor.AddOutputsToMap() Then
                    m_gpUtilities.AddToMap(valFiIn, pApLayerZFit.Name, False, Nothing)

                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayerZFit)

                End If

                outGPParam.Value.SetAsText(pApLayerZFit.FullDataPathFC)

            End If

        Catch ex As Exception
            message.AddError(-422, "ApGPTool: " & ex.ToString)
        Finally
            ' Releases the spatial reference COM object taken from the input dataset, whether or
            ' not the run succeeded.
            If spatialref IsNot Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(spatialref)
                spatialref = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Profiles every input line whose ISDONE is 0 or null. For each DEM that returns points, it
    ''' creates one output polyline and appends an HTML table, then marks the line done and finally
    ''' draws one chart for the whole run. It returns 0 on success, or on an early stop with code
    ''' 1001, and -1 after an exception.
    ''' </summary>
    Shared Function DoZProfileR(ByVal cApLayers As ApLayers, Optional ByVal sConfigNodeName As String = "HydroConfig", Optional ByVal bGetZFor3DLine As Boolean = True, Optional ByVal sChartImageFileName As String = "ZChart.jpg", Optional ByVal sXMLTBLFile As String = "ZProfile.xml", Optional ByRef trackcancel As ITrackCancel = Nothing, Optional ByRef message As IGPMessages = Nothing) As Integer
        Dim sMXDoc As String
        Dim nReturn As Integer
        Dim fccursor As IFeatureCursor
        Dim sMapUnits As String
        Dim hNeedData As Hashtable
        ' Passed to doZProfile as nIntervals (50) and SearchTolScale (0.5) for every line.
        Dim lDefaultProcessCount As Integer = 50
        Dim dSearchTolScale As Double = 0.5

        Dim sTmp As String
        Dim nTmp As Integer
        Dim lPointElev As List(Of PointElev)
        Dim cgpUtilities As IGPUtilities2


        Dim hDataFromZProfile As Hashtable
        Dim pApLayerDEMs As ApLayers
        Dim hPointElev As Hashtable
        Dim oXMLtblsw As System.IO.TextWriter
        Dim pApLayerProfileLine As ApLayer

        Dim pApLayerProfileLineOut As ApLayer
        Dim pFeatureLayerProfileLineOut As ESRI.ArcGIS.Carto.IFeatureLayer

        Dim pFeatureLayerProfileLine As IFeatureLayer

        Dim pFeatureClass3DLine As IFeatureClass
        Dim pFeatureClassZLine As IFeatureClass

        Dim pGeoDatasetZLine As IGeoDataset


        Dim pQueryFilter As IQueryFilter

        Dim pNewFeature As IFeature
        Dim pFeatureOneLine As IFeature
        Dim iRowCount As Integer = 0
        Dim IntervalCounts As Integer = 400
        Dim jpgWidth As Integer
        Dim jpgHeight As Integer
        Dim OutstrValue As String
        Dim strhuc8 As String
        Dim outputLine As StringBuilder = New StringBuilder()

        Dim pPolyline As IPolyline
        Dim ipt As Integer
        Dim pPoint As IPoint
        Dim pGeoDataset As IGeoDataset
        Dim PointColoutput As IPointCollection
        Dim pPointEle As PointElev
        Dim pf As IFeature

        Dim yType As String
        Dim xType As String
        Dim chartTitle As String
        Dim xTitle As String
        Dim yTitle As String
        Dim ilength As Integer
        Dim iForSingleS As Integer
        Dim processValue As Double
        Dim pfrmGraph As frmGraph


        Try

            pApLayerProfileLine = cApLayers.GetApLayerByTagName("ProfileLineIn")
            pFeatureLayerProfileLine = pApLayerProfileLine.pLayer
            pApLayerProfileLineOut = cApLayers.GetApLayerByTagName("ProfileLineOut")
            pFeatureLayerProfileLineOut = pApLayerProfileLineOut.pLayer

            pFeatureClass3DLine = pFeatureLayerProfileLine.FeatureClass

            pFeatureClassZLine = pFeatureLayerProfileLineOut.FeatureClass
            pGeoDatasetZLine = pFeatureClassZLine


            pQueryFilter = New QueryFilter()
            ' Selects only lines not yet profiled. Because each finished line gets ISDONE = 1, a
            ' rerun skips it, provided the field exists.
            pQueryFilter.WhereClause = "ISDONE= 0 or ISDONE is NULL"

            ' A non-recycling cursor gives each feature its own object, which lets the loop set
            ' ISDONE on it and store it.
            fccursor = pFeatureClass3DLine.Search(pQueryFilter, False)
            pFeatureOneLine = fccursor.NextFeature()

            Dim iDateField As Integer = pFeatureClassZLine.Fields.FindField("DATECREATED")
            Dim iLineDesc As Integer = pFeatureClassZLine.Fields.FindField("LINEDESC")
            Dim iIsDone As Integer = pFeatureClass3DLine.Fields.FindField("ISDONE")
            ' The ForSS setting chooses between single-series and multi-DEM charting. A missing or
            ' non-numeric value gives 1; for example, "2" selects initChart2.
            Dim iForSS As Integer = 1
            sTmp = ApConfigWork.pApProgMgr.GetFunctionParam(sConfigNodeName, "TerrainProfile", "ForSS", "", "")
            If sTmp = "" Then sTmp = 1
            If int32.TryParse(sTmp, iForSS) = False Then iForSS = 1

            ' A previous chart image is removed first. A failed delete is only reported, and
            ' SaveJPG later writes the file again.
            If System.IO.File.Exists(sChartImageFileName) Then
                Try
                    System.IO.File.Delete(sChartImageFileName)
                Catch ex As Exception
                    If message IsNot Nothing Then message.AddMessage("Err try to delete file: " & sChartImageFileName)
                End Try
            End If
            cgpUtilities = New GPUtilities
            ' New output features are created inside this edit session. The Finally block always
            ' ends it, including after the 1001 exit.
            cgpUtilities.SetupEditSession(pFeatureClassZLine)

            Do Until pFeatureOneLine Is Nothing

                ' ShapeCopy hands doZProfile a copy, so the stored input geometry is not changed
                ' by profiling.
                Dim pPolylineProfileLine As IPolyline = pFeatureOneLine.ShapeCopy

                ' A fresh request table is built for each line with the chart mode, configuration
                ' node, debug level, tolerance scale and interval count.
                hNeedData = New Hashtable

                ApConfigBasic.HashtableAddValue(hNeedData, "ForSS", iForSS, True)
                ApConfigBasic.HashtableAddValue(hNeedData, "XMLPATH", "", False)
                ApConfigBasic.HashtableAddValue(hNeedData, "XMLCONFIG", sConfigNodeName, False)

                ApConfigBasic.HashtableAddValue(hNeedData, "ApDebug", ApConfig.AppDebugLevel, False)
                ApConfigBasic.HashtableAddValue(hNeedData, "SearchTolScale", dSearchTolScale, False)
                ApConfigBasic.HashtableAddValue(hNeedData, "nIntervals", lDefaultProcessCount, False)



                If (ApConfig.AppDebugLevel And 2) = 2 AndAlso Not message Is Nothing Then
                    message.AddMessage("in DoZProfileR: XMLConfigNode=" & sConfigNodeName)
                End If


                hDataFromZProfile = ApConfigGPSS.doZProfile(pPolylineProfileLine, False, bGetZFor3DLine, hNeedData, trackcancel, message)
                nReturn = ApConfigBasic.HashtableGetInteger(hDataFromZProfile, "RETURNCODE", 0)
                ' Return code 1001 ends the whole run at once. The remaining lines keep ISDONE = 0
                ' and no chart is produced.
                If nReturn = 1001 Then
                    Exit Function
                End If
                Try
                    ' The table file is opened with FileMode.Create for each input line. From the
                    ' second line on the file is still open here, so the tables go on into it; a file
                    ' that cannot be opened at all stops the run.
                    oXMLtblsw = New System.IO.StreamWriter(New System.IO.FileStream(sXMLTBLFile, System.IO.FileMode.Create))


                Catch ex As Exception
                    If oXMLtblsw Is Nothing Then Throw
                End Try

                ' doZProfile's results are a HUC index text, the DEM layers used, and a table of
                ' point lists keyed by DEM layer name.
                strhuc8 = ApConfigBasic.HashtableGetValue(hDataFromZProfile, "HUCINDEXES", Nothing, True)
                pApLayerDEMs = ApConfigBasic.HashtableGetValue(hDataFromZProfile, "ApLayersDEM", Nothing, True)
                hPointElev = ApConfigBasic.HashtableGetValue(hDataFromZProfile, "lPointElev", Nothing, True)


                If pApLayerDEMs IsNot Nothing Then
                    For Each pApDEM As ApLayer In pApLayerDEMs.Values

                        lPointElev = hPointElev.Item(pApDEM.Name)

                        ' A DEM with no points yields neither an output feature nor a table.
                        If Not lPointElev Is Nothing AndAlso lPointElev.Count > 0 Then
                            outputLine.Append("<center><table border=""2"">")
                            outputLine.Append("<th scope=""col"">S</th><th scope=""col"">Z</th><th scope=""col"">X</th><th scope=""col"">Y</th><th scope=""col"">UserPoint</th>")
                            pPolyline = New Polyline
                            pPolyline.SpatialReference = pGeoDatasetZLine.SpatialReference
                            CType(pPolyline, IZAware).ZAware = True
                            CType(pPolyline, IMAware).MAware = True
                            ' The point collection is another view of pPolyline, so each added
                            ' point becomes a vertex of the new line.
                            PointColoutput = pPolyline

                            For ipt = 0 To lPointElev.Count - 1
                                pPointEle = lPointElev(ipt)
                                pPoint = New PointClass
                                CType(pPoint, IZAware).ZAware = True
                                CType(pPoint, IMAware).MAware = True
                                pPoint.X = pPointEle.X
                                pPoint.Y = pPointEle.Y
                                pPoint.Z = pPointEle.Z
                                ' M holds the station S, so the output line is measured by
                                ' distance along the profile. For example, a point with S = 125.5
                                ' and Z = 312.0 becomes a vertex with M 125.5 and Z 312.0, and its
                                ' table row shows 125.50 and 312.00.
                                pPoint.M = pPointEle.S
                                PointColoutput.AddPoint(pPoint)

                                ' Rows alternate colour by point index: indexes 0, 2, 4 are
                                ' PowderBlue, and 1, 3, 5 are PaleGoldenrod.
                                If ipt Mod 2 = 0 Then
                                    outputLine.Append("<tr style=""background-color:PowderBlue;"">")
                                Else
                                    outputLine.Append("<tr style=""background-color:PaleGoldenrod;"">")
                                End If
                                outputLine.Append("<td>" & Format(CDbl(pPointEle.S), "0.00") & "</td>")
                                outputLine.Append("<td>" & Format(CDbl(pPointEle.Z), "0.00") & "</td>")
                                outputLine.Append("<td>" & Format(CDbl(pPointEle.X), "0.00") & "</td>")
                                outputLine.Append("<td>" & Format(CDbl(pPointEle.Y), "0.00") & "</td>")
                                outputLine.Append("<td>" & pPointEle.IsUserPoint & "</td>")
                                outputLine.Append("</tr>")
                            Next ipt
                            outputLine.Append("</table></center>")
                            ' update ZLINE
                            pNewFeature = pFeatureClassZLine.CreateFeature
                            pNewFeature.Shape = pPolyline
                            If iDateField >= 0 Then pNewFeature.Value(iDateField) = Date.Now
                            If iLineDesc >= 0 Then

                                ' The description is the DEM layer name, a space, and the HUC
                                ' index text returned for this line.
                                pNewFeature.Value(iLineDesc) = pApDEM.Name & " " & strhuc8
                            End If
                            pNewFeature.Store()
                            ' Each DEM's table is written once, and the builder is then replaced
                            ' so the next table starts empty.
                            oXMLtblsw.Write(outputLine.ToString)
                            outputLine = New StringBuilder
                        End If
                    Next
                End If
                ' The HUC text and map units from the most recent line are kept for the chart
                ' titles after the loop.
                strhuc8 = ApConfigBasic.HashtableGetValue(hDataFromZProfile, "HUCINDEXES", Nothing, True)
                sMapUnits = ApConfigBasic.HashtableGetValue(hDataFromZProfile, "MapUnits", Nothing, True)


                ' The input line is marked done only when ISDONE exists. Without that field, every
                ' run profiles all lines again.
                If iIsDone >= 0 Then
                    pFeatureOneLine.Value(iIsDone) = 1
                    pFeatureOneLine.Store()
                End If
                pFeatureOneLine = fccursor.NextFeature()

            Loop
            ' Releasing and clearing the cursor here keeps the Finally block from releasing it a
            ' second time.
            If Not fccursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fccursor)
                fccursor = Nothing
            End If


            ' A missing or non-numeric size setting leaves 801 by 501, because TryParse runs and
            ' fails. 800 by 500 remains only when reading the setting itself throws.
            jpgWidth = 800
            jpgHeight = 500
            Try
                sTmp = ApConfigWork.pApProgMgr.GetFunctionParam(sConfigNodeName, "TerrainProfile", "JPGWIDTH", "", "")
                If int32.TryParse(sTmp, jpgWidth) = False Then jpgWidth = 801
                sTmp = ApConfigWork.pApProgMgr.GetFunctionParam(sConfigNodeName, "TerrainProfile", "JPGHEIGHT", "", "")
                If int32.TryParse(sTmp, jpgHeight) = False Then jpgHeight = 501

            Catch ex As Exception

            Finally
                If (ApConfig.AppDebugLevel And 2) = 2 AndAlso message IsNot Nothing Then
                    message.AddMessage("W=" & jpgWidth & ", H=" & jpgHeight)
                End If

            End Try


            pfrmGraph = New frmGraph
            pfrmGraph.Width = jpgWidth
            pfrmGraph.Height = jpgHeight + 85
            pfrmGraph.Refresh()
            yType = "Elevation"
            xType = "Distance"
            chartTitle = ""
            ' In single-series mode the title carries the HUC text and the point count of the last
            ' DEM list processed; otherwise the generic title is used.
            If Not lPointElev Is Nothing AndAlso lPointElev.Count > 0 AndAlso iForSS = 1 Then
                chartTitle = "Plot of distance vs elevation HUC: " & strhuc8 & " " & lPointElev.Count & " points."

            End If
            If chartTitle = "" Then chartTitle = "Plot of distance vs elevation"
            xTitle = ApConfigWork.pApProgMgr.GetFunctionParam(sConfigNodeName, "TerrainProfile", "XTitle", "", "")
            If xTitle = "" Then xTitle = "Distance"
            yTitle = ApConfigWork.pApProgMgr.GetFunctionParam(sConfigNodeName, "TerrainProfile", "YTitle", "", "")
            If yTitle = "" Then yTitle = "Elevation"
            ' Map units are appended to both axis titles; for example, units "Meters" give
            ' "Distance (Meters)" and "Elevation (Meters)".
            If sMapUnits <> "" Then
                yTitle = yTitle & " (" & sMapUnits & ")"
                xTitle = xTitle & " (" & sMapUnits & ")"
            End If
            ' Mode 1 charts only the last point list. Any other mode charts every DEM from the
            ' last line's results.
            If iForSS = 1 Then
                pfrmGraph.initChart(lPointElev, chartTitle, xTitle, yTitle)
            Else
                pfrmGraph.initChart2(pApLayerDEMs, hPointElev, chartTitle, xTitle, yTitle)
            End If

            pfrmGraph.SaveJPG(sChartImageFileName)
        Catch ex As Exception
            ' An exception sets the return value to -1 and adds error -447 with the full exception
            ' text.
            nTmp = -1
            If message IsNot Nothing Then message.AddError(-447, "DoZProfileR: -447" & ex.ToString)
        Finally
            ' The table writer is flushed and closed on every exit path, so text written before a
            ' failure still reaches the file.
            If oXMLtblsw IsNot Nothing Then
                oXMLtblsw.Flush()
                oXMLtblsw.Close()
            End If

            If Not fccursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(fccursor)
                fccursor = Nothing
            End If
            If cgpUtilities IsNot Nothing Then cgpUtilities.CleanupEditSession(False)

        End Try

        Return nTmp


    End Function

End Class
