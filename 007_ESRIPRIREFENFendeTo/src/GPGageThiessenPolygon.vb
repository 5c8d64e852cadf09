' Builds gage Thiessen polygons as a geoprocessing tool: each gage point gets the area of a
' DEM-extent grid that lies closer to it than to any other gage, and that area is written to an
' output polygon feature class with the gage's name and HydroID. ParameterInfo defines three
' parameters, a raw DEM, gage points and output polygons, and records their positions in index
' fields. Validate and UpdateParameters rely on those positions, and so does Execute. Execute
' resolves the layers through the configuration in BrinoDor.xml and then calls
' GageThiessenWithoutEditorLicense, which does the raster work and copies the attributes.
' ParameterInfo must run before Execute, because it also creates m_gpUtilities and sets the
' indices.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Framework
Imports System.Data.OleDb
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices.Marshal
Imports System.Drawing

Public Class GPGageThiessenPolygon
    Implements IGPFunction2
    ''' <summary>
    ''' Never read in this class; GageThiessenWithoutEditorLicense creates its own GeoProcessor for
    ''' the final tool call.
    ''' </summary>
    Dim m_geoProcessor As New GeoProcessor

    ''' <summary>
    ''' Created lazily in ParameterInfo and then shared by Validate, UpdateParameters and Execute;
    ''' until ParameterInfo has run it is Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo on the first Validate call;
    ''' UpdateParameters then replaces it with the current parameter values.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "GageThiessenPolygon_geohms"
    Private m_helpContextID As Long = 60030018
    Private m_geohmsConfigFileName As String
    Private m_mapElementName As String
    Private m_apProgMgr As ApProgworkMgr

    ''' <summary>
    ''' Returned by LoadXml when no configuration is found in the map; it is passed back into every
    ''' ApConfigGP lookup so that layer definitions come from the same configuration node.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of the three parameters in the array built by ParameterInfo; the other methods
    ''' read parameter values only through these fields.
    ''' </summary>
    Private m_rawdemIndex As Integer
    Private m_gagePolyIndex As Integer
    Private m_gagePointIndex As Integer
    Private m_utilsGen As New ApUtilsGen

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "GageThiessenPolygon"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "GageThiessen Polygon"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim functionName As IName
            Dim factory As IGPFunctionFactory
            ' The function name is obtained from the factory under the same string that Name
            ' returns, so the two must stay identical.
            factory = New GPFunctionFactoryGeoHMS
            functionName = factory.GetFunctionName("GageThiessenPolygon")
            Return functionName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Prefers a configuration already attached to the open map; otherwise it loads
                ' BrinoDor.xml from the application folder, and in that case there is no map
                ' element name to qualify the layer lookups.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim demParameter2 As IGPParameterEdit3 = New GPParameterClass
                Dim demParameter As IGPParameterEdit3 = New GPParameterClass

                Dim layerDef As ApLayer
                Dim ws As String

                ws = ""
                ' ws is passed as the workspace only for the output parameter below; the two input
                ' parameters get an empty string.
                layerDef = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "RawDEM", ws)
                demParameter = ApConfigGP.GetGPParameterFromApLayer("", layerDef, "in_rawdem_raster",
                                                     esriGPParameterDirection.esriGPParameterDirectionInput)
                parameterArray.Add(demParameter)
                ' The order of the Add calls fixes these indices: RawDEM 0, GagePoint 1, GagePoly
                ' 2; a reorder must update both together.
                m_rawdemIndex = 0

                layerDef = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "GagePoint", ws)
                demParameter = ApConfigGP.GetGPParameterFromApLayer("", layerDef, "in_gagepoint_features",
                                                     esriGPParameterDirection.esriGPParameterDirectionInput)
                parameterArray.Add(demParameter)
                m_gagePointIndex = 1

                layerDef = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "GagePoly", ws)
                demParameter = ApConfigGP.GetGPParameterFromApLayer(ws, layerDef, "out_gagepoly_features",
                                                     esriGPParameterDirection.esriGPParameterDirectionOutput)
                parameterArray.Add(demParameter)
                m_gagePolyIndex = 2

                Return parameterArray

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)

            Finally
                ' Runs on both the success and the failure path, forcing release of the COM
                ' objects created above.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' The parameter definitions are built once per instance; later calls reuse whatever
            ' m_parameters holds at that point.
            If (m_parameters Is Nothing) Then
                m_parameters = Me.ParameterInfo
            End If

            ' Output field requirements are pushed into the parameters before InternalValidate
            ' checks them, so validation sees the required NAME and FEATUREID fields.
            If (updateValues) Then
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMsgs)

            Return validateMsgs

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' On an exception, a fresh message set with the single error is returned instead of
            ' the partial validation results.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            Dim layerDef As ApLayer

            ' From here on, m_parameters refers to the caller's current values rather than to the
            ' definitions from ParameterInfo.
            m_parameters = paramvalues

            Dim layerDefs As New ApLayers
            'create output apLayer
            Dim gagePolyLayer As ApLayer = layerDefs.Create("GagePoly", False)
            Dim fieldDefs As ApFields = gagePolyLayer.Fields
            Dim tmpField As ApField

            tmpField = fieldDefs.Create("NAME", 3)
            fieldDefs.Add(tmpField, tmpField.TagName)
            tmpField = fieldDefs.Create("FEATUREID", 3)
            fieldDefs.Add(tmpField, tmpField.TagName)
            layerDefs.Add(gagePolyLayer, gagePolyLayer.TagName)
            Dim parameter As IGPParameter = paramvalues.Element(m_gagePolyIndex)
            Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            ' The output parameter is updated only once the user has entered an output, because
            ' before that there is no target to attach the field schema to.
            If Not (gpValue.IsEmpty()) Then
                layerDef = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, gagePolyLayer.TagName, "")
                ApConfigGP.UpdateGPParameterWithFields(parameter, gagePolyLayer, layerDef)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Returns early when the messages carry an error; there are no extra checks otherwise,
            ' and any failure is only logged.
            If (CType(Messages, IGPMessage).IsError) Then
                Return
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' Repeats the configuration lookup from ParameterInfo, because Execute may run on an
            ' instance whose configuration state is out of date.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debugLevel As Integer
            debugLevel = ApConfigBasic.ProgDebugLevel

            Dim aParameter As IGPParameter
            Dim gpValue As IGPValue
            Dim outParameter As IGPParameter
            Dim outGPValue As IGPValue

            Dim apLayersNew As ApLayers
            Dim apLayerNew As ApLayer
            ' Maps each layer tag to the parameter value the user supplied;
            ' GetApLayersByGPValueCollection matches these values to the definitions in layerDefs
            ' by tag.
            Dim loadGPValuesCollect As New Hashtable
            Dim layerDefs As New ApLayers()
            Dim layerDef As ApLayer
            Dim fieldDefs As ApFields
            Dim tmpField As ApField
            Dim validNameReturnStr As String

            '"RawDEM"
            layerDef = layerDefs.Create("RawDEM", True)
            layerDefs.Add(layerDef, layerDef.TagName)
            aParameter = paramvalues.Element(m_rawdemIndex)
            gpValue = m_gpUtilities.UnpackGPValue(aParameter)
            loadGPValuesCollect.Add(layerDef.TagName, gpValue)
            'Gagepoint
            layerDef = layerDefs.Create("GagePoint", True)
            fieldDefs = layerDef.Fields

            ' Declares the source attributes that are later copied from each gage point: HYDROID
            ' goes into FEATUREID and NAME into NAME on the polygon.
            tmpField = fieldDefs.Create("NAME", 1)
            fieldDefs.Add(tmpField, tmpField.TagName)
            tmpField = fieldDefs.Create("HYDROID", 1)
            fieldDefs.Add(tmpField, tmpField.TagName)
            layerDefs.Add(layerDef, layerDef.TagName)
            aParameter = paramvalues.Element(m_gagePointIndex)
            gpValue = m_gpUtilities.UnpackGPValue(aParameter)
            loadGPValuesCollect.Add(layerDef.TagName, gpValue)

            '"Gage Poly"
            layerDef = layerDefs.Create("GagePoly", False)
            fieldDefs = layerDef.Fields

            tmpField = fieldDefs.Create("NAME", 3)
            fieldDefs.Add(tmpField, tmpField.TagName)
            tmpField = fieldDefs.Create("FEATUREID", 3)
            fieldDefs.Add(tmpField, tmpField.TagName)
            layerDefs.Add(layerDef, layerDef.TagName)
            outParameter = paramvalues.Element(m_gagePolyIndex)
            outGPValue = m_gpUtilities.UnpackGPValue(outParameter)
            loadGPValuesCollect.Add(layerDef.TagName, outGPValue)

            validNameReturnStr = ""
            ' Any non-empty validNameReturnStr means the layers could not be resolved, and
            ' execution stops with that text as an error.
            apLayersNew = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, layerDefs, loadGPValuesCollect, validNameReturnStr)
            If validNameReturnStr <> "" Then
                message.AddError(2, validNameReturnStr)
                Return
            End If

            ' Success or failure is read from validNameReturnStr, which the function fills only on
            ' failure or cancellation; its return value, including the success text, is ignored
            ' here.
            GageThiessenWithoutEditorLicense(apLayersNew, ApConfigBasic.ProgDebugLevel, trackcancel, message, validNameReturnStr)
            If validNameReturnStr <> "" Then
                message.AddError(2, validNameReturnStr)
                Return
            End If

            If (m_gpUtilities.CanAddToMap) Then
                ' gpValue here still holds the gage point value, the last one unpacked before the
                ' output parameter.
                If Not (gpValue.IsEmpty) Then
                    apLayerNew = apLayersNew.GetApLayerByTagName("GagePoly")
                    ' Rebuilds the output as a feature layer value from the resolved target
                    ' location and name, so the map receives the class that was actually written.
                    outGPValue = m_gpUtilities.CreateParameterValue(apLayerNew.TargetLocation & "\" & apLayerNew.Name, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(outGPValue, outParameter)
                    m_gpUtilities.AddToMap(outGPValue, apLayerNew.Name, False)
                    outParameter.Value.SetAsText(apLayerNew.TargetLocation & "\" & apLayerNew.Name)
                End If
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The members with a 1 suffix are not bound to the interface; each one except GetRenderer1
    ''' delegates to its interface counterpart.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Call Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As IName
        Get
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Returns a status string, but callers must check exMessage, because some exits return without
    ''' setting the return value. The layer definitions must contain RawDEM, GagePoint and GagePoly,
    ''' already resolved to layers.
    ''' </summary>
    Function GageThiessenWithoutEditorLicense(ByVal layerDefs As ApLayers, ByVal debugLevel As Integer, _
                ByRef trackcancel As ITrackCancel, _
                ByRef messages As IGPMessages, ByRef exMessage As String) As String


        Dim gp As New GeoProcessor

        ' These geoprocessor settings are captured here so the Finally block can put them back
        ' after the AssignHydroID call.
        Dim addToMap As Boolean = gp.AddOutputsToMap
        Dim overwritten As Boolean = gp.OverwriteOutput

        Dim gpUtilities As IGPUtilities2 = New GPUtilitiesClass

        Dim gpCursor As IFeatureCursor = Nothing
        Dim apSc As IFeatureCursor = Nothing
        Dim newEnv As IRasterAnalysisEnvironment = Nothing

        Try
            Dim v As IVariantArray

            Dim distanceOp As IDistanceOp
            Dim geoDataset As IGeoDataset
            Dim rasterDataset As IRasterDataset
            Dim rasterBandSrc As IRasterBand
            Dim rasterBandCollection As IRasterBandCollection
            Dim rasterDist As IFeatureClassDescriptor

            Dim outConversionOp As IConversionOp
            Dim workDataset As IDataset
            Dim targetFieldHyID As ApField
            Dim targetFieldName2 As ApField

            Dim sourceFieldHyID As ApField
            Dim sourceFieldName As ApField
            Dim count As Long = 0
            Dim layerDef As ApLayer

            layerDef = layerDefs.GetApLayerByTagName("RawDEM")
            Dim demLayer As IRasterLayer
            demLayer = CType(layerDef.pLayer, IRasterLayer)
            Dim demGeods As IGeoDataset
            demGeods = CType(demLayer.Raster, IGeoDataset)

            '' check if source feature class is gdb, feature class from non-ArcGIS format import can't perform file delete.

            layerDef = layerDefs.GetApLayerByTagName("GagePoint")
            Dim gagePointLayer As IFeatureLayer
            Dim gagePointClass As IFeatureClass
            Dim gagePointDs As IDataset

            gagePointLayer = CType(layerDef.pLayer, IFeatureLayer)
            gagePointClass = gagePointLayer.FeatureClass
            gagePointDs = CType(gagePointClass, IDataset)

            ' Shapefile gage points are rejected here; the check is on the workspace type only,
            ' not on the feature class itself.
            If gagePointDs.Workspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                exMessage = "Gage point feature class can not be a shape file. Please export the shape file to a geodatabase and try again!"
                Return GageThiessenWithoutEditorLicense
            End If

            sourceFieldHyID = layerDef.Fields.GetApFieldByTagName("HYDROID")
            sourceFieldName = layerDef.Fields.GetApFieldByTagName("NAME")
            ' Resolves the field indices against the actual table, so the index values used when
            ' copying attributes point at the real columns.
            layerDef.Fields.UpdateFieldsIndex(CType(gagePointClass, ITable))

            layerDef = layerDefs.GetApLayerByTagName("GagePoly")
            Dim gagePolyLayer As IFeatureLayer
            Dim gagePolyClass As IFeatureClass

            gagePolyLayer = CType(layerDef.pLayer, IFeatureLayer)
            gagePolyClass = gagePolyLayer.FeatureClass
            workDataset = CType(gagePolyClass, IDataset)
            targetFieldHyID = layerDef.Fields.GetApFieldByTagName("FEATUREID")
            targetFieldName2 = layerDef.Fields.GetApFieldByTagName("NAME")
            layerDef.Fields.UpdateFieldsIndex(CType(gagePolyClass, ITable))
            ' A failure to build the environment is reported through exMessage, and the function
            ' stops before any output is changed.
            newEnv = RasterHelper.SetNewDefaultEnvironment(demGeods, exMessage)
            If exMessage <> "" Then
                GageThiessenWithoutEditorLicense = exMessage
                Return GageThiessenWithoutEditorLicense
            End If


            Dim gageExtent As IEnvelope
            Dim dsGage As IGeoDataset = CType(gagePointClass, IGeoDataset)

            gageExtent = dsGage.Extent
            ' The analysis extent is the union of the gage and DEM extents, so gages lying outside
            ' the DEM still fall inside the grid; for example, a DEM covering x 0 to 100 with a
            ' gage at x 120 gives an extent from 0 to 120.
            gageExtent.Union(demGeods.Extent)

            newEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, gageExtent, demGeods)
            ' Installing the environment as the default affects the raster operations that follow;
            ' it is reset in the Finally block.
            newEnv.SetAsNewDefaultEnvironment()

            messages.AddMessage("Generating thiessen polygons...")

            rasterDist = New FeatureClassDescriptorClass
            ' The allocation zones are keyed by gage object ID, so each cell of the allocation
            ' output carries the ID of its nearest gage.
            rasterDist.Create(gagePointClass, Nothing, gagePointClass.OIDFieldName)
            distanceOp = New RasterDistanceOpClass
            ' Requests distance and allocation but no direction; with that combination, band index
            ' 1 below is the allocation band, which becomes the Thiessen zones.
            geoDataset = distanceOp.EucDistanceFull(CType(rasterDist, IGeoDataset), True, False, True)
            rasterBandCollection = CType(geoDataset, IRasterBandCollection)
            rasterBandSrc = rasterBandCollection.Item(1)
            rasterDataset = rasterBandSrc.RasterDataset

            outConversionOp = New RasterConversionOp

            Dim resultWorkspace As String
            Dim fileGDBPath As String
            Dim tempFGDB As IWorkspace
            Dim tempFeatureClass As IFeatureClass
            Dim bExist As Boolean

            resultWorkspace = RasterHelper.GetTempRasterWorkspace("")


            ' The polygonized zones first go to a uniquely named class in a scratch file
            ' geodatabase, so the name never collides with an earlier run.
            tempFGDB = CType(m_utilsGen.Try2OpenOrCreateFileGDB(resultWorkspace, "GeoHMSTemp.gdb", 0, bExist), IWorkspace)

            fileGDBPath = m_utilsGen.GetUniqueFeatureClassName(CType(tempFGDB, IFeatureWorkspace), "TempThiessen")
            tempFeatureClass = CType(outConversionOp.RasterDataToPolygonFeatureData(rasterDataset.CreateDefaultRaster, tempFGDB, fileGDBPath, False), IFeatureClass)
            ' All existing rows in the output are deleted first, so each run replaces the previous
            ' polygons; any failure of the delete is ignored.
            Try
                CType(gagePolyClass, ITable).DeleteSearchedRows(Nothing)
            Catch ex As Exception
            End Try
            m_gpUtilities.SetupEditSession(CType(gagePolyClass, IClass))
            ' Copies the temporary polygons into the output inside an edit session; an export
            ' error ends the function before the temporary class is deleted.
            GDBHelper.ExportFeatureClass(tempFeatureClass, gagePolyClass, False, exMessage)
            If exMessage <> "" Then
                GageThiessenWithoutEditorLicense = exMessage
                Return GageThiessenWithoutEditorLicense
            End If
            workDataset = CType(tempFeatureClass, IDataset)

            If workDataset.CanDelete Then
                workDataset.Delete()
            End If
            ' The session is closed and reopened here, so the attribute updates below start in a
            ' new session after the bulk export.
            m_gpUtilities.CleanupEditSession(False)
            m_gpUtilities.SetupEditSession(CType(gagePolyClass, IClass))
            Dim gpfeature As IFeature
            Dim searchFeature As IFeature
            gpCursor = gagePointClass.Search(Nothing, False)
            Dim spFIlter As IGeometry
            Dim countFeature As Long
            gpfeature = gpCursor.NextFeature
            messages.AddMessage("Assigning FeatureID and Name attributes...")
            ' For each gage, the polygon it intersects receives its HydroID and name. Only the
            ' first matching polygon is updated, and a gage that hits no polygon is skipped
            ' without a message.
            Do Until gpfeature Is Nothing
                'check if the user has clicked on cancel
                If trackcancel.Continue = False Then
                    exMessage = "Operation cancelled by the user!"
                    m_gpUtilities.CleanupEditSession(False)
                    Return GageThiessenWithoutEditorLicense
                End If
                spFIlter = gpfeature.ShapeCopy
                apSc = HMSFunctions.SpatialQuery(gagePolyClass, spFIlter, esriSpatialRelEnum.esriSpatialRelIntersects, countFeature)
                searchFeature = apSc.NextFeature
                If Not searchFeature Is Nothing Then
                    searchFeature.Value(targetFieldHyID.index) = gpfeature.Value(sourceFieldHyID.index)
                    searchFeature.Value(targetFieldName2.index) = gpfeature.Value(sourceFieldName.index)
                    searchFeature.Store()
                    count = count + 1
                End If

                ' count rises only when a polygon is stored, so after every 1000 stores the edit
                ' session is closed, memory is collected and a new session opens; for 2500 updates
                ' this happens twice.
                If count = 1000 Then
                    m_gpUtilities.CleanupEditSession(False)
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                    m_gpUtilities.SetupEditSession(CType(gagePolyClass, IClass))
                    count = 0
                End If

                ' Each spatial-query cursor is released within the same pass, so one cursor at
                ' most is open at a time.
                If Not apSc Is Nothing Then
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(apSc)
                    apSc = Nothing
                End If

                gpfeature = gpCursor.NextFeature
            Loop

            m_gpUtilities.CleanupEditSession(False)
            v = New VarArray
            ' Runs AssignHydroID on the output path with an empty second argument, giving the new
            ' polygons their own HydroIDs.
            v.Add(layerDef.TargetLocation & "\" & layerDef.Name)
            v.Add("")
            gp.Execute("AssignHydroID_archydro", v, trackcancel)
            GageThiessenWithoutEditorLicense = "Gage polygon processing successfully completed!"

            Return GageThiessenWithoutEditorLicense
        Catch ex As Exception
            ' Any exception closes the edit session with True, unlike the False used on the normal
            ' paths, and the exception text is returned through exMessage.
            m_gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            GageThiessenWithoutEditorLicense = exMessage
            Return GageThiessenWithoutEditorLicense
        Finally
            ' Both cursors are released explicitly, because a COM cursor left open can keep locks
            ' on the feature classes.
            If Not gpCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(gpCursor)
                gpCursor = Nothing
            End If
            If Not apSc Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(apSc)
                apSc = Nothing
            End If
            If Not newEnv Is Nothing Then
                newEnv.Reset()
            End If
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = addToMap
                gp.OverwriteOutput = overwritten
            End If
        End Try
    End Function
End Class
