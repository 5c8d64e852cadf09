' Exposes a COM geoprocessing tool that takes a subwatershed feature class and six optional
' rasters and passes them to ApHydro.ArcHydroOp.GreenAmptParameters. ParameterInfo builds eight
' parameters from layer defaults in the ArcHydroTools.xml configuration: index 0 is the
' subwatershed layer, 1 to 6 are the rasters and 7 is the derived output. Validate caches that
' list, lets UpdateParameters give the output the input's fields, then runs internal validation.
' Execute revalidates, swaps any failing input for its configured default, pairs each value with
' an ApLayer by tag and runs the operation. ParameterInfo must be read first, because it creates
' the shared m_gpUtilities.
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog.DatasetBrowser
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.GISXDE.ApUtils

#Region "GUID Section"
<ComClass("29ce01b9-742b-4257-b892-f78941914a0d", "34e22400-bc8f-4c63-9cbe-231398b81231", _
        "ec4b4303-f82f-4b34-ae66-9cd3516c0ea9"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHComputeGreenAmptParams")> Partial Public Class AHComputeGreenAmptParams
    Implements IGPFunction2
    '_AHComputeGreenAmptParams
#End Region

    ''' <summary>
    ''' Created lazily by ParameterInfo and then used by Validate, Execute and UpdateParameters.
    ''' None of those three creates it, so ParameterInfo has to have been read before any of them is
    ''' called.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


    Public Sub New()
    End Sub

    ''' <summary>
    ''' HelpContext returns this Long as an Integer; the value lies within Integer range, so the
    ''' narrowing does not overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60060203
    ''' <summary>
    ''' Returned as a bare file name with no directory part.
    ''' </summary>
    Private m_metaDataFile As String = "ComputeGreenAmptParameters_archydro.xml"

    ''' <summary>
    ''' Holds the parameter definitions that InternalValidate checks values against. Validate fills
    ''' it from ParameterInfo on first use. UpdateParameters later replaces it with the value array
    ''' it receives, so later validations use that array.
    ''' </summary>
    Private m_parameters As IArray = Nothing
    ''' <summary>
    ''' Execute switches its AddOutputsToMap setting off while the operation runs and restores it
    ''' afterwards.
    ''' </summary>
    Private m_geoProcessor As IGeoProcessor = New GeoProcessorClass()

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

#Region "IGPFunction2 Member"
    ''' <summary>
    ''' FullName passes this same string to the function factory, so the two must stay identical.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "ComputeGreenAmptParameters"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Compute Green and Ampt Parameters"
        End Get
    End Property


    ''' <summary>
    ''' Creates a new AHGPFunctionFactory on each read and looks up the tool's name object with the
    ''' same key that Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pName As IName
            Dim pFnFact As IGPFunctionFactory = New AHGPFunctionFactory
            Dim sName As String = "ComputeGreenAmptParameters"
            pName = pFnFact.GetFunctionName(sName)
            Return pName
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            ' The help file is named without a path.
            Return "arc_hydro_toolbox.chm"

        End Get
    End Property
    ''' <summary>
    ''' Reports the tool as licensed without any check; the Spatial Analyst license is tested at run
    ''' time in Execute instead.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile

        End Get
    End Property

    ''' <summary>
    ''' Nothing means the tool supplies no custom dialog class.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Builds a new parameter list on every read. Each input is seeded from an ApLayer that the
    ''' map's configuration holds under a tag such as Subwatershed or DCIAGrid. The Add order fixes
    ''' the indexes that Execute and UpdateParameters read by position. If an exception occurs, it
    ''' is logged and the getter returns Nothing, because the property is assigned only after the
    ''' last Add.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get

            Try

                ' The utilities object shared by every other method is created here and nowhere
                ' else.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Reuses the program manager tied to the current map when there is one. Otherwise
                ' a fresh manager loads ArcHydroTools.xml from the application path, and LoadXml
                ' supplies the configuration node name used by every lookup below.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                Dim sParamName As String
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"

                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With an existing manager, the project name is the element name of the active
                    ' map. In the fresh-manager branch, m_ahProjName keeps whatever value it
                    ' already had.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim ipsParameters As IArray = New ArrayClass
                Dim pInputDAGPParameter As IGPParameterEdit3 = New GPParameter
                Dim pOutputFCGPParameter As IGPParameterEdit3 = New GPParameter
                Dim pLayer As ApLayer

                ' All seven layer lookups pass the same type, geometry and flag arguments and
                ' differ only in the tag they ask for.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sParamName, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                ' The subwatershed input at index 0 is the one required parameter; every raster
                ' after it is optional.
                pInputDAGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_subwatershed_features", _
                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                      esriGPParameterType.esriGPParameterTypeRequired, 0)
                ipsParameters.Add(pInputDAGPParameter)


                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", sParamName, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pInputDAGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_dcia_raster", _
                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                      esriGPParameterType.esriGPParameterTypeOptional, 0)
                ' Clearing Value after the parameter is built leaves this optional raster blank
                ' rather than pre-filled, unlike the required input at index 0.
                pInputDAGPParameter.Value = Nothing
                ipsParameters.Add(pInputDAGPParameter)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", sParamName, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pInputDAGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_pctimp_raster", _
                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                      esriGPParameterType.esriGPParameterTypeOptional, 0)
                pInputDAGPParameter.Value = Nothing
                ipsParameters.Add(pInputDAGPParameter)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", sParamName, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pInputDAGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_ksat_raster", _
                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                      esriGPParameterType.esriGPParameterTypeOptional, 0)
                pInputDAGPParameter.Value = Nothing
                ipsParameters.Add(pInputDAGPParameter)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", sParamName, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pInputDAGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_sst_raster", _
                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                      esriGPParameterType.esriGPParameterTypeOptional, 0)
                pInputDAGPParameter.Value = Nothing

                ipsParameters.Add(pInputDAGPParameter)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", sParamName, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pInputDAGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_ssu_raster", _
                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                      esriGPParameterType.esriGPParameterTypeOptional, 0)
                pInputDAGPParameter.Value = Nothing
                ipsParameters.Add(pInputDAGPParameter)

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", sParamName, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pInputDAGPParameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_porosity_raster", _
                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                      esriGPParameterType.esriGPParameterTypeOptional, 0)
                pInputDAGPParameter.Value = Nothing
                ipsParameters.Add(pInputDAGPParameter)


                ' The derived output at index 7 gets no value from the user; UpdateParameters
                ' fills in its schema from the subwatershed input.
                pOutputFCGPParameter = ApConfigGP.GetGPParameterDerivedFeatureTypeClass( _
                                "out_featureclass", "Output FeatureClass")

                ipsParameters.Add(pOutputFCGPParameter)

                ' Assigning to the property name sets the getter's return value, and that only
                ' happens when every step above has succeeded.
                ParameterInfo = ipsParameters
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString(), False, -1L, True, "", Nothing)
            Finally

                ' Runs on every read, whether it succeeded or failed, so the COM wrappers dropped
                ' above are collected and finalized here instead of lingering.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' UpdateParameters runs before InternalValidate, so the validation works on the parameters
    ''' it has just adjusted. An exception is logged and returned as an error message.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, _
                    ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        ' The definitions are built once; later calls reuse the cached m_parameters.
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo()
            End If

            'Return the default validation message
            If updateValues Then
                ' Refreshes the output schema before validation, so InternalValidate checks the
                ' parameters as they have just been adjusted.
                Call UpdateParameters(paramvalues, envMgr)
            End If

            Dim pGPMessages As IGPMessages
            ' InternalValidate returns one message per parameter in parameter order; Execute
            ' depends on that order when it reads messages by index.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, _
                        True, envMgr)
            ' UpdateMessages gets the same message object that is returned, so anything it adds
            ' appears in the result.
            Call UpdateMessages(paramvalues, envMgr, pGPMessages)
            Validate = pGPMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1L, True, "", Nothing)
            ' A new message set carrying the exception text replaces the one validation would have
            ' produced.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Runs the tool. It confirms Spatial Analyst, repairs failing inputs from configured defaults,
    ''' records each value under its layer tag, resolves those to ApLayers and passes them to
    ''' GreenAmptParameters. Problems are reported through message rather than thrown, and any
    ''' exception ends up as one error entry.
    ''' </summary>
    Public Sub Execute(paramvalues As IArray, trackcancel As ITrackCancel, envMgr As IGPEnvironmentManager, message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' check Spatial Analyst extension
            Dim ErrorMessage As String
            ' The helper fills ErrorMessage. A non-empty value stops the tool before any parameter
            ' is read.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(ErrorMessage)
            If ErrorMessage <> "" Then
                message.AddError(2, ErrorMessage)
                Exit Sub
            End If


            Dim pGMessages As IGPMessages
            ' Validates without updating values. The per-parameter messages are then read by
            ' index, from 0 to 6, below.
            pGMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim reIni As Boolean = False

            ' An error at the highest severity marks the set for revalidation even if no input is
            ' replaced below.
            If pGMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                reIni = True

            End If

            ' Repeats the manager lookup from ParameterInfo so the configuration node and project
            ' name are set for the layer lookups that follow.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            Dim sOutParam As String

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pLayer As ApLayer

            ''Subwatershed
            If pGMessages.GetMessage(0).IsError = True Then

                ' When the subwatershed parameter fails validation, the layer the configuration
                ' holds under the Subwatershed tag is packed back into that same parameter.
                Dim nSHP2 As IGPParameter = paramvalues.Element(0)
                ' The unpacked value is discarded; the parameter object is kept only as the target
                ' for PackGPValue.
                m_gpUtilities.UnpackGPValue(nSHP2)

                Dim pValue As IGPValue

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sOutParam, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pValue = ApConfigGP.GPValueFromApLayer(sOutParam, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pValue, nSHP2)
                ' Any replacement forces a second validation, so later checks see the substituted
                ' value.
                reIni = True
            End If


            '1

            If pGMessages.GetMessage(1).IsError = True Then

                ' Raster slots 1 to 6 get the same replacement, each using the tag it was given in
                ' ParameterInfo.
                Dim nSHP2 As IGPParameter = paramvalues.Element(1)
                m_gpUtilities.UnpackGPValue(nSHP2)

                Dim pValue As IGPValue

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DCIAGrid", sOutParam, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pValue = ApConfigGP.GPValueFromApLayer(sOutParam, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pValue, nSHP2)
                reIni = True
            End If


            '2

            If pGMessages.GetMessage(2).IsError = True Then

                Dim nSHP2 As IGPParameter = paramvalues.Element(2)
                m_gpUtilities.UnpackGPValue(nSHP2)

                Dim pValue As IGPValue

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PctImpGrid", sOutParam, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pValue = ApConfigGP.GPValueFromApLayer(sOutParam, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pValue, nSHP2)
                reIni = True
            End If


            '3


            If pGMessages.GetMessage(3).IsError = True Then

                Dim nSHP2 As IGPParameter = paramvalues.Element(3)
                m_gpUtilities.UnpackGPValue(nSHP2)

                Dim pValue As IGPValue

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "KSatGrid", sOutParam, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pValue = ApConfigGP.GPValueFromApLayer(sOutParam, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pValue, nSHP2)
                reIni = True
            End If




            '4


            If pGMessages.GetMessage(4).IsError = True Then

                Dim nSHP2 As IGPParameter = paramvalues.Element(4)
                m_gpUtilities.UnpackGPValue(nSHP2)

                Dim pValue As IGPValue

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SStGrid", sOutParam, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pValue = ApConfigGP.GPValueFromApLayer(sOutParam, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pValue, nSHP2)
                reIni = True
            End If


            '5

            If pGMessages.GetMessage(5).IsError = True Then

                Dim nSHP2 As IGPParameter = paramvalues.Element(5)
                m_gpUtilities.UnpackGPValue(nSHP2)

                Dim pValue As IGPValue

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SSuGrid", sOutParam, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pValue = ApConfigGP.GPValueFromApLayer(sOutParam, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pValue, nSHP2)
                reIni = True
            End If

            '6
            If pGMessages.GetMessage(6).IsError = True Then

                Dim nSHP2 As IGPParameter = paramvalues.Element(6)
                m_gpUtilities.UnpackGPValue(nSHP2)

                Dim pValue As IGPValue

                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PorosityGrid", sOutParam, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing)
                pValue = ApConfigGP.GPValueFromApLayer(sOutParam, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pValue, nSHP2)
                reIni = True
            End If

            If reIni Then

                ' Fresh messages from revalidation mean the index 0 check below reflects any
                ' substituted values.
                pGMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            End If
            ' From here on, reIni serves as a stop flag instead.
            reIni = False

            ''0
            If pGMessages.GetMessage(0).IsError Then
                ' Only an error on index 0 stops the run here. Failing optional rasters let it
                ' continue, and their values are still recorded below.
                message.AddError(2, "in_drainagearea_features not defined properly.")
                reIni = True
            End If


            If reIni Then

                Exit Sub
            End If

            ' Values are unpacked in parameter order. Each one is later stored in pValues under
            ' the tag of the ApLayer made for it.
            Dim DrainageFCGPParameter As IGPParameter = paramvalues.Element(0)
            Dim DrainageValue As IGPValue = m_gpUtilities.UnpackGPValue(DrainageFCGPParameter)

            '1
            Dim DCIAGridGPParameter As IGPParameter = paramvalues.Element(1)
            Dim DCIAGridValue As IGPValue = m_gpUtilities.UnpackGPValue(DCIAGridGPParameter)

            '2
            Dim PctImpGridGPParameter As IGPParameter = paramvalues.Element(2)
            Dim PctImpGridValue As IGPValue = m_gpUtilities.UnpackGPValue(PctImpGridGPParameter)

            '3
            Dim KSatGridGPParameter As IGPParameter = paramvalues.Element(3)
            Dim KSatGridValue As IGPValue = m_gpUtilities.UnpackGPValue(KSatGridGPParameter)

            '4
            Dim SStGridGPParameter As IGPParameter = paramvalues.Element(4)
            Dim SStGridValue As IGPValue = m_gpUtilities.UnpackGPValue(SStGridGPParameter)

            '5
            Dim SSuGridGPParameter As IGPParameter = paramvalues.Element(5)
            Dim SSuGridValue As IGPValue = m_gpUtilities.UnpackGPValue(SSuGridGPParameter)

            '6
            Dim PorosityGridGPParameter As IGPParameter = paramvalues.Element(6)
            Dim PorosityGridValue As IGPValue = m_gpUtilities.UnpackGPValue(PorosityGridGPParameter)

            'out_featureclass	derived feature class	esriGPParameterDirectionOutput	esriGPParameterTypeDerived	Output FeatureClass	

            Dim pValues As Collections.Hashtable = New Collections.Hashtable

            Dim playerss As ApLayers = New ApLayers
            Dim pap As ApLayer
            Dim playername As String
            Dim pfield As ApField

            Dim sERr As String

            'for ApLayers
            '0
            pap = playerss.Create("Subwatershed", True)
            ' The subwatershed layer lists HYDROID plus the six attribute fields. HYDROID is
            ' created with the flag value 2 and the others with MustExist, and each field is keyed
            ' by its own tag.
            With pap.Fields
                pfield = .Create("HYDROID", CType(2, ApField.ApFieldMustExist))
                .Add(pfield, pfield.TagName)

                pfield = .Create("PCTIMP", ApField.ApFieldMustExist.MustExist)
                .Add(pfield, pfield.TagName)

                pfield = .Create("DCIA", ApField.ApFieldMustExist.MustExist)
                .Add(pfield, pfield.TagName)

                pfield = .Create("KSAT", ApField.ApFieldMustExist.MustExist)
                .Add(pfield, pfield.TagName)

                pfield = .Create("SOILSTORAGE", ApField.ApFieldMustExist.MustExist)
                .Add(pfield, pfield.TagName)

                pfield = .Create("SOILSUCTION", ApField.ApFieldMustExist.MustExist)
                .Add(pfield, pfield.TagName)

                pfield = .Create("POROSITY", ApField.ApFieldMustExist.MustExist)
                .Add(pfield, pfield.TagName)
            End With
            ' The same tag is the key for the layer in playerss and for its value in pValues,
            ' which is how each layer is matched to its GP value.
            playerName = pap.TagName
            playerss.Add(pap, pap.TagName)
            pValues.Add(playerName, DrainageValue)

            '1
            pap = playerss.Create("DCIAGrid", True)
            ' Raster layers are registered with no field list.
            playerName = pap.TagName
            playerss.Add(pap, pap.TagName)
            pValues.Add(playerName, DCIAGridValue)

            '2
            pap = playerss.Create("PctImpGrid", True)
            playerName = pap.TagName
            playerss.Add(pap, pap.TagName)
            pValues.Add(playerName, PctImpGridValue)

            '3
            pap = playerss.Create("KSatGrid", True)

            playerName = pap.TagName
            playerss.Add(pap, pap.TagName)
            pValues.Add(playerName, KSatGridValue)

            '4
            pap = playerss.Create("SStGrid", True)
            playerName = pap.TagName
            playerss.Add(pap, pap.TagName)
            pValues.Add(playerName, SStGridValue)

            '5
            pap = playerss.Create("SSuGrid", True)
            playerName = pap.TagName
            playerss.Add(pap, pap.TagName)
            pValues.Add(playerName, SSuGridValue)

            '6
            pap = playerss.Create("PorosityGrid", True)
            playerName = pap.TagName
            playerss.Add(pap, pap.TagName)
            pValues.Add(playerName, PorosityGridValue)

            Dim pApLayers As ApLayers
            ' Resolves each tagged layer from its GP value and the configuration. The helper sets
            ' sERr, and a non-empty value ends the run with that text as the error.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, playerss, pValues, sERr, _
                            Nothing, "", False)


            If sERr <> "" Then
                message.AddError(2, sERr)
                Exit Sub
            End If


            Dim bAddOutputsToMap As Boolean
            ' The current setting is saved so the Finally block can put it back even if the
            ' operation throws.
            bAddOutputsToMap = m_geoProcessor.AddOutputsToMap
            m_geoProcessor.AddOutputsToMap = False

            Try
                ' Passes the resolved layers, the cancel tracker and the message set, with 0 as
                ' the second argument; sERr receives any error text the operation reports.
                ApHydro.ArcHydroOp.GreenAmptParameters(pApLayers, 0, trackcancel, message, sERr)
            Finally
                m_geoProcessor.AddOutputsToMap = bAddOutputsToMap
            End Try
            ' Checked after the Finally block, so the map-output setting is already restored when
            ' the error is added.
            If sERr <> "" Then
                message.AddError(2, sERr)
            End If

        Catch ex As Exception
            ' Adds the full exception text, stack included, whereas Validate reports only the
            ' exception's Message.
            message.AddError(2, ex.ToString())
        End Try
    End Sub

    Public ReadOnly Property DialogCLSID1() As UID
        Get
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    Public ReadOnly Property FullName1() As IName
        Get
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
    End Function

    Public ReadOnly Property HelpContext1() As Integer
        Get
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As IArray
        Get
        End Get
    End Property

    ''' <summary>
    ''' Receives the message set that InternalValidate produced inside Validate. Exceptions are
    ''' logged rather than passed on, so Validate still returns its messages.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try


            If Messages.IsError Then

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Called from Validate when values are to be updated. It saves the live values as
    ''' m_parameters. When the subwatershed input has a value, it gives the derived output at index
    ''' 7 the input's table and a field list, then sets output properties from the environment.
    ''' Exceptions are logged and swallowed, which leaves the parameters as they stood when the
    ''' failure happened.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

        Try
            ' From this line on, m_parameters refers to the framework's value array itself, and
            ' Validate's InternalValidate call treats it as the definitions.
            m_parameters = paramvalues

            Dim tempInputFCParameter As IGPParameter = paramvalues.Element(0)
            Dim tempInputFCValue As IGPValue = m_gpUtilities.UnpackGPValue(tempInputFCParameter)

            Dim pApLayers As New ApLayers

            Dim pApLayer As ApLayer
            Dim pField As ApField
            ' This field list matches the one in Execute except that it leaves out HYDROID. It is
            ' the list handed to UpdateGPParameterWithFields for the output.
            pApLayer = pApLayers.Create("Subwatershed", True)


            With pApLayer.Fields

                pField = .Create("PCTIMP", ApField.ApFieldMustExist.MustExist)
                .Add(pField, pField.TagName)

                pField = .Create("DCIA", ApField.ApFieldMustExist.MustExist)
                .Add(pField, pField.TagName)


                pField = .Create("KSAT", ApField.ApFieldMustExist.MustExist)
                .Add(pField, pField.TagName)

                pField = .Create("SOILSTORAGE", ApField.ApFieldMustExist.MustExist)
                .Add(pField, pField.TagName)

                pField = .Create("SOILSUCTION", ApField.ApFieldMustExist.MustExist)
                .Add(pField, pField.TagName)
                pField = .Create("POROSITY", ApField.ApFieldMustExist.MustExist)
                .Add(pField, pField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)


            ' While the input is empty this block is skipped, so the output keeps its earlier
            ' schema until a subwatershed layer is chosen.
            If (Not tempInputFCValue.IsEmpty) Then
                ' Index 7 is the derived output, the last parameter added in ParameterInfo.
                Dim tempOutputFCParameter As IGPParameter = paramvalues.Element(7)

                Dim sERr As String = ""

                pApLayer = pApLayers.GetApLayerByTagName("Subwatershed")
                ' Merges the field list above with the layer the configuration holds under the
                ' Subwatershed tag, writing the result into the output parameter.
                ApConfigGP.UpdateGPParameterWithFields(tempOutputFCParameter, pApLayer, _
                        ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, sERr, _
                                  True, CType(100, ApLayer.ApLayerType), esriGeometryType.esriGeometryPoint, _
                                  CType(0, ApLayer.ApHas), CType(0, ApLayer.ApHas), Nothing))


                ' The output takes its table from the input first. Both values are then unpacked
                ' again, so UpdateOutputProperties works on the updated output before it is packed
                ' back into parameter 7.
                Call ApConfigGP.UpdateOutputDETableWithInput(tempInputFCParameter, tempOutputFCParameter)
                Dim tempInputFCValue1 As IGPValue = m_gpUtilities.UnpackGPValue(tempInputFCParameter)
                Dim tempOutputFCValue As IGPValue = m_gpUtilities.UnpackGPValue(tempOutputFCParameter)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, tempInputFCValue1, tempOutputFCValue)
                m_gpUtilities.PackGPValue(tempOutputFCValue, tempOutputFCParameter)

            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, _
                    ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages _

    End Function

#End Region
End Class
