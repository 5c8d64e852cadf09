' Implements a geoprocessing tool that builds a flow direction raster from a hydro DEM and can
' limit the result to the inside of external wall polygons. ParameterInfo builds three parameters
' at indices 0, 1 and 2: the input DEM, the output flow direction grid and the optional wall
' features. It fills them from layer definitions in the project document named by the geoprocessor
' environment. Validate and Execute fall back to those same definitions when the DEM or the wall
' input fails validation. They share the document path, project name, the loaded ApProgWorkMgr and
' its config node name, so a manager must be loaded before any definition lookup. Execute computes
' the grid, saves it, adds it to the map and writes the three layer locations back to the
' document.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst

Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9


#Region " Class "
''' <summary>
''' COM registration with fixed class, interface and event GUIDs plus a ProgId, so ArcGIS can create
''' the tool through its function factory.
''' </summary>
<ComClass("a1621f8b-05bc-43e4-a760-4e0e12c74e47", "41a7b0e7-a179-4afe-a144-1a4434f1b7e6", "329901e6-485b-4bca-9a40-d5b0d7902e5f"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFlowDirection")> _
Public Class AHFlowDirection
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
#Region " Variables "
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
    ''' <summary>
    ''' Cached parameter definitions, filled lazily by Validate from ParameterInfo; Execute
    ''' validates against this cache and so depends on Validate having run first.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Path of the project document, read from the "ahdocument" environment value; it may be
    ''' replaced by the path that CheckAndCreateAHD returns.
    ''' </summary>
    Private m_ahdName As String 'Project MDB
    Private m_ahProjName As String
    ''' <summary>
    ''' Holds the loaded project document; Execute releases it and sets it to Nothing after saving,
    ''' and EnsureProgMgr reloads it on demand.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Key returned by LoadXml; every layer lookup, update and the final SaveNode2File use it to
    ''' address the same config node.
    ''' </summary>
    Private m_configNodeName As String
#End Region

#Region " Metadata "
    Dim m_metaDataFile As String = "FlowDirection_archydro.xml"   'Add your local metadata file here (optional)

    'Help context id
    Dim m_helpContextID As Long = 60030010
#End Region

#Region " Constructor"
    Sub New()
        m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    End Sub
#End Region

#Region " IGPFunction interface implementations "
    ''' <summary>
    ''' Must match the string passed to the factory in FullName, or the factory cannot resolve this
    ''' tool.
    ''' </summary>
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Name of the GPFunction. Should be unique within the toolbox.
            Return "FlowDirection"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            ' Name shown in the Catalog / ArcToolbox
            Return "Flow Direction"
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' Returns the fully qualified name of the GPFunction
            Dim gpFunctionFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory
            ' The factory looks the function up by the same name string as Name, so both must
            ' change together.
            Return gpFunctionFactory.GetFunctionName("FlowDirection")
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        'Set custom renderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ' Path to the chm file. Optional if relative
    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Reports the tool as available in every case.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            'Return Nothing to make the GP execute the dialog
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt on every read, so it reloads the project document each time. The order of Add calls
    ''' fixes the indices (0 DEM, 1 output, 2 wall features) that Validate and Execute read by
    ''' position.
    ''' </summary>
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            'add input and output parameters here
            Try
                Dim gpParameters As ESRI.ArcGIS.esriSystem.IArray
                Dim inputLayer As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                Dim outputLayer As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit
                Dim apLayer As ApLayer
                Dim dsName As String
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' CheckAndCreateAHD may substitute a different document path, and that path is the
                ' one loaded below and used by EnsureProgMgr later.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)

                m_apProgMgr = New ApProgWorkMgr
                ' LoadXml returns the config node name that scopes all following GetApLayer calls
                ' to this project.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                gpParameters = New ESRI.ArcGIS.esriSystem.Array
                'define HydroDEM as input parameter
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", dsName)
                ' With no HydroDEM definition the Try block is left without a return, so the
                ' property yields Nothing and no parameters exist; any exception below also yields
                ' Nothing.
                If apLayer Is Nothing Then Exit Try
                inputLayer = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_hydrodem_raster", _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParameters.Add(inputLayer)
                'define output 
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", dsName)
                ' Only the output parameter receives the dataset name from the lookup; the two
                ' inputs pass an empty string.
                outputLayer = ApConfigGP.GetGPParameterFromApLayer(dsName, apLayer, "out_flow_direction_raster", _
                     ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                gpParameters.Add(outputLayer)
                'define external wall poly as input
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", dsName)
                inputLayer = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_external_wall_features", _
                    ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)

                ' Clears the optional wall input so it starts empty even when the document defines
                ' an ExtWallPoly layer.
                inputLayer.Value = Nothing
                gpParameters.Add(inputLayer)
                Return gpParameters
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validation runs in two passes. If the DEM parameter fails, its value is replaced with the
    ''' document's HydroDEM location and everything is validated again. Once nothing is in error,
    ''' the output's properties are derived from the DEM.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim updated As Boolean
        Dim errorMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
        Dim pMessage As ESRI.ArcGIS.Geodatabase.IGPMessage
        Dim value As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim pGpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim pVal As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim apLayer As ApLayer
        Dim dsName As String
        ' If ParameterInfo returned Nothing, the cache stays Nothing and the build is retried on
        ' the next call.
        If m_parameters Is Nothing Then m_parameters = ParameterInfo
        If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
        ' Needed because Execute releases the manager after saving; reloads from the last known
        ' document path.
        EnsureProgMgr()

        errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        ' Message 0 belongs to parameter 0, the DEM, because InternalValidate returns one message
        ' per parameter in definition order.
        pMessage = errorMessages.GetMessage(0)
        If pMessage.IsError() Then
            'location exists, get it from ArcHydro definition
            pGpParam = paramvalues.Element(0)
            pVal = m_gpUtilities.UnpackGPValue(pGpParam)
            apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", dsName)
            value = ApConfigGP.GPValueFromApLayer(dsName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(value, pGpParam)
            updated = True
        End If

        If updated = True Then
            ' The second pass reflects the repacked DEM value, so a fixed-up DEM no longer reports
            ' an error.
            errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If


        'validates if there is no error with respect of parameters
        If errorMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
            'define output ArcHydro definition
            Dim pGpParamA As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pValA As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim pGpParamB As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pValB As ESRI.ArcGIS.Geodatabase.IGPValue
            pGpParamA = paramvalues.Element(0)
            pValA = m_gpUtilities.UnpackGPValue(pGpParamA)
            ' An empty DEM skips the output update, leaving the output parameter as the user set
            ' it.
            If Not pValA.IsEmpty Then
                pGpParamB = paramvalues.Element(1)
                pValB = m_gpUtilities.UnpackGPValue(pGpParamB)
                ' Copies settings derived from the DEM and environment into the output value, then
                ' packs it back into parameter 1.
                ApConfigGP.UpdateOutputProperties(envMgr, pValA, pValB)
                m_gpUtilities.PackGPValue(pValB, pGpParamB)
            End If
        End If

        Return errorMessages
    End Function


    ''' <summary>
    ''' Validates and repairs the parameters, computes flow direction from the DEM, optionally masks
    ''' it with rasterized wall polygons, saves it, and records the layers in the project document.
    ''' Failures go to the message list; no exception escapes.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim result As Boolean

        Dim errorMessages As ESRI.ArcGIS.Geodatabase.IGPMessages
        Dim pMessage As ESRI.ArcGIS.Geodatabase.IGPMessage

        Dim pGpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
        Dim apLayer As ApLayer
        Dim dsName As String


        Dim pVal As ESRI.ArcGIS.Geodatabase.IGPValue
        Dim value As ESRI.ArcGIS.Geodatabase.IGPValue

        Dim extWallPolyRasterDS As ESRI.ArcGIS.Geodatabase.IDataset

        Dim directory As String
        Dim name As String

        Try

            Dim [error] As Boolean
            ' Passing False for updateValues validates the values without rewriting the parameter
            ' definitions.
            errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)


            If errorMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Any validation error also forces a revalidation below, even when no value was
                ' refilled.
                [error] = True
            End If
            EnsureProgMgr()
            pMessage = errorMessages.GetMessage(0)
            If pMessage.IsError() Then
                pGpParam = paramvalues.Element(0)
                pVal = m_gpUtilities.UnpackGPValue(pGpParam)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", dsName)
                value = ApConfigGP.GPValueFromApLayer(dsName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(value, pGpParam)
                [error] = True
            End If
            ' Message 2 is the optional wall features; a failing value is replaced with the
            ' document's ExtWallPoly location.
            pMessage = errorMessages.GetMessage(2)
            If pMessage.IsError() Then
                pGpParam = paramvalues.Element(2)
                pVal = m_gpUtilities.UnpackGPValue(pGpParam)
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", dsName)
                value = ApConfigGP.GPValueFromApLayer(dsName, apLayer, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(value, pGpParam)
                [error] = True
            End If

            If [error] Then
                errorMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reset so that only errors remaining after refill and revalidation stop
            ' the run; all three are checked so every failing parameter is reported before
            ' exiting.
            [error] = False
            pMessage = errorMessages.GetMessage(0)
            If pMessage.IsError() Then
                message.AddError(2, "in_hydrodem_raster not defined properly.")
                [error] = True
            End If
            pMessage = errorMessages.GetMessage(1)
            If pMessage.IsError() Then
                message.AddError(2, "out_flow_direction_raster not defined properly.")
                [error] = True
            End If
            pMessage = errorMessages.GetMessage(2)
            If pMessage.IsError() Then
                message.AddError(2, "in_external_wall_features not defined properly.")
                [error] = True
            End If

            If [error] Then
                Exit Sub
            End If
            'get input hydrodem
            Dim hydrodemParam As IGPParameter = paramvalues.Element(0)
            Dim hydrodemVal As IGPValue = m_gpUtilities.UnpackGPValue(hydrodemParam)
            ' DecodeRaster returns Nothing when the value cannot be opened, which is handled as an
            ' error right below.
            Dim hydrodem As IRaster = m_gpUtilities.DecodeRaster(hydrodemVal)
            If hydrodem Is Nothing Then
                message.AddError(2, "Could not open hydrodem dataset.")
                Exit Sub
            End If
            Dim hydrodemDataset As IGeoDataset = hydrodem

            'get output flowDir
            Dim flowDirParam As IGPParameter = paramvalues.Element(1)
            Dim flowDirVal As IGPValue = m_gpUtilities.UnpackGPValue(flowDirParam)
            'get external wall poly
            Dim extWallPolyParam As IGPParameter = paramvalues.Element(2)
            Dim extWallPolyVal As IGPValue = m_gpUtilities.UnpackGPValue(extWallPolyParam)

            'GetArcHydroDefinitions
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            'add more items from default GDB... reusing the name and directory
            dsName = m_apProgMgr.GetRasterLocation(m_configNodeName, m_ahProjName)
            ' The output value is split into directory and name, with the document's raster
            ' location passed as dsName for the output path.
            ApConfigGP.GetOutputDataPathAndNameFromGPValue(flowDirVal, directory, name, dsName)

            Dim errorMessage As String = ""

            ' Sets the raster analysis environment from the DEM; any problem is reported through
            ' errorMessage, which is checked after the grid is saved.
            Dim outRastEnviron As IRasterAnalysisEnvironment = RasterHelper.SetNewDefaultEnvironment(hydrodemDataset, errorMessage)
            Dim hydrologyOp As IHydrologyOp = New RasterHydrologyOpClass
            Dim overwriteOutput As Boolean = m_geoProcessor.OverwriteOutput

            If overwriteOutput = True Then
                ' With overwrite on, an existing output is deleted before computing, so a later
                ' failure leaves no output at all.
                If m_gpUtilities.Exists(flowDirVal) Then m_gpUtilities.Delete(flowDirVal)
            End If
            ' The two False arguments ask for no drop raster and do not force edge cells to flow
            ' outward.
            Dim flowDirRaster As IGeoDataset = hydrologyOp.FlowDirection(hydrodemDataset, False, False)
            'it has external walls and they are used to define the flowdirection
            'if you have external walls, and externalWall polygon layer is provided
            If Not extWallPolyVal Is Nothing AndAlso Not extWallPolyVal.IsEmpty() Then
                'get external wall feature class
                Dim extWallFClass As IFeatureClass
                Dim fClassFilter As IQueryFilter = Nothing

                ' Fills the feature class and filter from the layer value; only the class's OID
                ' field name is used afterwards.
                m_gpUtilities.DecodeFeatureLayer(extWallPolyVal, extWallFClass, fClassFilter)

                'save it to disk under a temp name in the temp folder
                Dim extWallPolyRasterName As String = RasterHelper.GetTempBaseName()
                Dim extWallPolyRasterFullName As String = System.IO.Path.GetTempPath & extWallPolyRasterName
                ' Deletes any dataset already at the temp path so the conversion can write there.
                extWallPolyRasterDS = m_gpUtilities.OpenDatasetFromLocation(extWallPolyRasterFullName)
                If Not extWallPolyRasterDS Is Nothing AndAlso extWallPolyRasterDS.CanDelete Then extWallPolyRasterDS.Delete()

                ' Using the DEM's mean cell size keeps the wall grid's resolution in step with the
                ' flow direction grid.
                Dim cellsize As Double = RasterHelper.GetMeanCellSize(hydrodemDataset, errorMessage)
                Dim bAddToMap As Boolean = m_geoProcessor.AddOutputsToMap
                ' Stops the intermediate wall grid from appearing in the map; the Finally restores
                ' the user's setting even if the conversion throws.
                m_geoProcessor.AddOutputsToMap = False
                Try
                'transform to a grid
                Dim polygonParams As IVariantArray = New VarArray
                ' Arguments in order: input features, value field (OID, so every cell inside a
                ' polygon is non-null), output path, two empty optional settings, cell size.
                polygonParams.Add(extWallPolyVal.GetAsText)
                polygonParams.Add(extWallFClass.OIDFieldName)
                polygonParams.Add(extWallPolyRasterFullName)
                polygonParams.Add("")
                polygonParams.Add("")
                polygonParams.Add(cellsize)
                m_geoProcessor.Execute("PolygonToRaster_conversion", polygonParams, trackcancel)
                Finally
                    m_geoProcessor.AddOutputsToMap = bAddToMap
                End Try

                Dim extWallPolyDataset As IRasterDataset = m_gpUtilities.OpenRasterDatasetFromString(extWallPolyRasterFullName)
                If Not extWallPolyDataset Is Nothing Then
                    Dim extWallPolyRaster As IRaster = extWallPolyDataset.CreateDefaultRaster
                    Dim amvNull As ILogicalOp = New RasterMathOps
                    Dim IsNullOp As IGeoDataset = amvNull.IsNull(extWallPolyRaster)
                    Dim condOp As IConditionalOp = New RasterConditionalOp
                    'keeps flowdir only inside the external wall polygons
                    flowDirRaster = condOp.Con(IsNullOp, extWallPolyRaster, flowDirRaster)
                End If
                ' Reopened so the Finally block can delete the temporary wall grid.
                extWallPolyRasterDS = m_gpUtilities.OpenDatasetFromLocation(extWallPolyRasterFullName)
            End If


            'Save the flow direction grid
            Dim outputRaster As IRasterDataset = RasterHelper.MakePermanentGrid(flowDirRaster, directory, name, overwriteOutput, errorMessage)

            If Not errorMessage = "" Then
                message.AddError(2, errorMessage)
                Exit Sub
            End If

            'Add to table of contents all output
            If (m_gpUtilities.CanAddToMap) Then
                ' Rebuilds the output value as a raster layer that points at the saved grid, so
                ' the map and the document get the real saved path.
                flowDirVal = m_gpUtilities.CreateParameterValue(directory & "\" & name, New GPRasterLayerType, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput)

                m_gpUtilities.PackGPValue(flowDirVal, flowDirParam)
                m_gpUtilities.AddToMap(flowDirVal, name, False, Nothing)
                flowDirParam.Value.SetAsText(directory & "\" & name)
            End If

            'update template
            If m_ahdName <> "" Then
                ApConfigGP.UpdateApLayerNode(hydrodemVal, m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM")
                ApConfigGP.UpdateApLayerNode(flowDirVal, m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid")
                ApConfigGP.UpdateApLayerNode(extWallPolyVal, m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly")
                result = m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
                Marshal.ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing
            End If

        Catch ex As Exception
            ' The full exception text is reported as a geoprocessing error instead of propagating
            ' to the caller.
            message.AddError(2, ex.ToString())
        Finally

            ' Runs on success and on failure, so the temporary wall grid does not stay in the temp
            ' folder.
            If Not extWallPolyRasterDS Is Nothing Then
                If extWallPolyRasterDS.CanDelete() Then extWallPolyRasterDS.Delete()
            End If
        End Try
        'Finished OK
        Return
    End Sub

    ''' <summary>
    ''' Lazily loads the document named by m_ahdName as last set, keeping the current manager and
    ''' node name if one is already loaded.
    ''' </summary>
    Private Sub EnsureProgMgr()
        If m_apProgMgr Is Nothing Then
            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
        End If
    End Sub
#End Region


End Class
#End Region
