' Sets up Arc Hydro target locations from a chosen DEM. ParameterInfo finds or loads the Arc Hydro
' program manager (m_apProgMgr) together with its config node and project name, which Validate and
' Execute reuse, and it builds the single DEM parameter. Validate and Execute both fill in the
' configured DEM layer when the supplied value fails validation. Execute builds or opens a
' geodatabase named after the DEM's folder and makes sure it has a "Layers" feature dataset and
' unique-id tables. It then writes the vector and raster locations into the config node. Execute
' uses m_parameters, which Validate sets by calling ParameterInfo.
#Region " Imports "
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ApFramework9
Imports ApUniqueIDMgr
#End Region

<ComClass("82f0fe57-5f5b-43d1-88bf-3625513f612a", "33247074-eb9e-4730-806c-9411d8862728", "3553ceab-ac2e-4e1f-91c9-c678e2a8bdc3")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.SetBatchTargetLocations")> _
Public Class AHSetBatchTargetLocations
    Implements IGPFunction
#Region "class members"
    ''' <summary>
    ''' Used to validate parameter values and to pack and unpack them. ParameterInfo and Validate
    ''' recreate it when it is Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities = New GPUtilitiesClass
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass
    Private m_metaDataFile As String = "SetBatchTargetLocations_archydro.xml"
    Private m_parameters As IArray
    Private m_helpContextID As Long = 60010001

    ''' <summary>
    ''' Shared by all three entry points. It is either taken from the current map or loaded from
    ''' ArcHydroTools.xml in ParameterInfo.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Config node used for every layer lookup. It is replaced by the node that LoadXml returns
    ''' when no manager was found in the map.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Only the branch where the manager comes from the map assigns this, so it stays Nothing after
    ''' a fresh XML load.
    ''' </summary>
    Private m_ahProjName As String

#End Region

#Region "Implement IGeoProcessorFunction"
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Set Batch Target Locations"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "SetBatchTargetLocations"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim pGPFuncFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' The string passed to the factory matches the Name property, so the factory can
            ' resolve this tool's name object.
            Return CType(pGPFuncFactory.GetFunctionName("SetBatchTargetLocations"), IName)
        End Get
    End Property

    'implement if your function outputs variables
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' The tool reports itself as licensed on every call, with no check.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try

                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New GPUtilities
                End If


                ' the confignode
                ' Step 1, get application manager
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' With no manager attached to the map, a new one is loaded from the application
                ' path and its config node name is kept for later lookups.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgrClass
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else

                    ' which project node?
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, _
                        m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

                End If

                ' get the layers from ArcHydroTools.xml
                ' add it to dem and set it
                ' after the geoprocessing, set the parameter based on the input parameter
                Dim pParams As IArray = New ArrayClass
                Dim player As ApLayer
                Dim gpparameter As IGPParameterEdit
                Dim pname As String

                ' dem
                player = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", pname, True)
                ' Builds the only parameter, a required input named in_dem_raster, prefilled from
                ' the configured DEM layer. Because it is the only one, the rest of the class
                ' reads it at index 0.
                gpparameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", _
                    player, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
                    esriGPParameterType.esriGPParameterTypeRequired)
                pParams.Add(gpparameter)

                Return pParams
            Catch ex As Exception
                ' Any failure yields Nothing instead of an exception. Validate then caches Nothing
                ' in m_parameters.
                Return Nothing
            Finally
                ' A full collection after every call, including a failed one, prompts release of
                ' COM objects created while building the parameter.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property


    Public Function Validate(ByVal paramvalues As IArray, _
            ByVal updateValues As Boolean, _
            ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate

        ' The parameter definitions are built once and reused by later Validate and Execute calls.
        If m_parameters Is Nothing Then
            m_parameters = ParameterInfo()
        End If

        If (m_gpUtilities Is Nothing) Then
            m_gpUtilities = New GPUtilities
        End If

        Dim outGpMessages As IGPMessages
        outGpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Dim pGpMessage As IGPMessage

        ' validate the input
        pGpMessage = outGpMessages.GetMessage(0)
        Dim bIsUnpacked As Boolean

        ' When the DEM value is invalid, the configured DEM layer's value is packed into the
        ' parameter instead.
        If (pGpMessage.IsError()) Then
            Dim convertedParameter As IGPParameter
            convertedParameter = paramvalues.Element(0)
            Dim in_watershed_values As IGPValue
            in_watershed_values = m_gpUtilities.UnpackGPValue(convertedParameter)

            Dim player As ApLayer
            Dim pname As String
            Dim pGPValue As IGPValue


            player = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", pname, True)
            pGPValue = ApConfigGPNoAHD.GPValueFromApLayer(pname, player, esriGPParameterDirection.esriGPParameterDirectionInput)

            ' Packing writes into the parameter object held by paramvalues, so the second
            ' InternalValidate below sees the substituted value.
            m_gpUtilities.PackGPValue(pGPValue, convertedParameter)
            bIsUnpacked = True
        End If

        '
        ' recompute if any layers have been changed.


        If bIsUnpacked Then
            ' Revalidates only after a substitution, so the returned messages describe the value
            ' now in place.
            outGpMessages = m_gpUtilities.InternalValidate(m_parameters, _
                paramvalues, updateValues, True, envMgr)
        End If

        Return outGpMessages

    End Function


    Public Sub Execute(ByVal paramvalues As IArray, _
                ByVal trackcancel As ITrackCancel, _
                ByVal envMgr As IGPEnvironmentManager, _
                ByVal message As IGPMessages) Implements IGPFunction.Execute

        Dim outGpMessage As IGPMessages
        Dim player As ApLayer
        Dim playerlayers, playerlayers_subs As ApLayers
        Dim demname As String
        Dim dempath As String
        Dim fullpathname As String
        Try

            ' Validates with updateValues False, so the values the user supplied are not changed
            ' here.
            outGpMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim pGpMessage As IGPMessage

            Dim bIsUnpacked As Boolean
            ' An error in any message triggers revalidation, even when message 0 itself is not an
            ' error.
            If (outGpMessage.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                bIsUnpacked = True
            End If
            pGpMessage = outGpMessage.GetMessage(0)
            If (pGpMessage.IsError()) Then

                Dim convertedParameter As IGPParameter
                convertedParameter = paramvalues.Element(0)
                Dim in_dem_values As IGPValue
                in_dem_values = m_gpUtilities.UnpackGPValue(convertedParameter)

                Dim pgpvalue As IGPValue
                Dim pname As String


                player = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", pname, True)
                pgpvalue = ApConfigGPNoAHD.GPValueFromApLayer(pname, player, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pgpvalue, convertedParameter)
                bIsUnpacked = True

            End If
            '
            ' recompute if any layers have been changed.

            If bIsUnpacked Then
                outGpMessage = m_gpUtilities.InternalValidate(m_parameters, _
                paramvalues, False, False, envMgr)
            End If
            ' The flag is reset and reused to mean the DEM is still invalid after any
            ' substitution.
            bIsUnpacked = False

            pGpMessage = outGpMessage.GetMessage(0)
            If (pGpMessage.IsError()) Then
                ' Stops before any geodatabase work when even the configured DEM cannot satisfy
                ' the parameter.
                message.AddError(2, "in_dem_raster not defined properly.")
                bIsUnpacked = True
            End If
            'validate paramvalues(0)
            If bIsUnpacked Then
                Exit Sub
            End If
            '
            ' get dem variables
            '
            Dim convertedParameterA As IGPParameter
            convertedParameterA = paramvalues.Element(0)
            Dim in_dem_valuesA As IGPValue
            ' The value is unpacked again because it may have been repacked above.
            in_dem_valuesA = m_gpUtilities.UnpackGPValue(convertedParameterA)
            Dim layerhash As Hashtable

            playerlayers = New ApLayers
            ' Describes a raster-file layer tagged "DEM" that acts as a template for resolving the
            ' GP value against the config.
            player = playerlayers.Create("DEM", True, ApLayerType.ApLayerTypeRasterFile, ApLayerCreation.ApLayerCreationNone, _
                Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", _
                ApHas.ApHasNone, ApHas.ApHasNone, "", True)

            playerlayers.Add(player, player.TagName)

            layerhash = New Hashtable
            ' The hash links the template's tag to the user's value, letting the config helper
            ' match them.
            layerhash.Add(player.TagName, in_dem_valuesA)

            ' demname comes back empty on success; otherwise it holds the error text reported
            ' below.
            playerlayers_subs = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                m_ahProjName, playerlayers, layerhash, demname, Nothing)

            If demname <> "" Then
                message.AddError(2, demname)
                Exit Sub
            End If

            player = playerlayers_subs.GetApLayerByTagName("DEM")

            ' The resolved DEM layer is treated as a raster layer. Its raster supplies the spatial
            ' reference for a new dataset.
            Dim pfilelayer As IRasterLayer = CType(player.pLayer, IRasterLayer)
            Dim pRaster As IGeoDataset = pfilelayer.Raster


            ' dempath is filled through the call's output argument and becomes the folder where
            ' the geodatabase is created.
            Dim layerFullPath As String = ApConfigGPNoAHD.GetApLayerFullPath(player, dempath)
            fullpathname = dempath
            Dim dir1 = New DirectoryInfo(fullpathname)
            Dim layersName = "Layers"

            Dim location = fullpathname
            ' The geodatabase takes the last folder name. For example, a DEM folder C:\data\basin
            ' gives a file geodatabase basin.gdb inside that same folder.
            Dim Gdbname = dir1.Name
            ' A location type of 0 selects an MDB workspace. Any other number selects a file
            ' geodatabase. A non-numeric value makes CDbl throw, and the outer handler reports it.
            Dim sclocation = CStr(m_apProgMgr.GetLocationType("HydroConfig", 0))
            Dim pworkspace As IWorkspace
            Dim bsearchOnly As Boolean
            'Create geodatabase in folder
            If CDbl(sclocation) = 0 Then
                pworkspace = m_apProgMgr.pUtils.CreateMDBWorkSpace(Gdbname, bsearchOnly, location)
            Else
                pworkspace = m_apProgMgr.pUtils.Try2OpenOrCreateFileGDB(location, Gdbname & ".gdb", 0, bsearchOnly, Nothing, True)
            End If

            Dim pfeatDataset As IFeatureDataset

            If Not pworkspace Is Nothing Then
                Dim pFWorkspace As IFeatureWorkspace

                pFWorkspace = pworkspace
                ' A missing dataset makes OpenFeatureDataset throw. The exception is swallowed so
                ' the next step creates the dataset instead.
                Try
                    pfeatDataset = pFWorkspace.OpenFeatureDataset(layersName)
                Catch ex As Exception

                End Try

                If (pfeatDataset Is Nothing) Then
                    ' A new "Layers" dataset uses the DEM raster's spatial reference, so vector
                    ' outputs match the DEM's coordinate system.
                    pfeatDataset = m_apProgMgr.pUtils.CreateDataset(layersName, pworkspace, _
                        pRaster.SpatialReference)
                End If

                Dim APPPRE As String = m_apProgMgr.GetAppConst(ApProgConstants.ApProgConstantsPre)
                Dim appPost As String = m_apProgMgr.GetAppConst(ApProgConstants.ApProgConstantsPost)

                ' Unique-id tables are built from the application's prefix and postfix constants
                ' so features created later can receive ids.
                m_apProgMgr.CreateUniqueIdTables(pworkspace, APPPRE, appPost, "LAYERKEY", "HYDROID", "LAYERNAME", "", "IDNAME")
            End If
            ' When the workspace could neither be opened nor created, the tool reports the
            ' geodatabase name and folder and stops before updating the config.
            If pworkspace Is Nothing Then
                message.AddError(2, "Geodatabase " & Gdbname & " could not be opened or created in " & location & ".")
                Exit Sub
            End If
            ' The workspace's own path replaces the folder path, so the vector location refers to
            ' the geodatabase itself.
            location = pworkspace.PathName
            ' The vector location refers to the geodatabase with its "Layers" dataset. The raster
            ' location stays the DEM folder.
            Dim sc As Boolean = m_apProgMgr.SetVectorLocation(m_configNodeName, location, layersName)
            m_apProgMgr.SetRasterLocation(m_configNodeName, fullpathname, layersName)

        Catch ex As Exception

            ' Any unexpected failure is reported as a tool error with the full exception text, not
            ' rethrown.
            message.AddError(2, ex.ToString)
        Finally

        End Try

    End Sub

#End Region


End Class
