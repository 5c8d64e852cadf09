' Implements the Snap Point geoprocessing tool. It passes batch point features, a snap stream
' raster and a snap distance given in cells to ArcHydroOp.SnapPointBatch, then publishes the
' output point feature class. ParameterInfo defines four parameters in a fixed order and records
' their positions in the index fields, which UpdateParameters and Execute then read from
' paramvalues. Until UpdateParameters first runs, m_iInitTool is nonzero and ParameterInfo returns
' a cached list built without configuration. UpdateParameters then sets m_iInitTool to 0, rebuilds
' the list from the Arc Hydro configuration and fills empty leading values with those defaults.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Runtime.InteropServices


''' <summary>
''' Each instance keeps its parameter list, configuration manager and parameter positions in fields,
''' so the framework's calls to ParameterInfo, Validate, UpdateParameters and Execute on the same
''' instance share that state.
''' </summary>
Public Class AHSnapPoint
    Implements IGPFunction2
    Dim m_geoProcessor As Geoprocessor = New Geoprocessor()
    Dim m_gpUtilities As IGPUtilities2 = New GPUtilities
    ''' <summary>
    ''' Parameter list that Validate and Execute check values against. It is set from ParameterInfo
    ''' and then replaced by the caller's paramvalues once UpdateParameters runs.
    ''' </summary>
    Dim m_parameters As IArray

    Dim m_metaDataFile As String = "SnapPoint_archydro.xml"
    Dim m_helpContextID As Long = 60110002

    Dim m_ahdName As String
    Dim m_ahProjName As String
    ''' <summary>
    ''' Configuration manager. It is taken from the open map when GetProgMgrInMap finds one,
    ''' otherwise a new one is loaded from ArcHydroTools.xml under ApConfig.AppPath;
    ''' m_configNodeName is the node that later lookups use.
    ''' </summary>
    Dim m_ApProgMgr As ApProgworkMgr
    Dim m_configNodeName As String

    ''' <summary>
    ''' Positions of the four parameters, assigned as 0 to 3 by ParameterInfo. Until ParameterInfo
    ''' runs on this instance each one is 0, so UpdateParameters and Execute rely on it having run
    ''' first.
    ''' </summary>
    Dim m_BatchPointIndex As Integer
    Dim m_SnapStreamGridIndex As Integer
    Dim m_SnapPointIndex As Integer
    Dim m_SnapDistNumCellsIndex As Integer

    ''' <summary>
    ''' Any nonzero value means configuration-based defaults have not been loaded yet. -9999 only
    ''' serves as a start value that differs from 0, and UpdateParameters sets it to 0 once.
    ''' </summary>
    Dim m_iInitTool As Integer = -9999
    ''' <summary>
    ''' List cached by the first ParameterInfo call made while m_iInitTool is nonzero, so later
    ''' calls in that state return the same array.
    ''' </summary>
    Dim m_parametersInit As IArray
#Region "IGPFunction2 Members"

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "SnapPoint"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Snap Point"
        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Looks up this tool's name object through the toolbox's function factory, keyed by
            ' the Name property.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory()
            Return CType(factory.GetFunctionName((Me.Name)), IName)
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return Me.m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Reports the tool as licensed unconditionally; the Spatial Analyst check happens at the start
    ''' of Execute.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return Me.m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds four parameters in index order: batch point features, snap stream raster, snap
    ''' distance in cells, and output snap point features. If anything throws, the error is logged
    ''' and the getter falls through to return Nothing.
    ''' </summary>
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' The configuration manager is resolved only when m_iInitTool is 0. Otherwise the
                ' cached list is returned if one exists.
                If m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities
                    End If
                    ' Prefers a manager already attached to the map. m_ahProjName is refreshed
                    ' only on that branch and keeps its previous value when the XML file is loaded
                    ' instead.
                    m_ApProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_ApProgMgr Is Nothing Then
                        m_ApProgMgr = New ApProgworkMgr

                        m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                        m_configNodeName = m_ApProgMgr.LoadXml(m_ahdName)

                    Else
                        m_ahProjName = m_ApProgMgr.pUtils.GetMapElementName(m_ApProgMgr.pMxDoc, m_ApProgMgr.pMap.Name, m_ApProgMgr.pMap)
                    End If
                Else
                    ' A Return inside Try still runs the Finally block, so even a cached return
                    ' forces a garbage collection.
                    If m_parametersInit IsNot Nothing Then Return m_parametersInit
                End If

                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim inputBatchPoint As IGPParameterEdit3 = New GPParameterClass()
                Dim inputBatchPointDE As IGPParameterEdit3 = New GPParameterClass()
                Dim batchPointFC As ApLayer
                Dim dataPath As String
                ' When m_iInitTool is 0, the layer comes from the configuration under the
                ' BatchPoint tag. Otherwise an ApLayer carrying only the tag and a type is used,
                ' so no configuration is read.
                If m_iInitTool = 0 Then
                    batchPointFC = GetApLayer(m_ApProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", dataPath, True)
                Else
                    batchPointFC = New ApLayer
                    batchPointFC.TagName = "BatchPoint"
                    batchPointFC.LayerType = ApLayer.ApLayerType.N_A_Type
                End If
                inputBatchPoint = GetGPParameterFromApLayer("", batchPointFC, "in_batchpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                            esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(inputBatchPoint)
                Me.m_BatchPointIndex = 0

                Dim snapStreamGrid As ApLayer
                If m_iInitTool = 0 Then
                    snapStreamGrid = GetApLayer(m_ApProgMgr, m_configNodeName, m_ahProjName, "SnapStreamGrid", dataPath, True)
                Else
                    snapStreamGrid = New ApLayer
                    snapStreamGrid.TagName = "SnapStreamGrid"
                    ' The raster parameter's bare layer is typed GridLayer, while both feature
                    ' parameters use N_A_Type.
                    snapStreamGrid.LayerType = ApLayer.ApLayerType.GridLayer
                End If

                Dim inputSnapstreamGrid As IGPParameterEdit3

                inputSnapstreamGrid = GetGPParameterFromApLayer("", snapStreamGrid, "in_snapstream_raster", esriGPParameterDirection.esriGPParameterDirectionInput, _
                                            esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameterArray.Add(inputSnapstreamGrid)
                Me.m_SnapStreamGridIndex = 1

                'Snap distance in number of cells
                Dim strSnapDistInM As String
                If m_iInitTool = 0 Then
                    ' The default cell count is read from the BatchWatershedDelineation entry
                    ' SnapToleranceNumCells. An empty or non-numeric setting falls back to 6: ""
                    ' becomes 6, "abc" becomes 6, and "10" stays 10.
                    strSnapDistInM = m_ApProgMgr.GetFunctionParam(m_configNodeName, "BatchWatershedDelineation", "SnapToleranceNumCells")
                    strSnapDistInM = IIf(strSnapDistInM = "", 6, strSnapDistInM)
                    strSnapDistInM = IIf(IsNumeric(strSnapDistInM), strSnapDistInM, 6)
                End If
                Dim snapDistNumCells As IGPDouble
                snapDistNumCells = New GPDouble()

                ' Without configuration the GPDouble's Value is never assigned here.
                If m_iInitTool = 0 Then
                    snapDistNumCells.Value = strSnapDistInM
                End If

                ' The variable is reused for a new GPParameter. The raster parameter already added
                ' at position 1 is unaffected, because the array holds that earlier object.
                inputSnapstreamGrid = New GPParameter
                inputSnapstreamGrid.Name = "snapdistnumcells"
                inputSnapstreamGrid.DisplayName = "Snapping Distance in number of cells"
                inputSnapstreamGrid.DataType = New GPDoubleType

                inputSnapstreamGrid.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                inputSnapstreamGrid.Value = snapDistNumCells
                inputSnapstreamGrid.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                parameterArray.Add(inputSnapstreamGrid)
                Me.m_SnapDistNumCellsIndex = 2

                Dim snapPoint As ApLayer
                If m_iInitTool = 0 Then
                    snapPoint = GetApLayer(m_ApProgMgr, m_configNodeName, m_ahProjName, "SnapPoint", dataPath, True)
                Else
                    snapPoint = New ApLayer
                    snapPoint.TagName = "SnapPoint"
                    snapPoint.LayerType = ApLayer.ApLayerType.N_A_Type
                End If


                Dim outputSnapPointFC As IGPParameterEdit3

                ' Only the output parameter receives dataPath. In the pass without configuration
                ' no call is given dataPath, so it is still Nothing there.
                outputSnapPointFC = GetGPParameterFromApLayer(dataPath, snapPoint, "out_snappoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                            esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                parameterArray.Add(outputSnapPointFC)
                Me.m_SnapPointIndex = 3
                ' Only the list built without configuration is cached; configured lists are
                ' rebuilt on every call.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameterArray
                End If
                Return parameterArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Forces a collection and waits for finalizers on every exit, including errors and
                ' cached returns, so wrappers of the COM objects created above can be finalized.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get

    End Property

    ''' <summary>
    ''' If an exception occurs, it is logged and the function returns it as an error message.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' ParameterInfo is fetched lazily. A Validate that runs before any UpdateParameters
            ' therefore checks against the list built without configuration.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            'Check to see if updating the parameters is necessary
            If updateValues = True Then UpdateParameters(paramvalues, envMgr)
            'Call the Internal Validate routine to check the parameters
            Dim validateMsg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMsg) 'Customize messages for this tool
            Return validateMsg

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Runs the one-time switch to configured defaults, then takes the caller's values as the
    ''' current parameter list and refreshes the output parameter's fields and output properties.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim outGPParameter As IGPParameter
            Dim outGPValue As IGPValue

            Dim inOutGPParameter As IGPParameter
            Dim inOutGPValue As IGPValue
            ' The first call sets m_iInitTool to 0 before calling ParameterInfo, so that call
            ' loads the configuration and builds configured defaults.
            If Not m_iInitTool = 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    ' Defaults are copied only into leading empty values, because the loop stops
                    ' at the first value that already has text. For example, if positions 0 and 1
                    ' are empty and position 2 holds 8, positions 0 and 1 get the configured text
                    ' and position 3 is left as it is.
                    For j As Integer = 0 To m_parameters.Count - 1
                        Dim dumGPPara As IGPParameter3 = paramvalues.Element(j)
                        Dim dumGPVal As IGPValue = m_gpUtilities.UnpackGPValue(dumGPPara)
                        If dumGPVal.GetAsText <> "" Then Exit For
                        outGPParameter = m_parameters.Element(j)
                        outGPValue = m_gpUtilities.UnpackGPValue(outGPParameter)

                        dumGPVal.SetAsText(outGPValue.GetAsText)
                        m_gpUtilities.PackGPValue(dumGPVal, dumGPPara)
                    Next
                End If
            End If

            ' From here on m_parameters is the caller's array, so later Validate calls check
            ' against these values.
            m_parameters = paramvalues
            ''Here we can reset the value based on other parameters
            outGPParameter = paramvalues.Element(Me.m_BatchPointIndex)
            outGPValue = m_gpUtilities.UnpackGPValue(outGPParameter)

            ' Describes the SnapPoint output with a FEATUREID field that need not already exist.
            ' Below, only the layer's tag name is used to fetch the configured layer.
            Dim lyrsNew As New ApLayers()
            Dim aplyrOut As ApLayer = lyrsNew.Create("SnapPoint", False)
            Dim apFlds As ApFields = aplyrOut.Fields
            Dim aplyrFld As ApField = apFlds.Create("FEATUREID", _
                        ApField.ApFieldMustExist.EitherLayerOrFieldDoesNotExist)
            apFlds.Add(aplyrFld, aplyrFld.TagName)
            lyrsNew.Add(aplyrOut, aplyrOut.TagName)

            inOutGPParameter = paramvalues.Element(Me.m_SnapPointIndex)
            inOutGPValue = m_gpUtilities.UnpackGPValue(inOutGPParameter)
            ' Fields are refreshed only once the output has a value. The path and workspace update
            ' also needs a batch point value, and its result is packed back into the output
            ' parameter.
            If Not inOutGPValue.IsEmpty Then

                aplyrOut = lyrsNew.GetApLayerByTagName("SnapPoint")
                UpdateGPParameterWithFields(inOutGPParameter, _
                                            ApConfigGP.GetApLayer(m_ApProgMgr, m_configNodeName, m_ahProjName, aplyrOut.TagName, "", True))
                If Not outGPValue.IsEmpty Then
                    'Update output data path and and workspace type
                    UpdateOutputProperties(pEnvMgr, outGPValue, inOutGPValue)
                    m_gpUtilities.PackGPValue(inOutGPValue, inOutGPParameter)
                End If
            End If
            ' The same refresh runs again on the output parameter, re-reading its value after the
            ' first pass packed it.
            inOutGPParameter = paramvalues.Element(Me.m_SnapPointIndex)
            inOutGPValue = m_gpUtilities.UnpackGPValue(inOutGPParameter)
            If Not inOutGPValue.IsEmpty Then

                aplyrOut = lyrsNew.GetApLayerByTagName("SnapPoint")
                UpdateGPParameterWithFields(inOutGPParameter, _
                                            ApConfigGP.GetApLayer(m_ApProgMgr, m_configNodeName, m_ahProjName, aplyrOut.TagName, "", True))
                If Not outGPValue.IsEmpty Then
                    'Update output data path and and workspace type
                    UpdateOutputProperties(pEnvMgr, outGPValue, inOutGPValue)
                    m_gpUtilities.PackGPValue(inOutGPValue, inOutGPParameter)
                End If
            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        ' Any exception while inspecting the messages is logged, and the messages are left
        ' unchanged.
        Try
            If Messages.IsError Then
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the license, reloads the configuration, resolves inputs and output by tag, converts
    ''' the cell count to a distance and runs ArcHydroOp.SnapPointBatch. Failures are reported as
    ''' error messages with code 2 rather than thrown.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim rasterDir As IRasterLayer 'raster layer of the snap stream grid

        Dim snapDistInMeter As Double 'snapping distance

        Dim batchPointFC As IGPValue = Nothing
        Dim snapStreamGrid As IGPValue
        Dim snapFC As IGPValue
        Dim snapDistNumCells As IGPParameter
        Dim sFun As String

        Dim pFLayers As New Hashtable
        Dim apLyrs As ApLayers
        Dim fld As ApField

        Dim sRef As ISpatialReference = Nothing
        Dim apLayerOut As ApLayer

        Dim trueStartTime As Long = DateTime.Now.Ticks
        Try
            ' Uses the debug level left from earlier runs, since it is reloaded from configuration
            ' only further down. For example, level 3 has bit 1 set and logs the start, while
            ' level 2 does not.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then _
            ApConfigBasic.write2Log([GetType].Name & " start.", False, trueStartTime)

            ' CheckSpatialAnalystLicense reports a problem through sFun, and any non-empty text
            ' ends the run as an error.
            Call ApHydro.RasterHelper.CheckSpatialAnalystLicense(sFun)
            If sFun <> "" Then
                message.AddError(2, sFun)
                Return
            End If

            'It also validate read/write permission of input variables
            Dim maxEvrty As Integer = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity

            ' The configuration is resolved again here, with the same preference for a manager
            ' attached to the map, so m_ApProgMgr is set even if ParameterInfo never loaded it.
            m_ApProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_ApProgMgr Is Nothing Then
                m_ApProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"

                m_configNodeName = m_ApProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_ApProgMgr.pUtils.GetMapElementName(m_ApProgMgr.pMxDoc, m_ApProgMgr.pMap.Name, m_ApProgMgr.pMap)

            End If
            'Set up debug mode and message visibility
            ApConfigBasic.ProgDebugLevel = m_ApProgMgr.GetProgDebug(m_configNodeName)
            message.AddMessage("DebugLevel=" & ApConfigBasic.ProgDebugLevel)
            ' Any nonzero level opens the ApGP log file for this run.
            If ApConfigBasic.ProgDebugLevel > 0 Then
                ApConfigBasic.OpenLogFile("ApGP", , True)
                ApConfigBasic.write2Log("AHBatchWatershedDelineation.Execute: ConfigLoaded From: " & m_ahdName, True)
            End If


            'get input parameters
            Dim inGPParameter As IGPParameter
            Dim dgpVlu As IGPValue
            Dim dgpVluSnapDistinCellsIn As IGPValue

            inGPParameter = paramvalues.Element(Me.m_BatchPointIndex)
            batchPointFC = m_gpUtilities.UnpackGPValue(inGPParameter)

            inGPParameter = paramvalues.Element(Me.m_SnapStreamGridIndex)
            snapStreamGrid = m_gpUtilities.UnpackGPValue(inGPParameter)

            ' inGPParameter is left pointing at the output parameter, and it is reused at the end
            ' to publish the result path.
            inGPParameter = paramvalues.Element(Me.m_SnapPointIndex)
            snapFC = m_gpUtilities.UnpackGPValue(inGPParameter)

            snapDistNumCells = paramvalues.Element(Me.m_SnapDistNumCellsIndex)
            dgpVluSnapDistinCellsIn = m_gpUtilities.UnpackGPValue(snapDistNumCells)

            Dim strSnapDistInM As String
            strSnapDistInM = dgpVluSnapDistinCellsIn.GetAsText
            ' Same fallback as in ParameterInfo: empty or non-numeric text becomes 6 cells before
            ' conversion to Double.
            strSnapDistInM = IIf(strSnapDistInM = "", 6, strSnapDistInM)
            snapDistInMeter = CDbl(IIf(IsNumeric(strSnapDistInM), strSnapDistInM, 6))

            apLyrs = New ApLayers



            ' The BatchPoint layer must already exist, and it must also carry SNAPON. pFLayers
            ' pairs each tag with the GP value the user chose.
            Dim lyrOut = apLyrs.Create("BatchPoint", True)
            Dim flds = lyrOut.Fields
            fld = flds.Create("HYDROID", ApField.ApFieldMustExist.LayerMustExist)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("SNAPON", ApField.ApFieldMustExist.BothLayerAndFieldMustExist)
            flds.Add(fld, fld.TagName)
            apLyrs.Add(lyrOut, lyrOut.TagName)
            pFLayers.Add(lyrOut.TagName, batchPointFC)

            lyrOut = apLyrs.Create("SnapStreamGrid", True)
            apLyrs.Add(lyrOut, lyrOut.TagName)
            pFLayers.Add(lyrOut.TagName, snapStreamGrid)


            ' The SnapPoint output is created new and added to both the map and the geodatabase.
            ' Its HYDROID, FEATUREID, SNAPON, SNAPPED and DISTSNAPPED fields need not exist yet.
            lyrOut = apLyrs.Create("SnapPoint", False, ApLayer.ApLayerType.N_A_Type, ApLayer.ApLayerCreation.AddToMapAndGDB)
            flds = lyrOut.Fields
            fld = flds.Create("HYDROID", ApField.ApFieldMustExist.EitherLayerOrFieldDoesNotExist)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("FEATUREID", ApField.ApFieldMustExist.EitherLayerOrFieldDoesNotExist)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("SNAPON", ApField.ApFieldMustExist.EitherLayerOrFieldDoesNotExist)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("SNAPPED", ApField.ApFieldMustExist.EitherLayerOrFieldDoesNotExist)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("DISTSNAPPED", ApField.ApFieldMustExist.EitherLayerOrFieldDoesNotExist)
            flds.Add(fld, fld.TagName)
            apLyrs.Add(lyrOut, lyrOut.TagName)
            pFLayers.Add(lyrOut.TagName, snapFC)

            ' The batch points' spatial reference is handed to layer resolution, and it is
            ' released in Finally.
            sRef = CType(batchPointFC, IDEGeoDataset).SpatialReference
            ' Resolves the tags into layers and replaces apLyrs; any message in sFun stops the
            ' run.
            apLyrs = GetApLayersByGPValueCollection(m_ApProgMgr, m_configNodeName, m_ahProjName, apLyrs, pFLayers, sFun, sRef)
            If sFun <> "" Then
                message.AddError(2, sFun)
                Return
            End If

            rasterDir = apLyrs.GetApLayerByTagName("SnapStreamGrid").pLayer
            ' Falls back to a layer tagged StreamGrid when the SnapStreamGrid entry has no layer.
            If rasterDir Is Nothing Then rasterDir = apLyrs.GetApLayerByTagName("StreamGrid").pLayer

            ' Converts cells to distance using the raster's mean X cell size. For example, 6 cells
            ' on a grid with 30-unit cells gives 180 in the raster's units.
            snapDistInMeter = CType(rasterDir.Raster, IRasterProps).MeanCellSize.X * snapDistInMeter

            'now we can call the snappoint functions
            Dim pResult As String
            Dim lLayer As Integer

            lLayer = ApConfigBasic.ProgDebugLevel
            ' The current debug level is passed as lLayer. sFun carries a failure, and pResult
            ' carries any text to show.
            pResult = ArcHydroOp.SnapPointBatch(apLyrs, snapDistInMeter, lLayer, trackcancel, message, sFun)
            If sFun <> "" Then
                message.AddError(2, sFun)
                Return
            End If
            If pResult <> "" Then message.AddMessage(pResult)

            apLayerOut = apLyrs.GetApLayerByTagName("SnapPoint")
            ' The output is packed as a feature layer value only when the framework allows adding
            ' to the map. It is added and symbolized only if outputs are also added to the map.
            If m_gpUtilities.CanAddToMap Then
                dgpVlu = m_gpUtilities.CreateParameterValue(apLayerOut.FullDataPathFC, _
                                New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(dgpVlu, inGPParameter)
                If m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(dgpVlu, apLayerOut.Name)
                    ApplySymbology(m_ApProgMgr, apLayerOut)
                End If
            End If

            ' The output path is written into the parameter's value whether or not it was added to
            ' the map.
            inGPParameter.Value.SetAsText(apLayerOut.FullDataPathFC)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            message.AddError(2, ex.ToString)
        Finally
            ' Releases the spatial reference COM object on every exit, including the early
            ' Returns.
            If Not sRef Is Nothing Then
                Marshal.ReleaseComObject(sRef)
                sRef = Nothing
            End If
        End Try
    End Sub
#End Region

   
End Class
