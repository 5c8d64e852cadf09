' Defines a geoprocessing tool that takes a DEM raster layer and derives a work folder from the
' DEM's path. It opens or creates a geodatabase there, makes sure a feature dataset named after
' the current map exists, and records the raster and vector locations in the project
' configuration. ParameterInfo builds the three-entry parameter array and stores it and the entry
' indices in fields; Validate and Execute reuse those fields. Both methods fill in a default DEM
' from the configuration when the first validation message is an error, then validate again.
' Execute ends by writing the resolved folder and workspace paths into the two derived output
' parameters.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ApHydroConstants
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster

<ComClass(AHSetBatchTargetLocations.ClassID, AHSetBatchTargetLocations.InterfaceID, AHSetBatchTargetLocations.EventsId),
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.SetBatchTargetLocations")>
Public Class AHSetBatchTargetLocations
    Implements IGPFunction2

    Const ClassID = "82f0fe57-5f5b-43d1-88bf-3625513f612a"
    Const InterfaceID = "33247074-eb9e-4730-806c-9411d8862728"
    Const EventsId = "3553ceab-ac2e-4e1f-91c9-c678e2a8bdc3"

#Region "Variables"

    Private m_metaDataFile As String = "SetBatchTargetLocations_archydro.xml"
    ''' <summary>
    ''' Returned through HelpContext as an Integer; the value is below 2^31, so the implicit
    ''' narrowing succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60010001
    Private m_gpUtilities As IGPUtilities
    Private m_geoProcessor As IGeoProcessor
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap before anything in this class assigns it; it is set from LoadXml
    ''' only when no project manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahProjName As String
    Private m_ahdName As String
    ''' <summary>
    ''' The DEM index is recorded but Validate and Execute read the DEM with a literal 0, so the DEM
    ''' entry must stay first in ParameterInfo.
    ''' </summary>
    Private m_demIndex As Integer
    Private m_rasterLocationIndex As Integer
    Private m_vectorLocationIndex As Integer
    ''' <summary>
    ''' Cached by ParameterInfo and built lazily by Validate; Execute uses it and m_gpUtilities
    ''' without a check, so ParameterInfo or Validate must run before Execute.
    ''' </summary>
    Private m_parameters As IArray


#End Region

