' Implements a geoprocessing tool that takes one DEM raster and produces two output feature
' classes through the ArcHydroOp.DepressionEvaluation routine. ParameterInfo builds the three
' parameters, records their positions and creates m_gpUtilities; Validate and UpdateParameters
' then keep m_parameters current and fill in the output properties from the DEM. Execute depends
' on m_gpUtilities and m_parameters, which are set only by those earlier calls, so the framework's
' usual order of ParameterInfo or Validate before Execute is required. Execute checks the licence
' and revalidates, and it describes the three layers and their fields by tag name. It then
' resolves them against the user's values, computes a Z unit factor, runs the operation and can
' add the outputs to the map.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE
Imports System.Runtime.InteropServices
Imports System.IO

Public Class AHDepressionEvaluation
    Implements IGPFunction2

    ''' <summary>
    ''' Returned as-is by MetadataFile.
    ''' </summary>
    Dim m_metaDataFile As String = "DepressionEvaluation_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which narrows it to Integer; the value fits in that range.
    ''' </summary>
    Dim m_helpContextID As Long = 60030024
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter array used as the reference in InternalValidate. It is filled lazily by
    ''' Validate and replaced by UpdateParameters.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Only its AddOutputsToMap setting is read, in Execute.
    ''' </summary>
    Dim m_geoProcessor As New GeoProcessor
#Region "GUID"
    Public Const ClassId As String = "0a2db6ae-3fdb-4657-b779-76429aa7919d"
    Public Const InterfaceId As String = "9bf8c9ba-14c7-43db-97e5-98968711a32b"
    Public Const EventsId As String = "3c155479-d996-4058-9b49-06a0cd9291c6"
#End Region
    ''' <summary>
    ''' Path of the configuration file loaded when no program manager is found in the map.
    ''' </summary>
    Dim m_ahdName As String
    Dim m_ahProjName As String
    Dim m_apProgMgr As ApProgworkMgr
    Dim m_configNodeName As String

    ''' <summary>
    ''' The next three fields are positions in the parameter array, set in ParameterInfo.
    ''' UpdateParameters and Execute use them to read values, so they must match the order in which
    ''' parameters are added.
    ''' </summary>
    Dim m_depressionPolyIndex As Integer
    Dim m_depressionDAIndex As Integer
    Dim m_DEMIndex As Integer

#Region "IGPFunction2 Members"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "DepressionEvaluation"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Depression Evaluation"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            ' The program manager is looked up again on each call. If the map has none, a fresh
            ' one loads ArcHydroTools.xml from the application path and its node name is kept for
            ' later lookups. Otherwise the project name is read from the current map element.
            Try


                ' Created here only, so any method that uses m_gpUtilities relies on this property
                ' having run first.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")


                Dim apLyr As ApLayer
                Dim tagName As String
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array


                Dim gpparam As IGPParameterEdit3 = New GPParameter
                Dim paramout As IGPParameterEdit3 = New GPParameter

                '0. Input DEM
                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", tagName, True, ApLayer.ApLayerType.ApRasterLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                ' The input is built with an empty tag name, while each output passes the tagName
                ' variable after its GetApLayer call.
                gpparam = GetGPParameterFromApLayer("", apLyr, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)

                paramArr.Add(gpparam)
                m_DEMIndex = 0

                '1. Output depression features
                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Depression", tagName, True, ApLayer.ApLayerType.ApRasterLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                paramout = GetGPParameterFromApLayer(tagName, apLyr, "out_depression_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paramArr.Add(paramout)
                m_depressionPolyIndex = 1

                '2. Output depression drainage features
                apLyr = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DepressionDArea", tagName, True, ApLayer.ApLayerType.ApRasterLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                paramout = GetGPParameterFromApLayer(tagName, apLyr, "out_depression_drainage_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                paramArr.Add(paramout)
                m_depressionDAIndex = 2

                ' If anything above throws, the error is logged and the property ends without a
                ' Return, so it yields Nothing.
                Return paramArr
            Catch ex As Exception
                Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers, so wrappers created while building
                ' the parameters are finalized before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate

        Try
            ' Reading ParameterInfo here also creates m_gpUtilities, which InternalValidate below
            ' needs.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            ' If an exception occurs, it is logged and returned as an error message.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, msgs)
            ' Any exception is logged and turned into a message list holding one error with code 2
            ' and the exception text.
            Return msgs
        Catch ex As Exception
            Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

