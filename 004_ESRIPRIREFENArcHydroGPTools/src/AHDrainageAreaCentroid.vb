' Sets up a geoprocessing tool that takes drainage-area polygon features and produces centroid
' point features by calling ArcHydroOp.DrainageAreaCentroid. ParameterInfo builds the two
' parameters from configured layers and records their positions, 0 and 1, in index fields that
' UpdateParameters and Execute use to read values from the parameter array. Validate fills
' m_parameters from ParameterInfo on first use, optionally runs UpdateParameters, then internal
' validation, then UpdateMessages. Execute looks up the configuration again, pairs layer tag names
' with parameter values, resolves them into configured layers, runs the operation and can add the
' centroid output to the map. The program manager, configuration node name, project name and index
' fields are shared state that several members read and write.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Implements IGPFunction2, which adds UpdateParameters and UpdateMessages to the basic IGPFunction
''' members.
''' </summary>
Public Class AHDrainageAreaCentroid
    Implements Geoprocessing.IGPFunction2

    ''' <summary>
    ''' Read in Execute only, through AddOutputsToMap, to decide whether the output is added to the
    ''' map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New Geoprocessing.GeoProcessorClass
    Private m_gpUtilities As Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Refers either to the array built by ParameterInfo or to the last array passed to
    ''' UpdateParameters, which replaces it; Execute validates against whichever is current.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "DrainageAreaCentroid_archydro.xml"

    ''' <summary>
    ''' Returned by HelpContext and used with the help file named in HelpFile.
    ''' </summary>
    Private m_helpContextID As Long = 60100007

    ''' <summary>
    ''' Full path of ArcHydroTools.xml in the application folder, set only when no program manager
    ''' is found in the open map.
    ''' </summary>
    Private m_ahdName As String

    ''' <summary>
    ''' Taken from the current map's element name; it is not assigned when the configuration is
    ''' loaded from file.
    ''' </summary>
    Private m_ahProjName As String

    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before anything assigns it, and replaced by the node name LoadXml
    ''' returns when the file is loaded.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Both indices stay 0 until ParameterInfo runs, so the two parameters must be built before
    ''' these fields are used.
    ''' </summary>
    Private m_drainageAreaIndex As Integer
    Private m_centroidIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "DrainageAreaCentroid"
        End Get
    End Property



    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Drainage Area Centroid"
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Created on first use; Validate, UpdateParameters and Execute all use this
                ' instance, so they depend on ParameterInfo having run first.
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Prefers a program manager held by the open map, which also gives the project
                ' name; otherwise it loads the XML from the application folder and keeps the
                ' returned node name.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParam As IGPParameterEdit3
                Dim pApLayer As ApLayer
                Dim sMXD As String = ""

                Dim pParamArray As IArray = New ArrayClass
                pParam = New GPParameterClass
                Dim pSDEFilter As New GPParameterClass


                '' Drainage Area 
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", sMXD, True, ApLayer.ApLayerType.ApUnSpecLayerType, esriGeometryType.esriGeometryPolygon, ApLayer.ApHas.ApHasDontCare)
                ' The input parameter is built from the configured DrainageArea polygon layer with
                ' an empty MXD name and is added first, matching index 0.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainage_area_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParam)
                m_drainageAreaIndex = 0

                '' Centroid
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Centroid", sMXD, True, ApLayer.ApLayerType.ApUnSpecLayerType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasDontCare)
                ' The output parameter is built from the configured Centroid point layer and
                ' receives sMXD as it stands after the preceding GetApLayer call.
                pParam = ApConfigGP.GetGPParameterFromApLayer(sMXD, pApLayer, "out_centroid_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParamArray.Add(pParam)
                m_centroidIndex = 1

                ' The order of the Add calls sets the positions stored in the index fields, so
                ' reordering them means changing both fields.
                Return pParamArray
            Catch ex As Exception
                ' After logging, the Get ends without a Return, so the property yields Nothing and
                ' Validate would store Nothing in m_parameters.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on both success and failure, forcing a collection and waiting for
                ' finalizers after each build.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property


    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The factory is asked for the same string that Name returns, so the two must stay
            ' identical.
            Dim pFnf As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(pFnf.GetFunctionName("DrainageAreaCentroid"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property


    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Builds the parameter definitions once; later calls reuse them or the array
            ' UpdateParameters stored.
            If (m_parameters Is Nothing) Then
                m_parameters = Me.ParameterInfo
            End If

            ' Once UpdateParameters has run, m_parameters refers to the same array as paramvalues.
            If updateValues Then UpdateParameters(paramvalues, envMgr)  'This code is triggered when the parameters are updated to produce new values
            ' If anything throws, Validate logs it and returns it as an error message.
            Dim errors As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' UpdateMessages receives the same messages object that is returned, so anything it
            ' adds reaches the dialog.
            UpdateMessages(paramvalues, envMgr, errors)

            Return errors 'Return the results of parameter checking so the UI has something to display
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' Error code 2 is used for every failure this class reports.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function


    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Dim pDrainageAreaParam As IGPParameter, pDrainageAreaGPValue As IGPValue
        Dim pCentroidParam As IGPParameter, pCentroidGPValue As IGPValue

        Try
            m_parameters = paramvalues

            '' construct an lsit of ApLayers
            Dim pApLayers As New ApLayers
            Dim pApFields As ApFields
            Dim pApField As ApField
            Dim pApLayer As ApLayer

            ' Describes the Centroid layer with HYDROID and DRAINID marked MustNot, so neither
            ' field has to exist before the tool runs.
            pApLayer = pApLayers.Create("Centroid", False)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MustNot)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.MustNot)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ''Centroid
            pCentroidParam = paramvalues.Element(m_centroidIndex)
            pCentroidGPValue = m_gpUtilities.UnpackGPValue(pCentroidParam)
            ' Nothing changes until the user supplies an output; an empty centroid value leaves
            ' the parameter as it was.
            If (Not pCentroidGPValue.IsEmpty) Then

                pApLayer = pApLayers.GetApLayerByTagName("Centroid")
                Dim sMxdName As String = ""
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, sMxdName, True, ApLayer.ApLayerType.ApUnSpecLayerType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasDontCare)
                ' Sets the output parameter's field schema from the configured Centroid point
                ' layer.
                ApConfigGP.UpdateGPParameterWithFields(pCentroidParam, pApLayer)

                '' derive output catalog path from input featureclass and the output file name
                pDrainageAreaParam = paramvalues.Element(m_drainageAreaIndex)
                pDrainageAreaGPValue = m_gpUtilities.UnpackGPValue(pDrainageAreaParam)
                ' The output location is derived only when the input also has a value, and
                ' PackGPValue writes the updated value back into the centroid parameter.
                If (Not pDrainageAreaGPValue.IsEmpty) Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pDrainageAreaGPValue, pCentroidGPValue)
                    m_gpUtilities.PackGPValue(pCentroidGPValue, pCentroidParam)
                End If
            End If
        Catch ex As Exception
            ' Failures here are logged only, so validation continues with the parameters as they
            ' were.
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                              ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                              ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        ' The messages are not changed here; any exception is logged and not reported.
        Try
            ''If any error occurs
            If Messages.IsError = True Then

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim pEvents As IGPMessages
        Dim pSpatRef As ISpatialReference
        Dim sError As String

        Try
            '' update the parameters to assign domain values etc.
            pEvents = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)


            '' Processing
            ''---------------------------------------------------------------
            '' get current settings from the configuration file
            '' the config file determines what the output pass to progress
            '' message window in ArcMap
            '' before real processing kicks in, check the debugging setting
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' The same lookup as in ParameterInfo, repeated so the run uses the configuration of
            ' the map open at execution time.
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ' The debug level is read here and read again after the layers are resolved, before
            ' processing.
            Dim iDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            '' process the drainage area
            Dim pDrainageAreaParam As IGPParameter
            Dim pDrainageAreaGPValue As IGPValue
            Dim pCentroidParam As IGPParameter
            Dim pCentroidGPValue As IGPValue
            Dim pApField As ApField

            pDrainageAreaParam = paramvalues.Element(m_drainageAreaIndex)
            pDrainageAreaGPValue = m_gpUtilities.UnpackGPValue(pDrainageAreaParam)

            pCentroidParam = paramvalues.Element(m_centroidIndex)
            pCentroidGPValue = m_gpUtilities.UnpackGPValue(pCentroidParam)

            ''' construct a table of layer tag names and corresponding GPValues
            Dim hNameValues As New Hashtable
            Dim pApLayers As New ApLayers
            ''-----------------------------------------------------------------------------------------------------------------
            ''drainage areas
            Dim pApLayer As ApLayer
            ' The input layer requires HYDROID to exist, unlike the output layer, whose fields are
            ' MustNot.
            pApLayer = pApLayers.Create("DrainageArea", True)
            Dim pApFields As ApFields
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.Must)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' Hashtable.Add throws on a duplicate key, so each tag name may be added only once.
            Call hNameValues.Add(pApLayer.TagName, pDrainageAreaGPValue)
            '-----------------------------------------------------------------------------------------------------------------
            ''centroid


            pApLayer = pApLayers.Create("Centroid", False, ApLayer.ApLayerType.ApLayerContent, ApLayer.ApLayerCreation.ApCreateByTemplate)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MustNot)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.MustNot)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            Call hNameValues.Add(pApLayer.TagName, pCentroidGPValue)
            ''----------------------------------------------------------------------------------------------------

            pSpatRef = (CType(pDrainageAreaGPValue, ESRI.ArcGIS.Geodatabase.IDEGeoDataset)).SpatialReference


            ' Resolves each tag name and its value into configured layers; any non-empty sError
            ' ends the run with that message before processing.
            Dim pApLayers2 As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, hNameValues, sError, pSpatRef, "")
            If (sError <> "") Then
                message.AddError(2, sError)
                Return
            End If

            iDebugLevel = ApConfigBasic.ProgDebugLevel

            ''now really run the process
            Call ArcHydroOp.DrainageAreaCentroid(pApLayers2, pDrainageAreaGPValue.GetAsText(), iDebugLevel, trackcancel, message, sError)
            If (sError <> "") Then
                message.AddError(2, sError)
                Return
            End If
            ''----------------------------------------------------------------------------------
            ''Env setting may be reset during above operations, so reset output in case it is redirected somehow
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                pApLayer = pApLayers2.GetApLayerByTagName("Centroid")
                ' Builds a feature layer value from the resolved centroid feature class path,
                ' stores it in the parameter, adds it to the map under the layer's name and
                ' applies configured symbology.
                pCentroidGPValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, _
                                                                      New GPFeatureLayerTypeClass, _
                                                  esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pCentroidGPValue, pCentroidParam)
                m_gpUtilities.AddToMap(pCentroidGPValue, pApLayer.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)

                ' Sets the parameter's text to the same feature class path.
                pCentroidParam.Value.SetAsText(pApLayer.FullDataPathFC)
            End If
            Return
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' The message object is checked before use because a Nothing message would throw
            ' inside the handler.
            If (Not message Is Nothing) Then
                message.AddError(2, ex.ToString)
            End If

            Return

        Finally
            ' The Returns inside Try still pass through here, so the COM spatial reference is
            ' released on every exit path.
            If Not pSpatRef Is Nothing Then
                Marshal.ReleaseComObject(pSpatRef)
                pSpatRef = Nothing
            End If
        End Try
    End Sub


    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing 'Use default tool dialog
        End Get
    End Property


    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' Always reports the tool as licensed; no license check is made.
        Return True
    End Function


    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property


    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property



End Class
