' Implements a geoprocessing tool that fills sinks in a DEM raster and writes the result as a
' HydroDEM raster, optionally leaving the cells inside given deranged polygons unfilled.
' ParameterInfo builds the five parameters and takes their defaults from the ArcHydro layer
' configuration. Validate checks user values, falls back to the configured DEM and HydroDEM layers
' when those fail, and updates the output's properties from the DEM. Execute repeats that
' fallback, resolves the values into ArcHydro layers, runs Fill, and saves a permanent grid. The
' program manager, config node name and project name are shared state written by ParameterInfo and
' Execute, and Execute validates against m_parameters, which only Validate fills.
Imports System
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.GeoAnalyst



Imports ESRI.ArcGIS.Framework


Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE

Imports SA = ESRI.ArcGIS.SpatialAnalyst

''' <summary>
''' Registers the tool as a COM class with fixed class, interface and event GUIDs and a ProgId, so
''' it can be created by that ProgId.
''' </summary>
<ComClass("085c7ee2-7a10-403c-8657-7f3817a014c5", "e14d3cf9-17f0-4e13-822a-08b5c159ad6c", "52bc0c31-81e3-4284-93ab-97dff0c17643"), _
   ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFillSinks")> _
Public Class AHFillSinks
    Implements IGPFunction

#Region "class members"
   
    ''' <summary>
    ''' File name returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "FillSinks_archydro.xml"

    ''' <summary>
    ''' Returned through the Integer-typed HelpContext; the value fits in an Integer, so the
    ''' narrowing keeps it.
    ''' </summary>
    Private m_helpContextID As Long = 60030008

    'a reference to the utilities object
    Private m_gpUtilities As IGPUtilities3 = New GPUtilities

    'a reference to the geoprocessor object
    Private m_geoProcessor As IGeoProcessor2 = New GeoProcessor

    'ArcHydro member
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr

    ''' <summary>
    ''' Set only when an ArcHydro program manager already exists in the map; otherwise it keeps its
    ''' earlier value, possibly Nothing.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Used as the lookup key for the map's program manager, and overwritten with the node name
    ''' returned by LoadXml when the config file has to be loaded.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Full path of the ArcHydroTools.xml config, set only when the program manager has to be
    ''' created from that file.
    ''' </summary>
    Private m_ahdName As String
    'ArcHydro member cache
    Private m_parameters As IArray

#End Region