#End Region
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim sMsg As String
            'set spatial analysis licenses to use
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If Not sMsg = "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If

            Dim _msgs As ESRI.ArcGIS.Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim _success As Boolean
            ' Despite its name, _success here marks that the values must be validated again; later
            ' it marks that Execute must stop.
            If _msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then _success = True
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            'handle situations in which the interface layer isn't defined
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pGPParam As IGPParameter
            ' When the first validation message is an error, the DEM parameter is refilled from
            ' the DEM layer defined in the configuration, and validation is run again.
            If _msgs.GetMessage(0).IsError Then
                Dim inGPDEM As IGPValue
                Dim demLayer As ApLayer
                Dim tagName As String
                'DEM
                pGPParam = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(pGPParam)
                demLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", tagName, True, ApLayer.ApLayerType.ApRasterLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNone, ApLayer.ApHas.ApHasNone, Nothing)
                inGPDEM = GPValueFromApLayer(tagName, demLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(inGPDEM, pGPParam)
                _success = True
            End If
            If _success Then _msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' After the reset, an error in the first message of the second validation ends Execute
            ' with a fixed error text.
            _success = False 'reset the flags
            If _msgs.GetMessage(0).IsError Then
                message.AddError(2, "in_dem_raster not defined properly.")
                _success = True
            End If
            If _success Then Exit Sub

            'unpack values
            Dim in_DEM As IGPValue
            pGPParam = paramvalues.Element(m_DEMIndex)
            in_DEM = m_gpUtilities.UnpackGPValue(pGPParam)

            Dim pGPParamDepression As IGPParameter
            pGPParamDepression = paramvalues.Element(m_depressionPolyIndex)
            Dim out_depressionFeatures As IGPValue
            out_depressionFeatures = m_gpUtilities.UnpackGPValue(pGPParamDepression)

            Dim pGPParamDArea As IGPParameter
            pGPParamDArea = paramvalues.Element(m_depressionDAIndex)
            Dim out_depressionDAreaFeatures As IGPValue
            out_depressionDAreaFeatures = m_gpUtilities.UnpackGPValue(pGPParamDArea)

            ' Maps each layer tag name to the GP value the user supplied, so
            ' GetApLayersByGPValueCollection can pair each layer description in newLayers with its
            ' dataset.
            Dim dicGPValues As New System.Collections.Hashtable()
            Dim newLayers As New ApLayers
            Dim lyr As ApLayer
            lyr = newLayers.Create("DEM", True)
            newLayers.Add(lyr, lyr.TagName)
            dicGPValues.Add(lyr.TagName, in_DEM)

            ' The two output layers are described as feature layers created from scratch, each
            ' with the fields listed after it, and each is added to newLayers only after its
            ' fields are set.
            lyr = newLayers.Create("Depression", False, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApCreateFromScratch)
            Dim flds As ApFields = lyr.Fields
            Dim fld As ApField = flds.Create("HYDROID", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("GRIDID", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("DRAINID", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("ISSINK", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("FILLDEPTH", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("FILLAREA", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("FILLVOLUME", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("BOTTOMELEV", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("FILLELEV", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("DRAINAREA", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            newLayers.Add(lyr, lyr.TagName)
            dicGPValues.Add(lyr.TagName, out_depressionFeatures)

            lyr = newLayers.Create("DepressionDArea", False, ApLayer.ApLayerType.ApFeatureLayer, ApLayer.ApLayerCreation.ApCreateFromScratch)
            flds = lyr.Fields
            fld = flds.Create("HYDROID", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("GRIDID", ApField.ApFieldMustExist.Exists)
            flds.Add(fld, fld.TagName)
            newLayers.Add(lyr, lyr.TagName)
            dicGPValues.Add(lyr.TagName, out_depressionDAreaFeatures)


            ' The DEM value must be usable as an IDEGeoDataset; otherwise the cast throws and the
            ' outer Catch reports it as an error. Its spatial reference is passed on for the
            ' resolved layers.
            Dim pSpatialReference As ISpatialReference = CType(in_DEM, IDEGeoDataset).SpatialReference
            Dim ahLayers As ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, newLayers, dicGPValues, sMsg, pSpatialReference, "", False)
            If Not sMsg = "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If
            ' The raster is read from the DEM entry of newLayers, so that entry's pLayer must be a
            ' raster layer.
            Dim dZUnitFactor As Double = ApHydro.GDBHelper.ReturnZUnitFactorGP(CType(CType(newLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer).Raster, IGeoDataset), message, sMsg)
            ' A failed Z factor does not stop the tool: the helper's text is passed on, a warning
            ' is added and a factor of 1 is used.
            If Not sMsg = "" Then
                message.AddMessage(sMsg)
                message.AddWarning("Z factor computation did not succeed. Using a factor of 1 instead!")
                dZUnitFactor = 1
            End If
            ArcHydroOp.DepressionEvaluation(m_apProgMgr, m_configNodeName, ahLayers, dZUnitFactor, 0, trackcancel, message, sMsg)
            If Not sMsg = "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If

            ' Outputs are added only when the utilities allow map changes and the geoprocessor
            ' setting asks for it. Each output parameter is then repacked as a feature layer value
            ' pointing at the created feature class, added to the map under the layer's name,
            ' symbolized, and its text set to that path.
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                lyr = ahLayers.GetApLayerByTagName("Depression")
                out_depressionFeatures = m_gpUtilities.CreateParameterValue(lyr.FullDataPathFC, New GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(out_depressionFeatures, pGPParamDepression)
                m_gpUtilities.AddToMap(out_depressionFeatures, lyr.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, lyr)
                pGPParamDepression.Value.SetAsText(lyr.FullDataPathFC)

                lyr = ahLayers.GetApLayerByTagName("DepressionDArea")
                out_depressionDAreaFeatures = m_gpUtilities.CreateParameterValue(lyr.FullDataPathFC, New GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(out_depressionDAreaFeatures, pGPParamDArea)
                m_gpUtilities.AddToMap(out_depressionDAreaFeatures, lyr.Name, False, Nothing)
                ApConfigGP.ApplySymbology(m_apProgMgr, lyr)
                pGPParamDArea.Value.SetAsText(lyr.FullDataPathFC)
            End If
        Catch ex As Exception
            ' Any exception ends the run with one error holding the full exception text.
            message.AddError(2, ex.ToString())
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The name is resolved through the factory using Name, so Name must match an entry the
            ' factory knows.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factory.GetFunctionName(Me.Name), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' Returning Nothing supplies no custom renderer for any parameter.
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
        ' Always reports the tool as licensed; the Spatial Analyst licence is checked only when
        ' Execute runs.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Nothing means no custom dialog class is supplied for this tool.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The Get bodies of these private properties contain no Return, so in Visual Basic each yields
    ''' its type's default value: Nothing for objects and strings, 0 for Integer.
    ''' </summary>
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get

        End Get
    End Property

    Private ReadOnly Property HelpContext1() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property MetadataFile1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get

        End Get
    End Property

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' The IsError check holds no statements, so the messages stay exactly as
            ' InternalValidate produced them; only exceptions are acted on, by logging.
            If Messages.IsError Then

            End If
        Catch ex As Exception
            Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Storing the current values makes them the reference array for the InternalValidate
            ' calls that follow.
            m_parameters = paramvalues

            Dim pGPParam As IGPParameter
            Dim in_DEM As IGPValue
            pGPParam = paramvalues.Element(m_DEMIndex)
            in_DEM = m_gpUtilities.UnpackGPValue(pGPParam)
            ' Only a non-empty DEM updates the outputs. Each output value is passed with the DEM
            ' and the environment to UpdateOutputProperties, then packed back into its parameter.
            ' With an empty DEM both outputs stay unchanged.
            If Not in_DEM.IsEmpty Then
                Dim outputFeatureGrid As IGPValue
                pGPParam = paramvalues.Element(m_depressionPolyIndex)
                outputFeatureGrid = m_gpUtilities.UnpackGPValue(pGPParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, in_DEM, outputFeatureGrid)
                m_gpUtilities.PackGPValue(outputFeatureGrid, pGPParam)

                pGPParam = paramvalues.Element(m_depressionDAIndex)
                outputFeatureGrid = m_gpUtilities.UnpackGPValue(pGPParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, in_DEM, outputFeatureGrid)
                m_gpUtilities.PackGPValue(outputFeatureGrid, pGPParam)
            End If
        Catch ex As Exception
            Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' These public methods are not tied to the interface. With empty bodies, the functions return
    ''' their type's default value (Nothing or False) and Execute1 does nothing.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

    End Function

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Public Function IsLicensed1() As Boolean

    End Function

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function
End Class
