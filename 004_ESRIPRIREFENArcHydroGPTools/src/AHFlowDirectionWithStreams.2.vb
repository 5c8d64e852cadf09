' Runs a hydrology geoprocessing tool that takes a flow direction raster and a stream feature
' layer and produces a stream-slope flow direction raster, a stream link raster, edit points,
' river points and drainage lines. ParameterInfo builds seven parameters from ArcHydro layer tags
' in a fixed order, and Validate and Execute read them back by that index. When either input fails
' validation, both methods put in the layer configured for its tag and validate again. Execute
' pairs each parameter value with a tag in an ApLayers collection and hands the resolved layers,
' with a configured step size and start elevation, to ArcHydroOp.FlowDirectionWithStreams. Execute
' uses m_parameters and m_gpUtilities without creating them, so Validate must run first.
Imports System.Xml
Imports System.Windows.Forms
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ApFramework9

''' <summary>
''' The three GUIDs are the class, interface and event identifiers used for COM registration, and
''' the ProgId is the name COM clients create the tool by. Changing any of them breaks existing
''' registrations and anything that refers to the tool through them.
''' </summary>
<ComClass("07f90d9a-9a7c-4376-ac55-61e825ddb9d1", "b9ce21e4-8c46-4043-880a-2822a67016d2", "540ce13d-a98a-4723-800d-c157e40b2e12"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFlowDirectionWithStreams")> _
Public Class AHFlowDirectionWithStreams
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    ''' <summary>
    ''' File name returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "FlowDirectionWithStreams_archydro.xml"
    ''' <summary>
    ''' Declared Long but handed out through the Integer HelpContext property, which works because
    ''' the value fits in the Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60030022
    ''' <summary>
    ''' Parameter definitions cached from ParameterInfo on the first Validate call, then passed to
    ''' every InternalValidate call in Validate and Execute.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Created lazily inside ParameterInfo, so it stays Nothing until ParameterInfo has run at
    ''' least once.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass

