' Defines a geoprocessing tool that smooths 3D line features into a separate output feature class,
' with its input and output layers resolved through the Arc Hydro layer configuration.
' ParameterInfo builds two parameters: the input line features at position 0 and the output
' smoothed lines at position 1. Validate caches those parameters, lets UpdateParameters derive
' output properties from the input, and then runs the standard internal validation. Execute
' depends on m_gpUtilities and m_parameters being set by those earlier calls. It revalidates,
' builds a layer collection keyed by tag name, runs ArcHydroOp.Smooth3DLine and optionally adds
' the output to the map.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Public Class AHSmooth3DLine
    Implements IGPFunction2


    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "Smooth3DLine_archydro.xml" 'name of the medata file
    Private m_helpContextID As Long = 60100011
    ''' <summary>
    ''' Created lazily in ParameterInfo and then shared by Validate, Execute and UpdateParameters,
    ''' none of which create it themselves.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2 ' keep a function scope GpUtilities object
    ''' <summary>
    ''' Holds ParameterInfo's array until UpdateParameters replaces it with the current parameter
    ''' values; InternalValidate checks against whatever it holds at the time.
    ''' </summary>
    Private m_parameters As IArray ' keep a function scope parameter array
    ''' <summary>
    ''' Reloaded on each ParameterInfo and Execute call, either from the open map or from the
    ''' standalone configuration file.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Set from the LoadXml result when no manager is found in the map, and passed to every layer
    ''' lookup.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String ' arc hydro data configuration file name
    ''' <summary>
    ''' Set only when the manager comes from the map, from the element name of the map it
    ''' references.
    ''' </summary>
    Private m_ahProjName As String 'Current arc hydro project name
    ''' <summary>
    ''' Only its AddOutputsToMap setting is read, in Execute, to decide whether the output is added
    ''' to the map.
    ''' </summary>
    Private m_geoProcessor As New GeoProcessor
    ''' <summary>
    ''' Set to 1 by ParameterInfo; Execute and UpdateParameters use it to find the output value in
    ''' the parameter array.
    ''' </summary>
    Private m_smoothline3dIndex As Integer
    ''' <summary>
    ''' Set to 0 by ParameterInfo so the input is always read from the first element of the
    ''' parameter array.
    ''' </summary>
    Private m_line3dIndex As Integer

#Region "IGPFunction2"


#Region "Properties"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "Smooth3DLine"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Smooth 3D Line"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            'use called factory to create the appropriate name object - remember the factory is just used to create the 
            'name object it is not part of the function object in anyway.
            Return factory.GetFunctionName(Name)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        'No need for a renderer for these values. Just return Nothing
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        'Determine if your function is licensed based on what the function does
        'If no special licence is required return true

        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'Return Nothing to use GpUtilities dialog
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Dim [paramArray] As IArray

            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                'already exist progress manager
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml") 'will load the project config file in map document
                If m_apProgMgr Is Nothing Then
                    'load the standalone project config file
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim paramArr As New ArrayClass
                Dim param As IGPParameterEdit3
                Dim param2 As IGPParameterEdit3
                Dim pApl As ApLayer

                Dim tagName As String
                param = New GPParameterClass
                param2 = New GPParameterClass
                ' Looks up the configured Line3D layer so the input parameter can be built from
                ' its definition; the order of the two Add calls must match the index fields set
                ' after each.
                pApl = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3D", tagName, True)
                param = GetGPParameterFromApLayer("", pApl, "in_line3d_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                paramArr.Add(param)
                m_line3dIndex = 0

                ' The output parameter comes from the configured SmoothLine3D layer and is
                ' declared with output direction.
                pApl = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SmoothLine3D", tagName, True)
                param2 = GetGPParameterFromApLayer(tagName, pApl, "out_smoothline3d_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                paramArr.Add(param2)
                m_smoothline3dIndex = 1

                [paramArray] = paramArr

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on success and failure alike, forcing a collection and waiting for
                ' finalizers so that objects no longer referenced are finalized before the
                ' property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try
            Return [paramArray]
        End Get
    End Property


    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Fills the cache only on the first call; when updateValues is True, UpdateParameters
            ' then overwrites it with paramvalues.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            If updateValues Then
                'Update derived values consistently according to parameter values
                'Derived values could be anything that helps the user work with the tool
                UpdateParameters(paramvalues, envMgr)
            End If
            'Finally, validate the input parameters
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, gpMessages)
            Return gpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            'First check to make sure that the parameters that were passed, are valid
            Dim validateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim hasError As Boolean = False

            ' Only error severity marks the run for revalidation; warnings let it continue
            ' unchanged.
            If validateMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                hasError = True
            End If
            'continue execution
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml") 'will try load progmgr from map docuemnt
            Dim pApl As ApLayer
            Dim gpVal As IGPValue
            Dim tagName As String
            Dim gpParam As IGPParameter
            If m_apProgMgr Is Nothing Then
                'recreate ApProgmgnr
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ' If the first message, which belongs to the input, is an error, the input value is
            ' rebuilt from the configured Line3D layer and packed back into the parameter, and a
            ' second validation is forced.
            If validateMessages.GetMessage(0).IsError Then
                'if parameter[0], input line dataset, alreayd exist, can set parameter to the dataset name on disk
                'if not set the param value from apl
                gpParam = paramvalues.Element(m_line3dIndex)
                m_gpUtilities.UnpackGPValue(gpParam)
                pApl = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3D", tagName, True)
                gpVal = GPValueFromApLayer(tagName, pApl, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpVal, gpParam)
                hasError = True
            End If
            If hasError Then
                ' Revalidates so that the checks below see any input value that was just replaced.
                validateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' Reset so that only the second round of checks decides whether to stop; both
            ' parameters are checked before returning, so the caller can receive both errors at
            ' once.
            hasError = False
            If validateMessages.GetMessage(0).IsError Then
                message.AddError(2, "in_line3d_features not defined properly.")
                hasError = True
            End If
            If validateMessages.GetMessage(1).IsError Then
                message.AddError(2, "out_smoothline3d_features not defined properly.")
                hasError = True
            End If
            If hasError Then Return
  
            'begin to smooth3d line here
            Dim gpParamLine As IGPParameter
            Dim gpValLine As IGPValue
            Dim pGeoDataset As IDEGeoDataset
            Dim pSRin As ESRI.ArcGIS.Geometry.ISpatialReference

            gpParamLine = paramvalues.Element(m_line3dIndex)
            gpValLine = m_gpUtilities.UnpackGPValue(gpParamLine)

            ' The unpacked input value is treated as a geodataset so that its spatial reference
            ' can be passed to the layer resolution below.
            pGeoDataset = gpValLine
            pSRin = pGeoDataset.SpatialReference

            Dim gpValSmoothline3D As IGPValue
            Dim gpParamSmoothline3D As IGPParameter
            gpParamSmoothline3D = paramvalues.Element(m_smoothline3dIndex)
            gpValSmoothline3D = m_gpUtilities.UnpackGPValue(gpParamSmoothline3D)

            Dim myHashTable As Hashtable
            ' Maps each layer tag name to its parameter value; its keys must match the tag names
            ' added to myApLayers for the lookup to pair them.
            myHashTable = New Hashtable

            'specify the required input feature class
            Dim myApLayers As New ApLayers
            ' The input layer must exist and must carry a HYDROID field, which is marked as
            ' required.
            pApl = myApLayers.Create("Line3D", True)
            Dim pApfieldHydroid As ApField
            With pApl.Fields
                pApfieldHydroid = .Create("HYDROID", ApField.ApFieldMustExist.apFieldRequired)
                .Add(pApfieldHydroid, pApfieldHydroid.TagName)
            End With
            myApLayers.Add(pApl, pApl.TagName)
            myHashTable.Add(pApl.TagName, gpValLine)
            'output smooth 3d line
            pApl = myApLayers.Create("SmoothLine3D", False, ApLayer.ApLayerType.apFeatLayer, ApLayer.ApLayerCreation.apLayAsNeeded)
            With pApl.Fields
                pApfieldHydroid = .Create("LINE3DID", ApField.ApFieldMustExist.apFieldCreate)
                .Add(pApfieldHydroid, pApfieldHydroid.TagName)
            End With
            myApLayers.Add(pApl, pApl.TagName)
            myHashTable.Add(pApl.TagName, gpValSmoothline3D)

            'here's the key call to get aplayers from input gpvalue collection set
            Dim myApLayers1 As ApLayers '  aplayer collection need to passed with the updated aplayer(s) by ByRef
            Dim errMsg1 As String
            ' Returns the resolved layer collection; any non-empty errMsg1 aborts the run after
            ' the error is reported.
            myApLayers1 = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, myApLayers, myHashTable, errMsg1, pSRin)
            If errMsg1 <> "" Then
                message.AddError(2, errMsg1)
                Return
            End If

            'run geoproc
            Dim pApl_SmoothLine3D As ApLayer
            ' Taken from the resolved collection before the operation runs, because its name and
            ' feature class path are needed to publish the output afterwards.
            pApl_SmoothLine3D = myApLayers1.GetApLayerByTagName("SmoothLine3D")
            ' Performs the smoothing on the resolved layers and reports progress and cancellation
            ' through trackcancel and message; a non-empty errMsg1 ends the run.
            ArcHydroOp.Smooth3DLine(myApLayers1, ApConfig.AppDebugLevel, trackcancel, message, errMsg1)
            If errMsg1 <> "" Then
                message.AddError(2, errMsg1)
                Return
            End If
            'add the output to map and set parameter value
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                gpValSmoothline3D = m_gpUtilities.CreateParameterValue(pApl_SmoothLine3D.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(gpValSmoothline3D, paramvalues.Element(m_smoothline3dIndex))
                m_gpUtilities.AddToMap(gpValSmoothline3D, pApl_SmoothLine3D.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, pApl_SmoothLine3D)
                gpParamSmoothline3D.Value.SetAsText(pApl_SmoothLine3D.FullDataPathFC)
            End If


        Catch ex As Exception
            ' Any unexpected failure is reported as one error with code 2 holding the full
            ' exception text.
            message.AddError(2, ex.ToString)

        End Try

    End Sub

    Private ReadOnly Property IGPFunction2_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
    End Sub

    Private ReadOnly Property IGPFunction2_FullName() As ESRI.ArcGIS.esriSystem.IName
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

    Private ReadOnly Property IGPFunction2_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then
            Else

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Runs from Validate when values are to be updated, and keeps the latest values in
    ''' m_parameters for the InternalValidate call that follows.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            'Customize the tool's parameter values here
            m_parameters = paramvalues

            'if user set line3d, update smoothline3d parameter with same folder and appropriate file name.

            Dim gpParamLine As IGPParameter
            Dim gpValLine As IGPValue

            gpParamLine = paramvalues.Element(m_line3dIndex)
            gpValLine = m_gpUtilities.UnpackGPValue(gpParamLine)
            ' Only a non-empty input is used to derive the output's properties from the
            ' environment; the adjusted output value is packed back into its parameter.
            If Not gpValLine.IsEmpty Then
                Dim gpVal1 As IGPValue
                Dim gpParam1 As IGPParameter
                gpParam1 = paramvalues.Element(m_smoothline3dIndex)
                gpVal1 = m_gpUtilities.UnpackGPValue(gpParam1)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValLine, gpVal1)
                m_gpUtilities.PackGPValue(gpVal1, gpParam1)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try


    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
            ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function
#End Region
#End Region


End Class