#Region "IGPFunction2 Members"

    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub

    Public ReadOnly Property Name As String Implements IGPFunction2.Name
        Get
            Return "SetBatchTargetLocations"
        End Get

    End Property

    Public ReadOnly Property DisplayName As String Implements IGPFunction2.DisplayName
        Get
            Return "Set Batch Target Locations"
        End Get

    End Property

    Public ReadOnly Property FullName As IName Implements IGPFunction2.FullName
        Get
            ' Looks up the tool's name object through the factory with the same string that Name
            ' returns, so the two strings must stay identical.
            Dim toolFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return toolFactory.GetFunctionName("SetBatchTargetLocations")

        End Get

    End Property

    Public Function [GetRenderer](ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer

        Return Nothing

    End Function

    Public ReadOnly Property HelpContext As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID As UID Implements IGPFunction2.DialogCLSID
        Get

        End Get

    End Property

    ''' <summary>
    ''' Rebuilds the parameter array on every read: the required input DEM at index 0, then two
    ''' derived string outputs at indexes 1 and 2. It also refreshes the project manager and names
    ''' that Validate and Execute depend on.
    ''' </summary>
    Public ReadOnly Property ParameterInfo As IArray Implements IGPFunction2.ParameterInfo
        Get
            Dim demParamName As String
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If
                'get dem layer
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, _
                                                                      m_apProgMgr.pMap.Name, _
                                                                      m_apProgMgr.pMap)
                End If

                Dim parameters As IArray = New Array
                Dim parameter As IGPParameterEdit3 = New GPParameter
                Dim dParam As IGPParameterEdit
                Dim layer As ApLayer
                ' Resolves the DEM layer from the configuration so the input parameter can be
                ' built with that layer as its starting value.
                layer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                      "DEM", demParamName, True, ApLayer.ApLayerType.ApUndefined, _
                                                      esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, _
                                                      ApLayer.ApHas.ApNone, Nothing)
                parameter = ApConfigGP.GetGPParameterFromApLayer("", layer, _
                                                                     "in_dem_raster", _
                                                                     esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                     esriGPParameterType.esriGPParameterTypeRequired, 0)

                parameters.Add(parameter)
                m_demIndex = 0
                ' The derived outputs start empty; only Execute gives them text.
                dParam = ApConfigGP.GetGPParameterString(Nothing, "rasterlocation", "Raster Location", _
                                                         esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                         esriGPParameterType.esriGPParameterTypeDerived)
                parameters.Add(dParam)
                m_rasterLocationIndex = 1

                dParam = ApConfigGP.GetGPParameterString(Nothing, "vectorlocation", "Vector Location", _
                                                         esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                         esriGPParameterType.esriGPParameterTypeDerived)
                parameters.Add(dParam)
                m_vectorLocationIndex = 2

                m_parameters = parameters

                Return parameters
            Catch ex As Exception

                ' Any failure while building parameters yields Nothing, which Validate would then
                ' cache in m_parameters.
                Return Nothing
            Finally
                ' Forces a full garbage collection and waits for pending finalizers on every read,
                ' whether the array was built or not.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validates against the cached parameter array and may change the DEM value in paramvalues so
    ''' that a default DEM from the configuration appears.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                                                    ByVal envMgr As IGPEnvironmentManager) _
                                                    As IGPMessages Implements IGPFunction2.Validate
        'need to use this part of code to reserve "mapname" variable across this class
        If m_parameters Is Nothing Then
            m_parameters = Me.ParameterInfo
        End If
        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New GPUtilities
        End If

        ' The messages line up with the parameters, so message 0 reports on the DEM entry.
        Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                        updateValues, True, envMgr)
        Dim gpMessage As IGPMessage
        Dim demParam As ApLayer
        Dim pgpParameter As IGPParameter
        Dim gpValue As IGPValue
        Dim demParamName As String
        Dim needRevalidation As Boolean

        'set default value for dem parameter
        gpMessage = gpMessages.GetMessage(0)
        ' When the DEM entry fails, for example because it is empty, the configured DEM layer is
        ' packed into it and validation runs again so the returned messages reflect the new value.
        If (gpMessage.IsError) Then
            pgpParameter = paramvalues.Element(0)
            gpValue = m_gpUtilities.UnpackGPValue(pgpParameter)

            demParam = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                  "DEM", demParamName, True, ApLayer.ApLayerType.ApUndefined, _
                                                  esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, _
                                                  ApLayer.ApHas.ApNone, Nothing)
            gpValue = ApConfigGP.GPValueFromApLayer(demParamName, demParam, _
                                                    esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(gpValue, pgpParameter)
            needRevalidation = True
        End If
        If needRevalidation Then
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                                               updateValues, True, envMgr)
        End If
        Return gpMessages
    End Function

    ''' <summary>
    ''' Runs the tool: it resolves the DEM, opens or creates the geodatabase and feature dataset,
    ''' stores both locations in the configuration and fills the derived outputs. Every failure is
    ''' reported through message instead of being thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Try
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                            False, False, envMgr)
            Dim needRevalidation As Boolean
            ' Any error-level message, even one not on the DEM, triggers a second validation after
            ' the default-DEM step.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                needRevalidation = True
            End If
            Dim gpMessage As IGPMessage
            Dim demParam As ApLayer
            Dim pgpParameter As IGPParameter
            Dim gpValue As IGPValue
            Dim demParamName As String

            'set default value for dem parameter
            gpMessage = gpMessages.GetMessage(0)
            If (gpMessage.IsError) Then
                pgpParameter = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(pgpParameter)

                demParam = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                      "DEM", demParamName, True, ApLayer.ApLayerType.ApUndefined, _
                                                      esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNone, _
                                                      ApLayer.ApHas.ApNone, Nothing)
                gpValue = ApConfigGP.GPValueFromApLayer(demParamName, demParam, _
                                                        esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, pgpParameter)
                needRevalidation = True
            End If
            If needRevalidation Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                                                   False, False, envMgr)
            End If
            ' After the default has had its chance, a DEM entry that still fails validation stops
            ' the run with a single error.
            needRevalidation = False
            'test the parameters for setting DEM
            gpMessage = gpMessages.GetMessage(0)
            If (gpMessage.IsError) Then
                message.AddError(2, "in_dem_raster not defined properly.")
                needRevalidation = True
            End If
            If needRevalidation Then
                Return
            End If

            pgpParameter = paramvalues.Element(0)
            Dim demGPValueIn As IGPValue = m_gpUtilities.UnpackGPValue(pgpParameter)
            ' A one-entry table keyed by the DEM tag lets GetApLayersByGPValueCollection resolve
            ' the layer from the user's GP value.
            Dim gpValueTable As New Hashtable
            Dim layers As New ApLayers
            Dim layer As ApLayer

            'First, get the layer object from the config file.
            layer = layers.Create("DEM", True)
            layers.Add(layer, layer.TagName)
            gpValueTable.Add(layer.TagName, demGPValueIn)
            Dim layersby As ApLayers
            Dim errMsg As String
            layersby = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                     layers, gpValueTable, errMsg, Nothing, "", False)
            ' A non-empty errMsg from the lookup aborts before any workspace is touched.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If
            Dim demLayer As ApLayer = layersby.GetApLayerByTagName("DEM")
            Dim demRasterLayer As IRasterLayer = CType(demLayer.pLayer, IRasterLayer)
            Dim aoiDS As IGeoDataset = demRasterLayer.Raster

            'ApConfigGP.GetApLayerFullPath will get the proper path 
            Dim aoiName As String
            ' aoiName, as filled by this call, becomes the instance folder; the returned areaName
            ' is not used further.
            Dim areaName As String = ApConfigGP.GetApLayerFullPath(demLayer, aoiName)

            Dim instancePath As String = aoiName
            Dim instanceDir As New IO.DirectoryInfo(instancePath)

            'if in ArcMap try to get the name of map. 
            'Otherwise, set it to Layers
            Dim strMapName As String = "Layers"
            ' Falls back to "Layers" both when no project manager is tied to a map and when
            ' reading the map name throws.
            Try
                If ApConfigGP.ApProgMgrInMap IsNot Nothing Then

                    Dim apMap As IMap = ApConfigGP.ApProgMgrInMap.pMap
                    strMapName = apMap.Name
                End If
            Catch ex As Exception
                strMapName = "Layers"
            End Try

            ' The geodatabase is named after the last folder in the path. For example, an instance
            ' path C:\Work\Basin1 gives gdbName Basin1, and the file geodatabase branch opens or
            ' creates Basin1.gdb inside C:\Work\Basin1.
            Dim gdbName As String = instanceDir.Name
            Dim dirName As String = instancePath
            ' The configured location type is parsed as a number: 0 selects CreateMDBWorkSpace,
            ' and any other number selects the file geodatabase routine. Non-numeric text throws
            ' and ends in the outer Catch.
            Dim strLocationType As String = m_apProgMgr.GetLocationType("HydroConfig", 0)
            Dim isGDBexist As Boolean
            Dim ws As IWorkspace
            If CDbl(strLocationType) = 0 Then
                ws = m_apProgMgr.pUtils.CreateMDBWorkSpace(gdbName, isGDBexist, dirName)
            Else
                ws = m_apProgMgr.pUtils.Try2OpenOrCreateFileGDB(dirName, gdbName & ".gdb", 0, _
                                                                 isGDBexist, Nothing, True)
            End If

            Dim pFDS As IFeatureDataset 'Feature Dataset
            If Not ws Is Nothing Then

                'Checking to see if feature dataset exists
                Dim pFWS As IFeatureWorkspace
                pFWS = CType(ws, IFeatureWorkspace)

                'Checking to see if feature dataset exists
                Try

                    ' OpenFeatureDataset throws when the dataset is missing; the exception is
                    ' swallowed so pFDS stays Nothing and the dataset is created next, using the
                    ' DEM raster's spatial reference.
                    pFDS = pFWS.OpenFeatureDataset(strMapName)

                Catch ex As Exception

                End Try

                If pFDS Is Nothing Then

                    ' If feature dataset does not exist, create it.'uses the file name to name the feature dataset 
                    pFDS = m_apProgMgr.pUtils.CreateDataset(strMapName, ws, aoiDS.SpatialReference)
                End If

                'Creating unique id tables
                m_apProgMgr.CreateUniqueIdTables(ws, ApConfigWork.C_HYDROIDTABLENAME, _
                                                      ApConfigWork.C_LAYERKEYTABLENAME, _
                                                 "LAYERKEY", "HYDROID", _
                                                 "LAYERNAME", "")
            End If
            'Resetting Vector Location

            If ws Is Nothing Then
                ' Reached when neither workspace routine returned a workspace; no locations are
                ' changed in that case.
                message.AddError(2, "Geodatabase " & gdbName & " could not be opened or created in " & dirName & ".")
                Exit Sub
            End If
            ' From here dirName holds the workspace's own path, so the vector location points at
            ' the geodatabase, not at the folder that contains it.
            dirName = ws.PathName

            Dim setVectorLocationStatus As Boolean = m_apProgMgr.SetVectorLocation(m_configNodeName, _
                                                                                   dirName, _
                                                                                       strMapName)

            ' The raster location is the plain instance folder, keyed by the same map name as the
            ' vector location.
            m_apProgMgr.SetRasterLocation(m_configNodeName, instancePath, strMapName)
            'Resetting Raster Location

            Dim paramValueRaste As IGPParameter = paramvalues.Element(m_rasterLocationIndex)
            ' The derived outputs report the same two paths just written to the configuration: the
            ' folder at index 1 and the workspace path at index 2.
            paramValueRaste.Value.setAsText(instancePath)

            Dim paramValueFD As IGPParameter = paramvalues.Element(m_vectorLocationIndex)
            paramValueFD.Value.setAsText(dirName)
        Catch ex As Exception
            ' Any unexpected exception becomes one error message with the full exception text.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub

