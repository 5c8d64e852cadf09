' Implements an Arc Hydro geoprocessing tool that builds an adjoint catchment feature class from a
' drainage line feature class and a catchment feature class. ParameterInfo defines three
' parameters in a fixed order: drainage line input, catchment input and adjoint catchment output,
' with defaults taken from the Arc Hydro configuration. Validate and Execute both fill either
' input from that configuration when internal validation marks it as an error, then validate
' again. Execute maps the parameter values onto temporary ApLayers, resolves them through
' ApConfigGPNoAHD, runs clsAggregatedWatershed.AdjointCatchmentWk, and then runs
' AssignHydroID_archydro on the result. Execute relies on m_gpUtilities and m_parameters, which
' are only assigned when ParameterInfo or Validate has already run on the same instance.
Imports System
Imports System.IO
Imports System.Collections

Imports System.Runtime.InteropServices
Imports System.Xml

Imports Microsoft.Win32

Imports ESRI
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun


Imports ApHydro
Imports ApHydro.Common
Imports ApHydroGeneral
Imports ApFramework9
Imports ArcHydroTools9
Imports ApUniqueIDMgr


''' <summary>
''' The ComClass arguments are, in order, the class, interface and event GUIDs; the first matches
''' the Guid attribute, so COM registration sees one identity for the class.
''' </summary>
<Guid("66f154f2-5b95-4ff6-8fe0-c17555fedaa3")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHAdjointCatchment")> _
<ClassInterface(ClassInterfaceType.None)> _
<ComClass("66f154f2-5b95-4ff6-8fe0-c17555fedaa3", "bd9e03fe-5655-4845-a3f6-4fba1041edd0", "a36de374-03ac-468d-a2b3-9899fe482ae2")> _
Public Class AHAdjointCatchment
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "AdjointCatchment_archydro.xml"

    '<summary>This is the help section identifier from the help system.</summary>
    Private m_helpContextID As Long = 60030001

    ''' <summary>
    ''' Starts as Nothing, so the first GetProgMgrInMap call receives Nothing; it is replaced by the
    ''' node name LoadXml returns when no manager is found in the map, and is then passed to every
    ''' GetApLayer call.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Configuration file path, built only on the fallback branch as the application path followed
    ''' by "ArcHydroTools.xml".
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map; on the fallback branch it keeps
    ''' whatever value it held before.
    ''' </summary>
    Private m_ahProjName As String

    ''' <summary>
    ''' Created in ParameterInfo; Validate and Execute call it without checking for Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_apProgMgr As ApProgWorkMgr

    ''' <summary>
    ''' Parameter definitions cached on the first Validate call and reused by Execute as the
    ''' reference list for InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Created once per tool instance and used by Execute to run AssignHydroID_archydro on the
    ''' output.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor

    Public Sub New()
        Me.m_geoProcessor = New GeoProcessor

    End Sub

    ''' <summary>
    ''' FullName asks the factory for a function with this same string, so the two must stay equal.
    ''' </summary>
    ReadOnly Property Name As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "AdjointCatchment"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Adjoint Catchment Processing"
        End Get
    End Property

    ''' <summary>
    ''' A new array is built on every read. Validate and Execute address the parameters by index (0
    ''' drainage line, 1 catchment, 2 output), so the Add order below must not change.
    ''' </summary>
    ReadOnly Property ParameterInfo As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try

                Dim ApLayer As ApLayer

                Dim drainageLineParam As IGPParameterEdit
                Dim catchmentParam As IGPParameterEdit
                Dim adjointCmtParam As IGPParameterEdit
                Dim strDrainageFrom As String

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' The manager found in the current map is preferred. Otherwise a new one loads
                ' ArcHydroTools.xml from the application path, and the node name it returns
                ' becomes the key for the later layer lookups.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'Pararmeters: drainageline, catchment, adjointcachment
                Dim paramValues As IArray = New ArrayClass


                'drainageline 
                ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strDrainageFrom, True)
                ' The inputs pass an empty string as the first argument. The output passes
                ' whatever strDrainageFrom holds after the AdjointCatchment lookup.
                drainageLineParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", ApLayer, "in_drainageline_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramValues.Add(drainageLineParam)

         

                'Catchments
                ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", strDrainageFrom, True)
                catchmentParam = ApConfigGPNoAHD.GetGPParameterFromApLayer("", ApLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramValues.Add(catchmentParam)

                'Adjoint Catchments
                ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "AdjointCatchment", strDrainageFrom, True)
                adjointCmtParam = ApConfigGPNoAHD.GetGPParameterFromApLayer(strDrainageFrom, ApLayer, "out_adjoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramValues.Add(adjointCmtParam)

                ' Any exception while building the parameters makes the property return Nothing
                ' instead of a partial array. The Finally block forces a collection on both paths.
                ParameterInfo = paramValues
            Catch ex As Exception
                ParameterInfo = Nothing
            Finally
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the validation messages, possibly after filling the two inputs from configuration.
    ''' Returns Nothing if an exception occurs.
    ''' </summary>
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            'Gets a reference to the input parameters
            If m_parameters Is Nothing Then
                ' Only the first call reads ParameterInfo, so later configuration changes do not
                ' alter the cached definitions.
                m_parameters = Me.ParameterInfo
            End If

            Dim updateAcmParams As Boolean
            'Internally validates the tools
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim gpMessage As IGPMessage
            'Gets reference to the error in the error messages
            gpMessage = gpMessages.GetMessage(0)
            ' InternalValidate returns one message per parameter in parameter order, so message 0
            ' belongs to the drainage line and message 1 to the catchment.
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            Dim apLayer As ApLayer
            Dim gpOutValue As IGPValue
            Dim strLayerFrom As String

            'Check for an error on the Drainageline parameter
            'if there is an error, auto populate the parameter
            If gpMessage.IsError Then
                ' When the drainage line parameter is in error, whatever it holds is overwritten
                ' with the value built from the configured DrainageLine layer.
                gpParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                'gets the drainageline parameter from the Arc Hydro Tools XML settings
                'if the drainageline parameter exists the input drainage editor is automatically populated
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strLayerFrom, True)
                ' The value is built as an input-direction value from the layer and its source
                ' string, then packed back into parameter 0.
                gpOutValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerFrom, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpOutValue, gpParam)
                updateAcmParams = True
            End If

            'Check for an error on the Catchment parameter
            'if there is an error , automatically populate the parameter
            gpMessage = gpMessages.GetMessage(1)
            ' Same auto-fill for the catchment parameter, using the configured Catchment layer and
            ' parameter index 1.
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                'Gets the Catchment Feature
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", strLayerFrom, True)
                gpOutValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerFrom, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpOutValue, gpParam)
                updateAcmParams = True
            End If

            'if either a value was set to the drainageline or catchment parameter
            're-validate the tool
            If updateAcmParams Then
                ' Validating again makes the returned messages describe the packed defaults rather
                ' than the original errors.
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If


            'once the drainageline parameter has a value
            'update the output properties of the adjoint catchment parameter
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Output properties are only updated when no message reaches error severity. They
                ' are derived from parameter 0 (the drainage line), despite the local name.
                Dim pInCatchmentSrcParam As IGPParameter = paramvalues.Element(0)
                Dim pInCatchmentSrcValue As IGPValue = m_gpUtilities.UnpackGPValue(pInCatchmentSrcParam)
                If Not pInCatchmentSrcValue.IsEmpty Then
                    Dim pAlterInMergeValueParam As IGPParameter = paramvalues.Element(2)
                    Dim pAlterMergeValue As IGPValue = m_gpUtilities.UnpackGPValue(pAlterInMergeValueParam)
                    ' UpdateOutputProperties receives the environment, the input value and the
                    ' output value. The output value is then packed back into parameter 2 so the
                    ' change is kept.
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pInCatchmentSrcValue, pAlterMergeValue)
                    m_gpUtilities.PackGPValue(pAlterMergeValue, pAlterInMergeValueParam)
                End If
            End If


            Return gpMessages
        Catch ex As Exception
            Validate = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reports problems through message rather than throwing; every failure path ends with AddError
    ''' at code 2 and an early exit.
    ''' </summary>
    Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Try
            'Internally validates the tools
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bparamError As Boolean
            ' Any error, including one on the output parameter only, triggers the second
            ' validation below.
            If gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bparamError = True
            End If

            Dim gpMessage As IGPMessage
            'Gets reference to the error in the error messages
            gpMessage = gpMessages.GetMessage(0)
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            Dim gpOutValue As IGPValue
            Dim apLayer As ApLayer
            Dim strLayerFrom As String

            'Check for an error on the Drainageline parameter
            'if there is an error, auto populate the parameter
            If gpMessage.IsError Then
                ' Same configuration auto-fill as in Validate. Here it runs with updateValues
                ' False, so a tool run from a script can still fall back to the configured layers.
                gpParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                'gets the drainageline parameter from the Arc Hydro Tools XML settings
                'if the drainageline parameter exists the input drainage editor is automatically populated
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageLine", strLayerFrom, True)
                gpOutValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerFrom, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpOutValue, gpParam)
                bparamError = True
            End If

            'Check for an error on the Catchment parameter
            'if there is an error , automatically populate the parameter
            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                'Gets the Catchment Feature
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", strLayerFrom, True)
                gpOutValue = ApConfigGPNoAHD.GPValueFromApLayer(strLayerFrom, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpOutValue, gpParam)
                bparamError = True
            End If

            If bparamError Then
                'the validation process was repeated to update all the ACM parameters
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' After the second validation, only errors on parameters 0 and 1 stop the run; an
            ' error on the output parameter alone does not. For example, a drainage line that was
            ' empty, then filled from configuration and now valid, passes through.
            bparamError = False
            gpMessage = gpMessages.GetMessage(0)
            If gpMessage.IsError Then
                message.AddError(2, "in_drainageline_features not defined properly.")
                bparamError = True
            End If

            gpMessage = gpMessages.GetMessage(1)
            If gpMessage.IsError Then
                message.AddError(2, "in_catchment_features not defined properly.")
                bparamError = True
            End If

            If bparamError Then
                Exit Sub
            End If

            ' DecodeFeatureLayer resolves each input value to its feature class.
            gpParam = paramvalues.Element(0)
            Dim gpInDrainageSrcValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            Dim inDrainageSrcFc As IFeatureClass
            m_gpUtilities.DecodeFeatureLayer(gpInDrainageSrcValue, inDrainageSrcFc, Nothing)

            gpParam = paramvalues.Element(1)
            Dim gpInCatchmentSrcValue As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
            Dim inCatchmentSrcFc As IFeatureClass
            m_gpUtilities.DecodeFeatureLayer(gpInCatchmentSrcValue, inCatchmentSrcFc, Nothing)

            Dim outFeatureParam As IGPParameter
            outFeatureParam = paramvalues.Element(2)
            Dim gpOutFeatureValue As IGPValue = m_gpUtilities.UnpackGPValue(outFeatureParam)

            ' The catchment input is cast to IDEGeoDataset for its spatial reference, which
            ' becomes the target reference for resolving the layers. A value that does not support
            ' the interface throws, and the Catch block reports it.
            Dim pInGeoDs As IDEGeoDataset = gpInCatchmentSrcValue
            Dim pTargetSpatialRef As ISpatialReference = pInGeoDs.SpatialReference


            Dim apLayers As ApLayers
            Dim pFeatNaList As Hashtable
            Dim outPutValue As IGPValue
            Dim aggrWs As clsAggregatedWatershed

            Dim strAggrWshedLayer As String
            Dim strOutputErr As String

            ' The program manager is looked up again with the same fallback as ParameterInfo, so
            ' the map state at run time, not at validation time, decides the configuration source.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' pFeatNaList maps each layer TagName to the parameter value that supplies it, and
            ' apLayers holds the matching layer definitions. The two must be filled with the same
            ' tags.
            pFeatNaList = New Hashtable
            apLayers = New ApLayers

            Dim drainLayer As ApLayer
            ' The drainage line template declares six string fields. Each field is registered
            ' under its TagName so later lookups find it by tag.
            drainLayer = apLayers.Create("DrainageLine", True, ApLayerType.TempLayer)
            Dim ApFields As ApFields = drainLayer.Fields
            Dim apInDrainageSrcField As ApField
            apInDrainageSrcField = ApFields.Create("FROMNODE", ApFieldMustExist.MustNew, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apInDrainageSrcField = ApFields.Create("TONODE", ApFieldMustExist.MustNew, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apInDrainageSrcField = ApFields.Create("GRIDID", ApFieldMustExist.MustNew, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apInDrainageSrcField = ApFields.Create("HYDROID", ApFieldMustExist.MustNew, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apInDrainageSrcField = ApFields.Create("NEXTDOWNID", ApFieldMustExist.MustNew, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apInDrainageSrcField = ApFields.Create("DRAINID", ApFieldMustExist.MustOriginal, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apLayers.Add(drainLayer, drainLayer.TagName)
            pFeatNaList.Add(drainLayer.TagName, gpInDrainageSrcValue)

            Dim catchmentLayer As ApLayer
            ' The catchment template declares three string fields and is paired with the catchment
            ' parameter value.
            catchmentLayer = apLayers.Create("Catchment", True, ApLayerType.TempLayer)
            ApFields = catchmentLayer.Fields
            apInDrainageSrcField = ApFields.Create("GRIDID", ApFieldMustExist.MustNew, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apInDrainageSrcField = ApFields.Create("HYDROID", ApFieldMustExist.MustNew, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apInDrainageSrcField = ApFields.Create("NEXTDOWNID", ApFieldMustExist.MustOriginal, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)

            apLayers.Add(catchmentLayer, catchmentLayer.TagName)
            pFeatNaList.Add(catchmentLayer.TagName, gpInCatchmentSrcValue)

            'Adjoint Catchment
            Dim outChayerlayer As ApLayer
            ' Unlike the two inputs, the output layer is created with False and the OutFeatClass
            ' creation option, and is paired with the output parameter value.
            outChayerlayer = apLayers.Create("AdjointCatchment", False, ApLayerType.TempLayer, ApLayerCreation.OutFeatClass)
            ApFields = outChayerlayer.Fields
            apInDrainageSrcField = ApFields.Create("GRIDID", ApFieldMustExist.MustOriginal, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apInDrainageSrcField = ApFields.Create("HYDROID", ApFieldMustExist.MustOriginal, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apInDrainageSrcField = ApFields.Create("DRAINID", ApFieldMustExist.MustOriginal, esriFieldType.esriFieldTypeString)
            ApFields.Add(apInDrainageSrcField, apInDrainageSrcField.TagName)
            apLayers.Add(outChayerlayer, outChayerlayer.TagName)
            pFeatNaList.Add(outChayerlayer.TagName, gpOutFeatureValue)

            ' strAggrWshedLayer receives an error text; any non-empty value aborts the run with
            ' that text. The same variable is reused to collect errors from AdjointCatchmentWk.
            Dim apAccggrWsLayers As ApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
            m_ahProjName, apLayers, pFeatNaList, strAggrWshedLayer, pTargetSpatialRef)
            If strAggrWshedLayer <> "" Then
                message.AddError(2, strAggrWshedLayer)
                Exit Sub
            End If

            message.AddMessage("Generating adjoint catchments...")
            aggrWs = New clsAggregatedWatershed

            ' The work routine receives the resolved layers, this function's name string and the
            ' cancel tracker, so a user cancel reaches the computation.
            aggrWs.AdjointCatchmentWk(m_apProgMgr, apAccggrWsLayers, Me.FullName.NameString, trackcancel, False, strAggrWshedLayer)
            If strAggrWshedLayer <> "" Then
                message.AddError(2, strAggrWshedLayer)
                Exit Sub
            End If

            ' The output layer is taken from the resolved collection, not from the local
            ' templates, so its path reflects what GetApLayersByGPValueCollection resolved.
            Dim aggrWs_Layer As ApLayer = apAccggrWsLayers.GetApLayerByTagName("AdjointCatchment")
            Dim ApLayerOutFeatureFullPath As String = ApConfigGPNoAHD.GetApLayerFullPath(aggrWs_Layer, strOutputErr)

            'AssignHydroID on the adjoint catchment layer
            Dim gpParams As IVariantArray = New VarArrayClass
            ' The AssignHydroID_archydro call gets two arguments: the output path and an empty
            ' string.
            gpParams.Add(ApLayerOutFeatureFullPath)
            gpParams.Add("")
            'Run the tool through the geoprocessor
            Me.m_geoProcessor.Execute("AssignHydroID_archydro", gpParams, trackcancel)

            ' Only when the application can add to the map is the output parameter repacked as a
            ' feature layer value and the layer added under its configured name.
            If m_gpUtilities.CanAddToMap Then

                outPutValue = m_gpUtilities.CreateParameterValue(ApLayerOutFeatureFullPath, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outPutValue, outFeatureParam)

                m_gpUtilities.AddToMap(outPutValue, aggrWs_Layer.Name, False)
                outFeatureParam.Value.SetAsText(ApLayerOutFeatureFullPath)
            End If


        Catch ex As Exception
            ' Any exception ends the run with its full text as an error message. It is not
            ' rethrown, so the caller only sees the failure through message.
            message.AddError(2, ex.ToString)
        Finally

        End Try
    End Sub


    ''' <summary>
    ''' A new factory is created on every read, and the name is looked up by the same string that
    ''' Name returns.
    ''' </summary>
    ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFactory As IGPFunctionFactory = New AHGPFunctionFactory
            FullName = pFactory.GetFunctionName("AdjointCatchment")
        End Get

    End Property

    ''' <summary>
    ''' Returning Nothing leaves parameter display to the default renderer.
    ''' </summary>
    Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    ''' <summary>
    ''' Combined with HelpContext to locate the tool's topic.
    ''' </summary>
    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Returns True unconditionally, so the tool is never disabled for licensing.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        IsLicensed = True
    End Function


    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing makes the geoprocessing framework use its standard tool dialog.
    ''' </summary>
    ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

End Class