#Region "IGPFunction Members"

    ''' <summary>
    ''' Work manager found in the current map, or else a new one loaded from ArcHydroTools.xml. It
    ''' is resolved again in both ParameterInfo and Execute.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr

    ''' <summary>
    ''' Full path of the ArcHydroTools.xml file, set only when no manager is found in the map and a
    ''' new one must load the file.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Configuration node name returned by LoadXml. It is passed to every GetApLayer and
    ''' GetFunctionParam call.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Set only when a manager is found in the map; otherwise it keeps whatever value it had
    ''' before, initially Nothing.
    ''' </summary>
    Private m_ahProjName As String

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' Must match the name passed to the function factory in FullName, because the
            ' framework finds the tool through that name.
            Return "FlowDirectionWithStreams"
        End Get
    End Property

    ''' <summary>
    ''' Creates a 200 by 100 single-band unsigned byte GRID in the given folder and fills every cell
    ''' from its column and row indexes. It then writes the cells back, computes statistics and
    ''' builds an attribute table. Any exception in these steps makes it return Nothing instead of
    ''' the dataset.
    ''' </summary>
    Public Function createFileRasterDataset(ByVal directoryName As String, ByVal fileName As String) As ESRI.ArcGIS.Geodatabase.IRasterDataset

        Try

            Dim pNewRasterDataset As IRasterDataset
            Dim pPointNull As IPoint
            Dim pRasterWorkspace As IRasterWorkspace2

            pNewRasterDataset = Nothing

            ' Raster origin placed at coordinates 0,0.
            pPointNull = New PointClass
            pPointNull.PutCoords(0, 0)
            pRasterWorkspace = Nothing
            pRasterWorkspace = createRasterWorkspace(directoryName)
            ' The arguments are: format GRID, origin, 200 columns, 100 rows, cell size 1 by 1, one
            ' band, unsigned 8-bit pixels, an unknown coordinate system, and True for a permanent
            ' dataset.
            pNewRasterDataset = pRasterWorkspace.CreateRasterDataset(fileName, "GRID", pPointNull, 200, 100, 1, 1, 1, rstPixelType.PT_UCHAR, New UnknownCoordinateSystemClass, True)

            Dim pRawPixels As IRawPixels = Nothing
            Dim pPixelBlock As IPixelBlock3 = Nothing
            Dim pnt0 As IPnt = Nothing
            Dim pnt1 As IPnt = Nothing

            ' The same band object serves as IRawPixels for reading and writing and as
            ' IRasterProps for the width and height.
            Dim pRasterBandCol As IRasterBandCollection = pNewRasterDataset
            pRawPixels = pRasterBandCol.Item(0)
            Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps = pRawPixels

            pnt0 = New ESRI.ArcGIS.Geodatabase.Pnt
            pnt0.SetCoords(0, 0)

            pnt1 = New ESRI.ArcGIS.Geodatabase.Pnt
            ' The block size equals the full raster size, 200 by 100, so one block read from
            ' origin 0,0 covers every cell.
            pnt1.SetCoords(pRasterProps.Width, pRasterProps.Height)

            pPixelBlock = pRawPixels.CreatePixelBlock(pnt1)
            pRawPixels.Read(pnt0, pPixelBlock)
            ' The band 0 array is indexed as (column, row), matching the i and j loops below.
            Dim pixels As System.Array = pPixelBlock.PixelData(0)

            For i As Integer = 0 To pRasterProps.Width - 1

                For j As Integer = 0 To pRasterProps.Height - 1

                    ' The value is (column times row) mod 255, so it always stays between 0 and
                    ' 254 and Convert.ToByte cannot overflow. For example, i = 20 and j = 15 gives
                    ' 300 mod 255 = 45.
                    pixels.SetValue(Convert.ToByte((i * j) Mod 255), i, j)

                Next

            Next

            'going to use gridded data to assign our flow direction
            pPixelBlock.PixelData(0) = pixels
            ' The cache is acquired before the write and returned right after it, so the write
            ' happens while the cache is held.
            Dim cacheObj = pRawPixels.AcquireCache()
            'write the pixel values back to the raster
            pRawPixels.Write(pnt0, pPixelBlock)
            pRawPixels.ReturnCache(cacheObj)

            Dim pRasterBand As ESRI.ArcGIS.DataSourcesRaster.IRasterBand
            pRasterBand = pRasterBandCol.Item(0)
            ' Statistics and histogram are computed after the write, so they describe the new cell
            ' values.
            pRasterBand.ComputeStatsAndHist()

            Dim pRasterDatasetEditor As IRasterDatasetEdit2
            pRasterDatasetEditor = pRasterBand.RasterDataset
            ' The band's dataset is reached through the edit interface so an attribute table can
            ' be built from the written byte values.
            pRasterDatasetEditor.BuildAttributeTable()

            createFileRasterDataset = pNewRasterDataset

        Catch ex As Exception
            createFileRasterDataset = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens the folder as a raster workspace; 0 is the window handle argument. The workspace
    ''' returned is converted implicitly to IRasterWorkspace2, which createFileRasterDataset needs
    ''' for CreateRasterDataset.
    ''' </summary>
    Public Function createRasterWorkspace(ByVal pathName As String) As IRasterWorkspace2

        Dim factory As IWorkspaceFactory = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactoryClass()
        createRasterWorkspace = factory.OpenFromFile(pathName, 0)

    End Function

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Flow Direction with Streams"
        End Get
    End Property


    ''' <summary>
    ''' A new factory is created on each call and asked for the name registered under the same
    ''' string that Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim newFact As IGPFunctionFactory = New AHGPFunctionFactory
            Return newFact.GetFunctionName("FlowDirectionWithStreams")
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves every parameter with its default rendering.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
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

    ''' <summary>
    ''' Reports the tool as licensed without checking any extension.
    ''' </summary>
    Public Overloads Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing makes the framework use its standard dialog for this tool.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the parameters in this fixed order: 0 flow direction raster in, 1 stream features in,
    ''' 2 stream-slope flow direction raster out, 3 stream link raster out, 4 edit points out, 5
    ''' river points out, 6 drainage lines out. Validate and Execute read them only by these
    ''' indexes, so reordering here breaks both methods.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try

                If m_gpUtilities Is Nothing Then
                    ' This is the only place m_gpUtilities is created. Validate relies on calling
                    ' ParameterInfo through m_parameters before it uses the utilities.
                    m_gpUtilities = New GPUtilities
                End If

                ' If no manager is attached to the map, a new one loads ArcHydroTools.xml from
                ' ApConfig.ApPath and its LoadXml result becomes the config node name. Otherwise
                ' the project name is read from the map element.
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                    m_ahdName = ApConfig.ApPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' Filled by each GetApLayer call and used as the default path of the output
                ' parameters; the two inputs get an empty path instead.
                Dim strFullPath As String

                Dim arySettings As IArray = New esriSystem.Array

                Dim apLayer As ApLayer
                Dim inParam As IGPParameterEdit
                Dim outParam As IGPParameterEdit

                ' Each parameter's default comes from the layer configured under the given tag,
                ' and all seven are marked Required.
                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strFullPath, True)
                inParam = GetGPParameterFromApLayer("", apLayer, "in_flowdir_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                arySettings.Add(inParam)

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", strFullPath, True)
                inParam = GetGPParameterFromApLayer("", apLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                arySettings.Add(inParam)

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StrSlpFdr", strFullPath, True)
                outParam = GetGPParameterFromApLayer(strFullPath, apLayer, "out_streamslope_fdr_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                arySettings.Add(outParam)

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StreamLink", strFullPath, True)
                outParam = GetGPParameterFromApLayer(strFullPath, apLayer, "out_streamlink_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                arySettings.Add(outParam)

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "EditPoints", strFullPath, True)
                outParam = GetGPParameterFromApLayer(strFullPath, apLayer, "out_editpoints_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                arySettings.Add(outParam)

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroRiverPoints", strFullPath, True)
                outParam = GetGPParameterFromApLayer(strFullPath, apLayer, "out_riverpoints_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                arySettings.Add(outParam)

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strFullPath, True)
                outParam = GetGPParameterFromApLayer(strFullPath, apLayer, "out_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                arySettings.Add(outParam)

                ' Assigning to the property name sets the value the getter returns.
                ParameterInfo = arySettings

            Catch ex As Exception
                ' Any exception returns Nothing. Validate would then cache Nothing as its
                ' parameter list.
                ParameterInfo = Nothing
            Finally
                ' Runs a collection and waits for finalizers on every call, success or failure, so
                ' runtime wrappers of the COM objects created here are finalized now rather than
                ' at some later point.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        'Called whenever some on the form of a GP tool
        Try
            ' The first call caches the parameter definitions, and through ParameterInfo this also
            ' creates m_gpUtilities before it is used below.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            Dim pMsgs As IGPMessages
            Dim pMsg As IGPMessage

            ' Message 0 is read as the result for the flow direction input and message 1 as the
            ' result for the stream input.
            pMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            pMsg = pMsgs.GetMessage(0)
            Dim bHaveChanges As Boolean

            ' A failing flow direction input is replaced with the layer configured under
            ' FlowDirGrid.
            If pMsg.IsError Then
                Dim inParam As IGPParameter = paramvalues.Element(0)
                Dim outGPValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam)
                Dim apLayer As ApLayer
                Dim inGPValue As IGPValue
                Dim strFullPath As String
                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strFullPath, True)
                inGPValue = GPValueFromApLayer(strFullPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inGPValue, inParam)
                bHaveChanges = True
            End If

            ' The stream input gets the same treatment using the layer configured under Stream.
            pMsg = pMsgs.GetMessage(1)
            If pMsg.IsError Then
                Dim inParam As IGPParameter = paramvalues.Element(1)
                Dim outGPValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam)
                Dim apLayer As ApLayer
                Dim inGPValue As IGPValue
                Dim strFullPath As String
                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", strFullPath, True)
                inGPValue = GPValueFromApLayer(strFullPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inGPValue, inParam)
                bHaveChanges = True
            End If

            ' Validates again only when an input was replaced, so the returned messages describe
            ' the values now in place.
            If bHaveChanges Then
                pMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Runs only when no error remains. It copies properties from the flow direction input
            ' into outputs 2 and 3, the two raster outputs; the three feature outputs are left as
            ' they are.
            If pMsgs.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then

                Dim pInParam As IGPParameter = paramvalues.Element(0)
                Dim pInGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pInParam)
                ' With an empty input there is nothing to derive from, so the outputs stay
                ' unchanged.
                If Not pInGPValue.IsEmpty Then

                    Dim pOutGPValue As IGPValue
                    Dim pOutParam As IGPParameter

                    pOutParam = paramvalues.Element(2)
                    pOutGPValue = m_gpUtilities.UnpackGPValue(pOutParam)
                    UpdateOutputProperties(envMgr, pInGPValue, pOutGPValue)
                    m_gpUtilities.PackGPValue(pOutGPValue, pOutParam)

                    pOutParam = paramvalues.Element(3)
                    pOutGPValue = m_gpUtilities.UnpackGPValue(pOutParam)
                    UpdateOutputProperties(envMgr, pInGPValue, pOutGPValue)
                    m_gpUtilities.PackGPValue(pOutGPValue, pOutParam)

                End If
            End If
            Return pMsgs

        Catch ex As Exception
            ' Any exception yields a message set carrying the exception text.
            Dim pErrMsgs As IGPMessages = New GPMessagesClass
            ' Severity code 2 is the same code every AddError call in this class uses.
            pErrMsgs.AddError(2, ex.ToString)
            Return pErrMsgs
        End Try


    End Function
    ''' <summary>
    ''' Validates and repairs the inputs, checks that the first three parameters are valid, and maps
    ''' all seven parameter values to ApLayer tags. It then reads the step size and start elevation
    ''' from configuration, deletes any existing stream-slope output and runs the hydrology
    ''' operation. Finally it adds the outputs to the map when the session allows it. Every failure
    ''' is reported through message, not thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try
            Dim pMsgs As IGPMessages
            ' Uses m_parameters and m_gpUtilities as left by Validate, and passes False for
            ' updating values.
            pMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim errorValid As Boolean
            Dim pMsg As IGPMessage
            ' At this point errorValid only decides whether to validate again after the
            ' substitutions below.
            If pMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                errorValid = True
            End If

            pMsg = pMsgs.GetMessage(0)
            ' A failing input is replaced with its configured layer, just as Validate does.
            If pMsg.IsError Then

                Dim inParam As IGPParameter = paramvalues.Element(0)
                Dim outGPValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam)
                Dim apLayer As ApLayer
                Dim inGPValue As IGPValue
                Dim strFullPath As String

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strFullPath, True)
                inGPValue = GPValueFromApLayer(strFullPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inGPValue, inParam)

                errorValid = True
            End If

            pMsg = pMsgs.GetMessage(1)
            If pMsg.IsError Then

                Dim inParam As IGPParameter = paramvalues.Element(1)
                Dim outGPValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam)
                Dim apLayer As ApLayer
                Dim inGPValue As IGPValue
                Dim strFullPath As String

                apLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", strFullPath, True)
                inGPValue = GPValueFromApLayer(strFullPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inGPValue, inParam)

                errorValid = True
            End If

            'UI user update parameters if needed.
            If errorValid Then
                ' Validates again so the checks below see the substituted inputs.
                pMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' From here on errorValid means an error remains that must stop the run.
            errorValid = False

            ' Errors on parameters 0, 1 and 2 each add a fixed text and stop the run; errors on
            ' parameters 3 to 6 are not checked here.
            pMsg = pMsgs.GetMessage(0)
            If pMsg.IsError Then
                message.AddError(2, ("in_dem_raster not defined properly."))
                errorValid = True
            End If

            pMsg = pMsgs.GetMessage(1)
            If pMsg.IsError Then
                message.AddError(2, ("in_flowdir_raster not defined properly."))
                errorValid = True
            End If

            pMsg = pMsgs.GetMessage(2)
            If pMsg.IsError Then
                message.AddError(2, ("in_stream_features not defined properly."))
                errorValid = True
            End If

            ' Returns before any layer setup, with the errors already added to message.
            If errorValid Then
                Return
            End If

            ' Unpacks all seven values using the index order set in ParameterInfo.
            Dim inParam0 As IGPParameter = paramvalues.Element(0)
            Dim pFlowDirLayerGPValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam0)
            Dim inParam1 As IGPParameter = paramvalues.Element(1)
            Dim pStreamsLayerGPValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam1)
            Dim outParam2 As IGPParameter = paramvalues.Element(2)
            Dim pStrSlpFdrGPValue As IGPValue = m_gpUtilities.UnpackGPValue(outParam2)
            Dim outParam3 As IGPParameter = paramvalues.Element(3)
            Dim pStreamLinkGPValue As IGPValue = m_gpUtilities.UnpackGPValue(outParam3)
            Dim outParam4 As IGPParameter = paramvalues.Element(4)
            Dim pEditPntGPValue As IGPValue = m_gpUtilities.UnpackGPValue(outParam4)
            Dim outParam5 As IGPParameter = paramvalues.Element(5)
            Dim pRiverPointsGPValue As IGPValue = m_gpUtilities.UnpackGPValue(outParam5)
            Dim outParam6 As IGPParameter = paramvalues.Element(6)
            Dim pDrainageLinsGPValue As IGPValue = m_gpUtilities.UnpackGPValue(outParam6)

            Dim inFC As IFeatureClass

            m_gpUtilities.DecodeFeatureLayer(pStreamsLayerGPValue, inFC, Nothing)
            ' The manager is resolved again here, the same way as in ParameterInfo.
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                m_ahdName = ApConfig.ApPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'create a new ApLayer collection and populate it with the layers we're going to want to access.
            Dim list As Hashtable = New System.Collections.Hashtable
            ' layerCol describes each layer by tag with its expected fields, and list maps the
            ' same tag to its parameter value. GetApLayersByGPValueCollection pairs the two, so
            ' each tag must be added to both with the same text.
            Dim layerCol = New ApLayers
            'Add to layer collection; Add to hash table
            Dim fieldLayer As ApLayer
            Dim field As ApField
            Dim fields As ApFields

            'Set up the "DrainageLine" layer which we will use to build a feature layer of stream segments
            fieldLayer = layerCol.Create("DrainageLine", False, ApFramework9.ApLayerType.apRegular, ApFramework9.ApLayerCreation.apcreateNew, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNone, ApFramework9.ApHas.apHasNone, "", True)

            'Dimension fields
            fields = fieldLayer.Fields
            ' All six DrainageLine fields are strings and are marked as fields that must exist.
            field = fields.Create("HYDROID", ApFramework9.ApFieldMustExist.apfldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("GRIDID", ApFramework9.ApFieldMustExist.apfldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("NEXTDOWNID", ApFramework9.ApFieldMustExist.apfldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("FROMNODE", ApFramework9.ApFieldMustExist.apfldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("TONODE", ApFramework9.ApFieldMustExist.apfldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            field = fields.Create("FEATUREID", ApFramework9.ApFieldMustExist.apfldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            'DrainageLine setup complete

            'Add to layer collection; Add to hash table
            layerCol.Add(fieldLayer, fieldLayer.TagName)
            ' Hashtable.Add throws on a duplicate key, so each tag may be added only once.
            list.Add(fieldLayer.TagName, pDrainageLinsGPValue)
            'Flow Direction grid setup
            fieldLayer = layerCol.Create("FlowDirGrid", True, ApFramework9.ApLayerType.apRegular, ApFramework9.ApLayerCreation.apcreateExisting, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNone, ApFramework9.ApHas.apHasNone, "", True)
            layerCol.Add(fieldLayer, fieldLayer.TagName)
            list.Add(fieldLayer.TagName, pFlowDirLayerGPValue)
            'need to add the stream layer to the ApLayer collection
            fieldLayer = layerCol.Create("Stream", True, ApFramework9.ApLayerType.apRegular, ApFramework9.ApLayerCreation.apcreateExisting, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNone, ApFramework9.ApHas.apHasNone, "", True)
            layerCol.Add(fieldLayer, fieldLayer.TagName)

            fields = fieldLayer.Fields
            ' HYDROID is optional on the stream layer, unlike the must-exist fields on the output
            ' layers.
            field = fields.Create("HYDROID", ApFramework9.ApFieldMustExist.apfldOptional, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)

            list.Add(fieldLayer.TagName, pStreamsLayerGPValue)
            ' StrSlpFdr uses existing creation, and any dataset already at its output path is
            ' deleted before the operation runs.
            fieldLayer = layerCol.Create("StrSlpFdr", False, ApFramework9.ApLayerType.apRegular, ApFramework9.ApLayerCreation.apcreateExisting, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNone, ApFramework9.ApHas.apHasNone, "", True)
            layerCol.Add(fieldLayer, fieldLayer.TagName)
            list.Add(fieldLayer.TagName, pStrSlpFdrGPValue)
            fieldLayer = layerCol.Create("EditPoints", False, ApFramework9.ApLayerType.apRegular, ApFramework9.ApLayerCreation.apcreateNew, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNone, ApFramework9.ApHas.apHasNone, "", True)
            'setting up field
            fields = fieldLayer.Fields
            ' EditPoints needs a string FEATUREID field that must exist.
            field = fields.Create("FEATUREID", ApFramework9.ApFieldMustExist.apfldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            layerCol.Add(fieldLayer, fieldLayer.TagName)
            list.Add(fieldLayer.TagName, pEditPntGPValue)
            fieldLayer = layerCol.Create("StreamLink", False, ApFramework9.ApLayerType.apRegular, ApFramework9.ApLayerCreation.apcreateExisting, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNone, ApFramework9.ApHas.apHasNone, "", True)
            layerCol.Add(fieldLayer, fieldLayer.TagName)
            list.Add(fieldLayer.TagName, pStreamLinkGPValue)
            fieldLayer = layerCol.Create("HydroRiverPoints", False, ApFramework9.ApLayerType.apRegular, ApFramework9.ApLayerCreation.apcreateNew, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNone, ApFramework9.ApHas.apHasNone, "", True)
            'setting up LINKID for FlowDirectionWithStreams.
            fields = fieldLayer.Fields
            ' HydroRiverPoints needs a string LINKID field that must exist.
            field = fields.Create("LINKID", ApFramework9.ApFieldMustExist.apfldMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            fields.Add(field, field.TagName)
            layerCol.Add(fieldLayer, fieldLayer.TagName)
            list.Add(fieldLayer.TagName, pRiverPointsGPValue)
            'set the spatial reference here by casting to IDEGeoDataset since we can count on it being a raster for this function
            Dim geoDS As IDEGeoDataset = pFlowDirLayerGPValue
            Dim pSpatialReference As ISpatialReference
            pSpatialReference = geoDS.SpatialReference

            'Hook up the ApLayers to the actual GIServer layers
            Dim strErrMsg As String
            ' Any text in strErrMsg ends the run with that text as an error.
            Dim apLayers As ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layerCol, list, strErrMsg, pSpatialReference)

            If strErrMsg <> "" Then
                message.AddError(2, strErrMsg)
                Return
            End If

            ' Extract the work needed to get the stepsize parameter
            Dim pStreamApLayer As ApLayer
            Dim apFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pStreamFeatureClass As IFeatureClass

            pStreamApLayer = apLayers.GetApLayerByTagName("Stream")
            apFeatureLayer = pStreamApLayer.pLayer
            pStreamFeatureClass = apFeatureLayer.FeatureClass

            ' An empty or non-numeric StepSize from the BurnStreamSlope node falls back to 0.75,
            ' and a value such as 1.5 is kept. The result is then passed through
            ' ParseNumberWithRegionalSettingsDelimiter before CDbl.
            Dim sStepSize As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "BurnStreamSlope", "StepSize", "")
            sStepSize = IIf(sStepSize = "", 0.75, sStepSize)
            sStepSize = IIf(IsNumeric(sStepSize), sStepSize, 0.75)
            sStepSize = ParseNumberWithRegionalSettingsDelimiter(sStepSize)

            ' Logs both the stored text and its CDbl value, so the converted number can be
            ' checked.
            message.AddMessage("Stepsize: " & sStepSize & " " & CDbl(sStepSize))


            ' An empty or non-numeric StartElevation falls back to 10000. As with the step size, it
            ' is reparsed with regional settings before CDbl.
            Dim sStartElev As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation", "")
            sStartElev = IIf(sStartElev = "", 10000, sStartElev)
            sStartElev = IIf(IsNumeric(sStartElev), sStartElev, 10000)
            sStartElev = ParseNumberWithRegionalSettingsDelimiter(sStartElev)

            message.AddMessage("Start Elevation: " & sStartElev)

            ' Removes an existing stream-slope raster at the output path before the operation
            ' writes it.
            If m_gpUtilities.Exists(pStrSlpFdrGPValue) Then
                m_gpUtilities.Delete(pStrSlpFdrGPValue)
            End If
            Dim pFlowDirRaster As IRasterDataset
            ' The operation receives the resolved layers, both numbers, the cancel tracker and the
            ' message sink, and reports failure through strErrMsg rather than by throwing.
            pFlowDirRaster = ESRI.PRIREFEN.ApHydro.ArcHydroOp.FlowDirectionWithStreams(apLayers, CDbl(sStepSize), CDbl(sStartElev), trackcancel, message, strErrMsg)
            If strErrMsg <> "" Then
                message.AddError(2, strErrMsg)
                Return
            End If

            'After this point, always check can add by geoprocessor and gptools

            Dim pApLayer As ApLayer = Nothing
            Dim strLayerPath As String

            ' Outputs are packed back and added to the map only when the session allows adding to
            ' the map; otherwise the run ends without touching the output parameters.
            If m_gpUtilities.CanAddToMap Then
                pApLayer = apLayers.GetApLayerByTagName("StrSlpFdr")

                Dim sFullPath As String
                ' Each output's path comes from its resolved ApLayer. The path is wrapped as a
                ' raster layer value (StrSlpFdr, StreamLink) or a feature layer value (the
                ' others), packed into its parameter and added to the map under the layer's name.
                sFullPath = GetApLayerFullPath(pApLayer, strLayerPath)
                pStrSlpFdrGPValue = m_gpUtilities.CreateParameterValue(sFullPath, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pStrSlpFdrGPValue, outParam2)
                m_gpUtilities.AddToMap(pStrSlpFdrGPValue, pApLayer.Name, False, Nothing)
                ' The parameter text is set to the path for parameters 2, 4 and 6. The StreamLink
                ' and river point parameters get only the packed value.
                outParam2.Value.SetAsText(sFullPath)

                pApLayer = apLayers.GetApLayerByTagName("EditPoints")
                sFullPath = GetApLayerFullPath(pApLayer, strLayerPath)
                pEditPntGPValue = m_gpUtilities.CreateParameterValue(sFullPath, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pEditPntGPValue, outParam4)
                m_gpUtilities.AddToMap(pEditPntGPValue, pApLayer.Name, False, Nothing)
                outParam4.Value.SetAsText(sFullPath)

                pApLayer = apLayers.GetApLayerByTagName("DrainageLine")
                sFullPath = GetApLayerFullPath(pApLayer, strLayerPath)
                pDrainageLinsGPValue = m_gpUtilities.CreateParameterValue(sFullPath, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pDrainageLinsGPValue, outParam6)
                m_gpUtilities.AddToMap(pDrainageLinsGPValue, pApLayer.Name, False, Nothing)
                outParam6.Value.SetAsText(sFullPath)


                pApLayer = apLayers.GetApLayerByTagName("StreamLink")
                sFullPath = GetApLayerFullPath(pApLayer, strLayerPath)
                pStreamLinkGPValue = m_gpUtilities.CreateParameterValue(sFullPath, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pStreamLinkGPValue, outParam3)
                m_gpUtilities.AddToMap(pStreamLinkGPValue, pApLayer.Name, False, Nothing)

                pApLayer = apLayers.GetApLayerByTagName("HydroRiverPoints")
                sFullPath = GetApLayerFullPath(pApLayer, strLayerPath)
                pRiverPointsGPValue = m_gpUtilities.CreateParameterValue(sFullPath, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pRiverPointsGPValue, outParam5)
                m_gpUtilities.AddToMap(pRiverPointsGPValue, pApLayer.Name, False, Nothing)
            End If
        Catch ex As Exception
            ' Any exception becomes a severity 2 error carrying the full exception text, and
            ' Execute returns normally.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub

#End Region

End Class