#End Region

#Region "obsolete function"

    ''' <summary>
    ''' Members with a 1 suffix implement no interface member, and their empty bodies return default
    ''' values.
    ''' </summary>
    Public ReadOnly Property DialogCLSID1 As UID
        Get

        End Get
    End Property

    Public ReadOnly Property DisplayName1 As String
        Get

        End Get
    End Property

    Public Sub Execute1(paramvalues As IArray, TrackCancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages)

    End Sub

    Public ReadOnly Property FullName1 As IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(pParam As IGPParameter) As Object
    End Function

    Public ReadOnly Property HelpContext1 As Integer
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile1 As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Public ReadOnly Property MetadataFile1 As String
        Get

        End Get
    End Property

    Public ReadOnly Property Name1 As String
        Get

        End Get
    End Property

    Public ReadOnly Property ParameterInfo1 As IArray
        Get
        End Get
    End Property

    ''' <summary>
    ''' UpdateMessages and UpdateParameters are interface members with empty bodies, so all
    ''' default-DEM handling happens in Validate and Execute.
    ''' </summary>
    Public Sub UpdateMessages(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager, Messages As IGPMessages) Implements IGPFunction2.UpdateMessages

    End Sub

    Public Sub UpdateParameters(paramvalues As IArray, pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

    End Sub

    Public Function Validate1(paramvalues As IArray, updateValues As Boolean, envMgr As IGPEnvironmentManager) As IGPMessages

    End Function

#End Region

End Class