#Region "IGPFunction Members"
    ''' <summary>
    ''' Must equal the name FullName passes to the factory, or the tool's full name cannot be
    ''' resolved.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "FillSinks"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Fill Sinks"
        End Get
    End Property
    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            'Return the fullname of the tool.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Looks the tool up by the same "FillSinks" name that Name returns.
            Return factory.GetFunctionName("FillSinks")
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing leaves parameter rendering to the default.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' Pairs with HelpFile to open this tool's topic in the compiled help file.
    ''' </summary>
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
    ''' <summary>
    ''' No license check is made here, so the tool always reports itself as licensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            'Return the name of the metadata file associated with this tool.
            Return m_metaDataFile
        End Get
    End Property
    ''' <summary>
    ''' Nothing tells the framework to build the standard dialog from ParameterInfo.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            'If ArcGIS should display the default dialog then return null
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Builds the parameters in a fixed order: 0 DEM, 1 HydroDEM, 2 fill threshold, 3 deranged
    ''' polygons, 4 IsSink switch. Validate and Execute read values by these indices, so reordering
    ''' here breaks both.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim pGpLongDomain As IGPNumericDomain
            Dim pGpBooleanDomain As IGPDomain
            Try
                ' Recreates the utilities object if it has been released, because later steps rely
                ' on it.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' Reuses the ArcHydro program manager already attached to the current map, if one
                ' exists, so defaults follow the map's project.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Without a map manager, a new one is loaded from the config file in the
                ' application path. Its returned node name becomes the key for the GetApLayer
                ' calls below.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' Derives the project name from the map so layer lookups target that project.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, _
                            m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParamArr As IArray
                pParamArr = New ESRI.ArcGIS.esriSystem.Array

                Dim pApLayer As ApFramework9.ApLayer
                Dim strOutputPath As String

                Dim pGpParam As IGPParameterEdit
                Dim pGpParam2 As IGPParameterEdit

                ' Resolves the configured DEM layer into a default input value; strOutputPath is
                ' filled by reference, but an empty path is passed for the input parameter.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strOutputPath, True)
                pGpParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pParamArr.Add(pGpParam)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strOutputPath, True)
                ' The output path written by the HydroDEM lookup becomes the default location of
                ' the output raster.
                pGpParam2 = ApConfigGPNoAHD.GetGPParameterFromApLayer(strOutputPath, pApLayer, "out_hydrodem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pParamArr.Add(pGpParam2)

                ' Threshold values must be at least 1 (inclusive), with no upper bound; the
                ' parameter itself is a double.
                pGpLongDomain = New GPNumericDomain
                pGpLongDomain.LowLimit = 1
                pGpLongDomain.LowLimitInclusive = True

                pGpParam = New GPParameter
                With pGpParam
                    'the internal parameter name
                    .Name = "fill_threshold"
                    'the parameter label that appears in the tool dialog
                    .DisplayName = "Fill Threshold"
                    'the parameter's data type & name of the data type object
                    .DataType = New GPDoubleType
                    'the direction of the parameter
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    'esriGPParameterType: required, optional, or derived
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    'Assign Domain
                    .Domain = pGpLongDomain
                End With
                pParamArr.Add(pGpParam)

                ' The deranged-polygon parameter is optional, and its default is cleared so that
                ' Execute runs the plain fill unless polygons are supplied.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DerangedPoly", strOutputPath, True)
                pGpParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(strOutputPath, pApLayer, "in_deranged_poly_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pGpParam.Value = Nothing
                pParamArr.Add(pGpParam)

                ' Boolean domain whose true and false keywords are ISSINK_YES and ISSINK_NO.
                pGpBooleanDomain = ApConfigGPNoAHD.ReturnBooleanDomain("ISSINK_YES", "ISSINK_NO")

                pGpParam = New GPParameter
                With pGpParam
                    'the internal parameter name
                    .Name = "use_issinkfield"
                    'the parameter label that appears in the tool dialog
                    .DisplayName = "Use IsSink field"
                    'the parameter's data type & name of the data type object
                    .DataType = New GPBooleanType
                    'the direction of the parameter
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    'esriGPParameterType: required, optional, or derived
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    'Assign Domain
                    .Domain = pGpBooleanDomain
                    ' Ties this switch to the deranged-polygon parameter, because the IsSink field
                    ' is only read from those polygons.
                    .AddDependency("in_deranged_poly_features")
                End With
                pParamArr.Add(pGpParam)

                Return pParamArr
            Catch ex As Exception
                MsgBox("Ex paraminfo " & ex.ToString)
                Return Nothing
            Finally
                ' Drops the domain references, forces a collection and waits for finalizers, so
                ' the COM wrappers released here are finalized before returning.
                pGpLongDomain = Nothing
                pGpBooleanDomain = Nothing
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        ' The parameter definitions are built once and cached; Execute later validates against
        ' this same cached array.
        If m_parameters Is Nothing Then
            m_parameters = ParameterInfo
        End If

        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
        End If

        ' The code reads message i as the validation result of parameter i, so messages 0 and 1
        ' belong to the DEM and HydroDEM.
        Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

        Dim gpValue As IGPValue
        Dim gpParam As IGPParameter
        Dim apLayer As ApFramework9.ApLayer
        Dim shouldAG As Boolean
        Dim errMsg As String
        Dim gpMessage As IGPMessage

        ' When the DEM value fails validation, it is replaced by the DEM layer from the ArcHydro
        ' configuration; the unpacked user value is overwritten before use.
        gpMessage = gpMessages.GetMessage(0)
        If gpMessage.IsError Then
            gpParam = paramvalues.Element(0)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", errMsg, True)
            gpValue = ApConfigGPNoAHD.GPValueFromApLayer(errMsg, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(gpValue, gpParam)
            shouldAG = True
        End If

        ' The same fallback for the HydroDEM output, using the configured HydroDEM layer and its
        ' path.
        gpMessage = gpMessages.GetMessage(1)
        If gpMessage.IsError Then
            gpParam = paramvalues.Element(1)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", errMsg, True)
            gpValue = ApConfigGPNoAHD.GPValueFromApLayer(errMsg, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(gpValue, gpParam)
            shouldAG = True
        End If

        ' Validation is rerun only after a substitution, so the returned messages describe the
        ' substituted values.
        If shouldAG Then
            gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If


        ' Output properties are updated only when no parameter has an error severity.
        If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            Dim pDataParam, pDataParam2 As IGPParameter
            pDataParam = paramvalues.Element(0)
            Dim pDataValue As IGPValue = m_gpUtilities.UnpackGPValue(pDataParam)
            ' An empty DEM leaves the output as it is. Otherwise the DEM value, the output value
            ' and the environment go to UpdateOutputProperties, and the changed output is packed
            ' back into parameter 1.
            If Not pDataValue.IsEmpty Then
                pDataParam2 = paramvalues.Element(1)
                Dim lNextIDValue As IGPValue = m_gpUtilities.UnpackGPValue(pDataParam2)
                ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pDataValue, lNextIDValue)
                m_gpUtilities.PackGPValue(lNextIDValue, pDataParam2)
            End If
        End If

        ' The messages returned are from the last validation run.
        Validate = gpMessages
    End Function
    ''' <summary>
    ''' Runs after Validate has cached m_parameters, which the validation calls below pass in.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) _
                Implements IGPFunction.Execute
        Try


            ' Validates again without updating values, so the configured-layer fallback also
            ' applies when the tool runs without the dialog.
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim shouldAG As Boolean

            ' Marks an error anywhere among the parameters; this flag is reset before the final
            ' check, so here it only forces the revalidation.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                shouldAG = True
            End If

            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            Dim apLayer As ApFramework9.ApLayer
            Dim strDSTempPath As String
            Dim gpMessage As IGPMessage
            Dim errMsg As String

            ' Same DEM and HydroDEM substitution as in Validate, using the configured layers.
            gpMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)

                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strDSTempPath, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(strDSTempPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                shouldAG = True
            End If

            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strDSTempPath, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(strDSTempPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                shouldAG = True
            End If

            If shouldAG Then
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If


            ' Only errors that remain on the DEM or HydroDEM after the fallback stop the run; each
            ' adds its own error message before the early exit.
            shouldAG = False
            gpMessage = gpMessages.GetMessage(0)

            If gpMessage.IsError Then
                shouldAG = True
                message.AddError(2, "in_dem_raster not defined properly.")
            End If

            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                shouldAG = True
                message.AddError(2, "in_hydrodem_raster not defined properly.")
            End If

            If shouldAG Then
                Exit Sub
            End If


            ' Values are unpacked by the index order fixed in ParameterInfo: DEM, output HydroDEM,
            ' threshold, deranged polygons, IsSink switch.
            gpParam = paramvalues.Element(0)
            Dim gpDemIn As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)

            Dim gpSinkOrigIn As IGPValue
            Dim gpSinkIn As IGPValue
            Dim gpLakesFeatIn As IGPValue
            Dim gpOutParam As IGPParameter

            gpOutParam = paramvalues.Element(1)
            gpSinkOrigIn = m_gpUtilities.UnpackGPValue(gpOutParam)

            gpParam = paramvalues.Element(2)
            gpSinkIn = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(3)
            gpLakesFeatIn = m_gpUtilities.UnpackGPValue(gpParam)

            gpParam = paramvalues.Element(4)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)

            'ArcHydro member
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' The program manager is looked up again here rather than relying on the state left by
            ' ParameterInfo, with the same fallback to the config file.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, _
                        m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim htAGTags As Hashtable

            Dim pAGApLayers As ApFramework9.ApLayers

            Dim pAGApLayer As ApFramework9.ApLayer

            ' The hashtable maps each layer tag name to the user's value, and the ApLayers
            ' collection describes the layers expected for those tags.
            htAGTags = New Hashtable
            pAGApLayers = New ApFramework9.ApLayers



            ' The DEM must be an existing layer, while HydroDEM is created through the target
            ' system.
            pAGApLayer = pAGApLayers.Create("DEM", True, ApFramework9.ApLayerType.ApFeatureLayer, ApFramework9.ApLayerCreation.ApUseExisting, Nothing)
            pAGApLayers.Add(pAGApLayer, pAGApLayer.TagName)
            htAGTags.Add(pAGApLayer.TagName, gpDemIn)

            pAGApLayer = pAGApLayers.Create("HydroDEM", False, ApFramework9.ApLayerType.ApCoverage, ApFramework9.ApLayerCreation.ApUseTargetSystem, Nothing)
            pAGApLayers.Add(pAGApLayer, pAGApLayer.TagName)
            htAGTags.Add(pAGApLayer.TagName, gpSinkOrigIn)

            Dim bSink As Boolean

            ' bSink starts False and is set when the polygon value is Nothing or empty. True
            ' selects the plain fill; False selects the masked fill around the polygons.
            If gpLakesFeatIn Is Nothing Then
                bSink = True
            ElseIf gpLakesFeatIn.IsEmpty Then
                bSink = True
            End If

            ' The polygon layer is registered only when polygons were supplied, so the tag
            ' "DerangedPoly" exists only in the masked branch.
            If Not bSink Then
                pAGApLayer = pAGApLayers.Create("DerangedPoly", True, ApFramework9.ApLayerType.ApFeatureLayer, ApFramework9.ApLayerCreation.ApUseExisting, Nothing)
                pAGApLayers.Add(pAGApLayer, pAGApLayer.TagName)
                htAGTags.Add(pAGApLayer.TagName, gpLakesFeatIn)
            End If

            ' Resolves the tagged values into ArcHydro layers; any error text stops the run before
            ' any raster work.
            Dim pOutAGApLayers As ApFramework9.ApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection( _
                    m_apProgMgr, m_configNodeName, m_ahProjName, _
                pAGApLayers, htAGTags, errMsg, Nothing)

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            Dim pApLayerDem As ApFramework9.ApLayer
            Dim pApLayerDEMForInit As ApFramework9.ApLayer
            Dim pApLayerLakeFeat As ApFramework9.ApLayer

            Dim pRasterLayerDEM As IRasterLayer
            Dim pGeoDatasetDEM As IGeoDataset
            Dim pGeoDatasetDEMOrig As IGeoDataset
            Dim pGeoDatasetMaskIn As IGeoDataset

            ' The DEM layer is treated as a raster layer, and its raster serves as the fill input
            ' and the reference for the environment.
            pApLayerDem = pOutAGApLayers.GetApLayerByTagName("DEM")
            pRasterLayerDEM = pApLayerDem.pLayer

            pGeoDatasetDEM = pRasterLayerDEM.Raster
            pApLayerDEMForInit = pOutAGApLayers.GetApLayerByTagName("HydroDEM")
            Dim resEnvMgr As IRasterAnalysisEnvironment
            'now set the environment according to the environment
            resEnvMgr = ESRI.PRIREFEN.ApHydro.RasterHelper.SetNewDefaultEnvironment(pGeoDatasetDEM, errMsg)

            Dim pGeoDatasetOut As IGeoDataset

            ' An empty threshold fills every sink. Otherwise the text is converted with CDbl and
            ' passed as Fill's z limit, e.g. "5" becomes 5.0.
            If bSink Then
                Dim pHydrologyOP As IHydrologyOp
                pHydrologyOP = New RasterHydrologyOp
                If gpSinkIn.GetAsText = "" Then
                    pGeoDatasetOut = pHydrologyOP.Fill(pGeoDatasetDEM)
                Else
                    pGeoDatasetOut = pHydrologyOP.Fill(pGeoDatasetDEM, CDbl(gpSinkIn.GetAsText))
                End If

            Else
                Dim pFeatLayerLakeFeat As IFeatureLayer

                pApLayerLakeFeat = pOutAGApLayers.GetApLayerByTagName("DerangedPoly")
                pFeatLayerLakeFeat = pApLayerLakeFeat.pLayer
                Dim pTmpFeatClass As IFeatureClass = pFeatLayerLakeFeat.FeatureClass

                ' The system temp folder is opened as the raster workspace for the selection and
                ' the temporary lake grid.
                Dim pWksp As IWorkspace = m_apProgMgr.pUtils.OpenRasterWorkspace( _
                    System.IO.Path.GetTempPath)

                'convert IsSink field to filter
                Dim pQueryFilter As IQueryFilter = Nothing

                ' The filter is used only when the switch text is "true" and the class has an
                ' ISSINK field. Otherwise the filter stays Nothing and every polygon is used.
                If gpValue.GetAsText = "true" Then
                    If pTmpFeatClass.FindField("ISSINK") <> -1 Then
                        pQueryFilter = New QueryFilter
                        pQueryFilter.WhereClause = "ISSINK = 1"
                    End If
                End If

                ' Selects the polygons as an ID set, then builds a descriptor whose value field is
                ' the OID field, so each rasterized cell holds its polygon's OID.
                Dim pSelSet As ISelectionSet = pTmpFeatClass.Select(pQueryFilter, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pWksp)
                Dim pFeatClassDesc As IFeatureClassDescriptor = New FeatureClassDescriptor
                pFeatClassDesc.CreateFromSelectionSet(pSelSet, Nothing, pTmpFeatClass.OIDFieldName)
                Dim pRasConvOp As IConversionOp = New RasterConversionOp

                ' Any dataset already at the temporary name is deleted first, so the conversion
                ' below can write there.
                Dim strGridName As String = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()

                Dim pTmpDataset As IDataset = m_gpUtilities.OpenDatasetFromLocation(System.IO.Path.GetTempPath + strGridName)
                If Not pTmpDataset Is Nothing Then
                    If pTmpDataset.CanDelete Then pTmpDataset.Delete()
                End If


                ' Rasterizes the selected polygons to a GRID in the temp workspace; cells outside
                ' every polygon are NoData.
                Dim pLakeRasterDataset As IRasterDataset = pRasConvOp.ToRasterDataset(pFeatClassDesc, "GRID", pWksp, strGridName)

                Dim pLakeRaster As IRaster = pLakeRasterDataset.CreateDefaultRaster()
                Dim pMathOp As ILogicalOp = New RasterMathOps
                Dim pConOp As IConditionalOp = New RasterConditionalOp

                ' Trace for a cell inside a polygon with OID 7: IsNull gives 0, BooleanNot gives
                ' 1, and SetNull makes it NoData. A cell outside gets IsNull 1, Not 0, and keeps
                ' its DEM value. The mask therefore excludes the polygon cells.
                Dim pTmpNullRaster As IGeoDataset = pMathOp.IsNull(pLakeRaster)
                Dim pTmpExtToNotNull As IGeoDataset = pMathOp.BooleanNot(pTmpNullRaster)

                pGeoDatasetMaskIn = pConOp.SetNull(pTmpExtToNotNull, pGeoDatasetDEM)


                ' Stores the mask as the grid MaskGeo in the temp folder, overwriting any earlier
                ' one.
                ESRI.PRIREFEN.ApHydro.RasterHelper.MakePermanentGrid(pGeoDatasetMaskIn, System.IO.Path.GetTempPath, "MaskGeo", True, errMsg)

                'now set the environment according to the environment
                resEnvMgr.Mask = pGeoDatasetMaskIn
                ' With this mask as the default environment, Fill below works only on cells
                ' outside the polygons.
                resEnvMgr.SetAsNewDefaultEnvironment()

                Dim pHydrologyOP As IHydrologyOp
                pHydrologyOP = New RasterHydrologyOp
                If gpSinkIn.GetAsText = "" Then
                    ' The same threshold rule as the plain branch, applied to the masked DEM.
                    pGeoDatasetDEMOrig = pHydrologyOP.Fill(pGeoDatasetDEM)
                Else
                    pGeoDatasetDEMOrig = pHydrologyOP.Fill(pGeoDatasetDEM, CDbl(gpSinkIn.GetAsText))
                End If

                ' The mask is reset to the DEM before Con; under the polygon mask, the cells
                ' inside the polygons would come out as NoData.
                resEnvMgr.Mask = pGeoDatasetDEM
                resEnvMgr.SetAsNewDefaultEnvironment()

                pConOp = New RasterConditionalOp
                ' Where the lake raster is null (outside the polygons), the filled value is taken;
                ' inside, the original DEM is kept. For example, an outside cell at 100 filled to
                ' 102 gives 102, while an inside cell at 95 stays 95.
                pGeoDatasetOut = pConOp.Con(pTmpNullRaster, pGeoDatasetDEMOrig, pGeoDatasetDEM)

            End If

            Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
            pRasterProps = pGeoDatasetDEM
            ' For an integer DEM, the result is converted with Int so the output keeps an integer
            ' type.
            If pRasterProps.IsInteger Then
                Dim pMathOps As IMathOp = New RasterMathOps
                pGeoDatasetOut = pMathOps.Int(pGeoDatasetOut)
            End If

            ' An existing output is deleted only when the geoprocessor allows overwriting.
            If m_geoProcessor.OverwriteOutput Then
                If m_gpUtilities.Exists(gpSinkOrigIn) Then
                    m_gpUtilities.Delete(gpSinkOrigIn)
                End If
            End If


            Dim strPath As String
            Dim strWorkspacePath As String
            ' Gets the HydroDEM layer's full path and fills strWorkspacePath by reference; the
            ' grid is written to that workspace.
            strPath = ApConfigGPNoAHD.GetApLayerFullPath(pApLayerDEMForInit, strWorkspacePath)

            Dim pGeoDatasetNewOut As IRasterDataset

            ' Writes the result as a permanent grid named after the HydroDEM layer, with the same
            ' overwrite setting; an error text ends the run.
            pGeoDatasetNewOut = _
                ESRI.PRIREFEN.ApHydro.RasterHelper.MakePermanentGrid(pGeoDatasetOut, strWorkspacePath, pApLayerDEMForInit.Name, m_geoProcessor.OverwriteOutput, errMsg)

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            ' Only when adding to the map is allowed: the output parameter is repacked as a raster
            ' layer value at the saved path, added to the map under the layer name, given its
            ' ArcHydro symbology, and set to that path.
            If m_gpUtilities.CanAddToMap Then
                gpSinkOrigIn = m_gpUtilities.CreateParameterValue(strPath, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(gpSinkOrigIn, gpOutParam)
                m_gpUtilities.AddToMap(gpSinkOrigIn, pApLayerDEMForInit.Name, False, Nothing)
                ApConfigGPNoAHD.ApplySymbology(m_apProgMgr, pApLayerDEMForInit)

                gpOutParam.Value.SetAsText(strPath)
            End If

        Catch ex As Exception
            ' Any exception ends the run as an error carrying the full exception text; the Finally
            ' block does nothing.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub
#End Region


End Class
