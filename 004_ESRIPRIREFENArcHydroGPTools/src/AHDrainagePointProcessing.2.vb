' Exposes a drainage point operation as a COM geoprocessing function. The host reads ParameterInfo
' to get four parameters, then calls Validate and Execute with filled values. The parameters are,
' in order, a flow accumulation raster, a catchment raster, catchment features and output drainage
' points. Defaults come from an ApProgWorkMgr taken from the current map, or else loaded from
' ArcHydroTools.xml under the application path. That manager, the config node name and the project
' name live in fields shared by all three members. Validate and Execute both replace any of the
' first three inputs that fail internal validation with the configured layer's value and validate
' again; Execute then resolves every tag to a layer, runs ArcHydroOp.DrainagePointProcessing and
' may add the result to the map.
Imports System
Imports System.Collections
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ApFramework9
Imports ApUtils
Imports ApUniqueIDMgr
Imports ESRI.ArcGIS.Geometry

''' <summary>
''' The class GUID, interface and event IDs and the ProgId make up the COM identity under which the
''' host creates this tool, so changing any of them makes it a different COM class.
''' </summary>
<Guid("5e4ff5c7-ef43-46e4-9452-50f6d21e17a0"), _
ClassInterface(ClassInterfaceType.None), _
ComClass("5e4ff5c7-ef43-46e4-9452-50f6d21e17a0", _
"fbbcd54a-6e0a-4efb-a0de-3b6bb6585439", "be0dae87-4e39-4fca-b949-c525b6478093"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHDrainagePointProcessing")> _
Public Class AHDrainagePointProcessing
    Implements IGPFunction

    ''' <summary>
    ''' Set in ParameterInfo and set again in Execute; Validate reads it without setting it, so it
    ''' depends on ParameterInfo having run on this instance.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
#Region "class variable"
    ''' <summary>
    ''' Passed to GetProgMgrInMap before anything assigns it, so the first lookup uses Nothing; it
    ''' is filled from LoadXml only when no manager is found in the map.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Assigned only when a manager is found in the map; after a fallback to the XML file it keeps
    ''' its earlier value, or Nothing on first use.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Cached by Validate from ParameterInfo; Execute passes it to InternalValidate without filling
    ''' it, so Validate must have run on this instance before Execute.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute call it directly and would fail with a
    ''' null reference if ParameterInfo had never run.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities
    Private m_geoProcessor As GeoProcessor = New GeoProcessor
    ''' <summary>
    ''' Full path of the configuration file, built only when the manager has to be loaded from disk.
    ''' </summary>
    Private m_ahdName As String
#End Region

#Region "IGPFunction member variables"
    ''' <summary>
    ''' Returned as-is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "DrainagePointProcessing_archydro.xml"
    ''' <summary>
    ''' Held as Long but narrowed with CInt in HelpContext; 60030019 fits well inside the Integer
    ''' range, so the conversion cannot overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60030019
#End Region

#Region "GP function name and description"
    ''' <summary>
    ''' Must match the name FullName asks the function factory for, or the factory lookup will not
    ''' resolve to this tool.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "DrainagePointProcessing"
        End Get
    End Property


    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Drainage Point Processing"
        End Get
    End Property


    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim Factory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Uses the same name string as the Name property.
            Return Factory.GetFunctionName("DrainagePointProcessing")
        End Get
    End Property


    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

#End Region

#Region "Help members"
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property


    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property


    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed unconditionally; no license check is made here.
        Return True
    End Function


    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


#End Region


    ''' <summary>
    ''' No custom dialog class is supplied.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the four parameters in a fixed order: 0 flow accumulation raster, 1 catchment raster,
    ''' 2 catchment features, 3 output drainage points. Validate and Execute address parameters by
    ''' these indices, so reordering here would break both of them.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Passed to each GetApLayer call and then, for the output parameter only, to
            ' GetGPParameterFromApLayer; the three inputs pass an empty string there instead.
            Dim idxOutFeat As String

            Try
                ' Create the gp utilities object and required variables.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                Dim apLayer As ApLayer
                Dim outGPParameter As IGPParameterEdit
                Dim inGPParameter As IGPParameterEdit
                Dim paraArray As IArray
                ' Prefer the work manager already held by the map; only when none exists is a
                ' fresh manager loaded from the XML file, and in that case the project name is not
                ' refreshed.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is the map element's name, and every later GetApLayer call
                    ' uses it to look up configured layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' Create new parameters
                paraArray = New ESRI.ArcGIS.esriSystem.Array

                ' Each parameter's default comes from the configured layer with this tag; the same
                ' tags are used again in Validate and Execute.
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", idxOutFeat, True)
                inGPParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_flowacc_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paraArray.Add(inGPParameter)

                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", idxOutFeat, True)
                inGPParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_catchment_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paraArray.Add(inGPParameter)

                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", idxOutFeat, True)
                inGPParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_catchment_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paraArray.Add(inGPParameter)

                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainagePoint", idxOutFeat, True)
                ' The only parameter marked as output; its default name comes from idxOutFeat.
                outGPParameter = ApConfigGPNoAHD.GetGPParameterFromApLayer(idxOutFeat, apLayer, "out_drainagepoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paraArray.Add(outGPParameter)

                Return paraArray

            Catch ex As Exception
                ' Any failure while building parameters is passed on to the caller.
                Throw
            Finally
                ' Runs after every build, successful or not, forcing a collection and waiting for
                ' finalizers so that objects dropped while building, including COM wrappers, are
                ' finalized before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Validates the user's values, repairs invalid inputs from the configuration and, when no
    ''' errors remain, fills the output's fields and properties from the configured DrainagePoint
    ''' layer.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            ' ParameterInfo is built once per instance; its call also creates m_gpUtilities and
            ' the work manager used below.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' The message list has one entry per parameter in ParameterInfo order, so message i
            ' reports on parameter i.
            Dim outMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim codeblockFailure As Boolean
            Dim apLayer As ApLayer
            Dim gpMsg As IGPMessage
            Dim gpValue As IGPValue
            Dim catName As String

            ' When the flow accumulation input is invalid, its value is replaced by the configured
            ' FlowAccGrid layer's value; catName is passed to GetApLayer and then to
            ' GPValueFromApLayer.
            gpMsg = outMessages.GetMessage(0)
            If gpMsg.IsError Then
                Dim inParameter As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
                Dim gpVal As IGPValue = m_gpUtilities.UnpackGPValue(CObj(inParameter))
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", catName, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(catName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, CObj(inParameter))
                codeblockFailure = True
            End If

            ' Same repair for the catchment raster, using the CatchmentGrid tag.
            gpMsg = outMessages.GetMessage(1)
            If gpMsg.IsError Then
                Dim inParameter As IGPParameter = CType(paramvalues.Element(1), IGPParameter)
                Dim gpVal As IGPValue = m_gpUtilities.UnpackGPValue(CObj(inParameter))
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", catName, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(catName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, CObj(inParameter))
                codeblockFailure = True
            End If
            ' Same repair for the catchment features, using the Catchment tag; the output
            ' parameter at index 3 is never repaired.
            gpMsg = outMessages.GetMessage(2)
            If gpMsg.IsError Then
                Dim inParameter As IGPParameter = CType(paramvalues.Element(2), IGPParameter)
                Dim gpVal As IGPValue = m_gpUtilities.UnpackGPValue(CObj(inParameter))
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", catName, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(catName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, CObj(inParameter))
                codeblockFailure = True
            End If
            ' Validation runs a second time only if a value was replaced, so the returned messages
            ' describe the repaired values.
            If codeblockFailure Then
                outMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Set the output properties to match the input.
            If outMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Describes the output layer with HYDROID and DRAINID string fields that must
                ' exist; only its tag name is read below to fetch the configured layer.
                Dim dFields As ApFields
                Dim dField As ApField
                Dim apLayers As New ApLayers
                Dim outDrainageLayer As ApLayer
                outDrainageLayer = apLayers.Create("DrainagePoint", False, ApLayerType.ApShapefileType, ApLayerCreation.ApExistingLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.ApHasNone, ApHas.ApHasNone, "", True)
                dFields = outDrainageLayer.Fields
                dField = dFields.Create("HYDROID", ApFieldMustExist.ApMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
                dFields.Add(dField, dField.TagName)
                dField = dFields.Create("DRAINID", ApFieldMustExist.ApMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1) : dFields.Add(dField, dField.TagName)
                apLayers.Add(outDrainageLayer, outDrainageLayer.TagName)

                Dim inValue As IGPValue
                Dim inParameter As IGPParameter
                Dim outGPValue As IGPValue
                Dim outParameter As IGPParameter
                Dim apLayerName As ApLayer

                inParameter = paramvalues.Element(0)
                inValue = m_gpUtilities.UnpackGPValue(inParameter)
                ' Output fields and properties are updated only when the flow accumulation input
                ' has a value; an empty input leaves the output parameter untouched.
                If Not inValue.IsEmpty Then
                    outParameter = paramvalues.Element(3)

                    apLayerName = apLayers.GetApLayerByTagName("DrainagePoint")
                    ' Looks up the configured layer under the tag of the description just built,
                    ' which is always DrainagePoint.
                    apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLayerName.TagName, "", True)
                    ApConfigGPNoAHD.UpdateGPParameterWithFields(outParameter, apLayer)
                    outGPValue = m_gpUtilities.UnpackGPValue(outParameter)
                    ' Properties are copied only when the user has already given an output value;
                    ' an empty output is left empty.
                    If Not outGPValue.IsEmpty Then
                        ' Output properties are derived from the flow accumulation input value and
                        ' the environment settings, and the result is packed back into the output
                        ' parameter.
                        ApConfigGPNoAHD.UpdateOutputProperties(envMgr, inValue, outGPValue)
                        m_gpUtilities.PackGPValue(outGPValue, CObj(outParameter))
                    End If
                End If
            End If

            Return outMessages
        Catch ex As Exception
            ' Any exception is returned as an error in the message list.
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' Any exception becomes a single error message with code 2 in a new message list
            ' instead of the validation results.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try

    End Function

    ''' <summary>
    ''' Repairs and revalidates inputs as Validate does, stops if either raster is still invalid,
    ''' then builds layer descriptions, runs the drainage point operation and optionally adds the
    ''' output to the map.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim outMessages As IGPMessages
        Try
            ' Internally validate all of the parameters.
            outMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim codeblockFailure As Boolean
            ' Any error in the first validation, including one on the catchment features or
            ' output, forces a second validation below even if none of the three input repairs
            ' happen.
            If outMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                codeblockFailure = True
            End If
            Dim gpMsg As IGPMessage
            Dim apLayer As ApLayer
            Dim gpValue As IGPValue
            Dim inParameter As IGPParameter
            Dim gpVal As IGPValue
            Dim catName As String
            ' Same repair steps as in Validate, replacing invalid inputs with the configured
            ' layers' values.
            gpMsg = outMessages.GetMessage(0)
            If gpMsg.IsError Then
                inParameter = CType(paramvalues.Element(0), IGPParameter)
                gpVal = m_gpUtilities.UnpackGPValue(CObj(inParameter))
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowAccGrid", catName, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(catName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, CObj(inParameter))
                codeblockFailure = True
            End If

            gpMsg = outMessages.GetMessage(1)
            If gpMsg.IsError Then
                inParameter = CType(paramvalues.Element(1), IGPParameter)
                gpVal = m_gpUtilities.UnpackGPValue(CObj(inParameter))
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", catName, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(catName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, CObj(inParameter))
                codeblockFailure = True
            End If

            gpMsg = outMessages.GetMessage(2)
            If gpMsg.IsError Then
                inParameter = CType(paramvalues.Element(2), IGPParameter)
                gpVal = m_gpUtilities.UnpackGPValue(CObj(inParameter))
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", catName, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(catName, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, CObj(inParameter))
                codeblockFailure = True
            End If

            If codeblockFailure Then
                outMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' After the second validation, only the two raster inputs are checked; errors on the
            ' catchment features or output do not stop execution here.
            codeblockFailure = False
            gpMsg = outMessages.GetMessage(0)
            If gpMsg.IsError Then
                message.AddError(2, "in_flowacc_raster not defined properly.")
                codeblockFailure = True
            End If

            gpMsg = outMessages.GetMessage(1)
            If gpMsg.IsError Then
                message.AddError(2, "in_catchment_raster not defined properly.")
                codeblockFailure = True
            End If

            ' Both raster errors are reported before returning, so the user sees every failing
            ' raster at once.
            If codeblockFailure Then
                Exit Sub
            End If

            ' Open input Raster dataset using the full path from GP value:
            Dim infValue As IGPValue
            Dim inSinkValue As IGPValue
            Dim inCatchment As IGPValue
            Dim outValue As IGPValue
            inParameter = CType(paramvalues.Element(0), IGPParameter)
            infValue = m_gpUtilities.UnpackGPValue(inParameter)

            ' Open input Raster dataset using the full path from GP value:
            inParameter = CType(paramvalues.Element(1), IGPParameter)
            inSinkValue = m_gpUtilities.UnpackGPValue(inParameter)

            ' Open input feature dataset using the full path from GP value:
            inParameter = CType(paramvalues.Element(2), IGPParameter)
            inCatchment = m_gpUtilities.UnpackGPValue(inParameter)

            ' Open output point dataset using the full path from GP value:
            Dim outParameter As IGPParameter = paramvalues.Element(3)
            outValue = m_gpUtilities.UnpackGPValue(outParameter)

            Dim spRef As ISpatialReference
            ' The spatial reference is taken from the catchment features and passed to the layer
            ' resolution below; if the value cannot be cast to IDEGeoDataset, the outer Catch
            ' reports the exception.
            spRef = CType(inCatchment, IDEGeoDataset).SpatialReference

            Dim msg As String
            Dim outCm As ApLayers
            ' The work manager is resolved again with the same map-first, XML-fallback logic as
            ' ParameterInfo.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr

                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ' Maps each layer tag to its GP value for GetApLayersByGPValueCollection;
            ' Hashtable.Add throws on a duplicate key, so each tag may be added only once.
            Dim gpValue2Layer As Hashtable
            gpValue2Layer = New Hashtable
            outCm = New ApLayers

            Dim inApLayer As ApLayer
            ' Describes the flow accumulation input as an existing layer under the FlowAccGrid
            ' tag.
            inApLayer = outCm.Create("FlowAccGrid", True, ApLayerType.ApShapefileType, ApLayerCreation.ApExistingLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.ApHasNone, ApHas.ApHasNone, "", True)
            outCm.Add(inApLayer, inApLayer.TagName)
            gpValue2Layer.Add(inApLayer.TagName, infValue)

            ' The catchment raster is described the same way under the CatchmentGrid tag.
            inApLayer = outCm.Create("CatchmentGrid", True, ApLayerType.ApShapefileType, ApLayerCreation.ApExistingLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.ApHasNone, ApHas.ApHasNone, "", True)
            outCm.Add(inApLayer, inApLayer.TagName)
            gpValue2Layer.Add(inApLayer.TagName, inSinkValue)

            Dim flds As ApFields
            Dim fld As ApField
            inApLayer = outCm.Create("Catchment", True, ApLayerType.ApShapefileType, ApLayerCreation.ApExistingLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.ApHasNone, ApHas.ApHasNone, "", True)
            flds = inApLayer.Fields
            ' On the catchment input HYDROID is marked as should-exist, unlike the must-exist
            ' fields on the output layer.
            fld = flds.Create("HYDROID", ApFieldMustExist.ApShouldExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            flds.Add(fld, fld.TagName)
            outCm.Add(inApLayer, inApLayer.TagName)
            gpValue2Layer.Add(inApLayer.TagName, inCatchment)

            Dim outAPLayer As ApLayer
            ' The output is described as a new point feature layer that must carry both HYDROID
            ' and DRAINID.
            outAPLayer = outCm.Create("DrainagePoint", False, ApLayerType.ApShapefileType, ApLayerCreation.ApNewFeatureLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.ApHasNone, ApHas.ApHasNone, "", True)
            flds = outAPLayer.Fields
            fld = flds.Create("HYDROID", ApFieldMustExist.ApMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            flds.Add(fld, fld.TagName)
            fld = flds.Create("DRAINID", ApFieldMustExist.ApMustExist, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            flds.Add(fld, fld.TagName)
            outCm.Add(outAPLayer, outAPLayer.TagName)
            gpValue2Layer.Add(outAPLayer.TagName, outValue)

            ' Convert the GP values to handle layer names.
            Dim classNames As ApLayers
            ' Resolves every description against its GP value, the project and the spatial
            ' reference; a non-empty msg signals failure, and the run is stopped.
            classNames = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, outCm, gpValue2Layer, msg, spRef)

            If msg <> "" Then
                message.AddError(2, msg) : Exit Sub
            End If

            ' Load required layers:
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.DrainagePointProcessing(classNames, m_apProgMgr.iProgDebug, trackcancel, message, msg)

            ' The operation reports failure through msg, which is turned into an error with code 2
            ' and ends the run.
            If msg <> "" Then message.AddError(2, msg) : Exit Sub

            ' The output is added to the map only when the geoprocessing environment allows it.
            If m_gpUtilities.CanAddToMap Then
                Dim outLayer As ApLayer
                outLayer = classNames.GetApLayerByTagName("DrainagePoint")
                Dim pathMsg As String
                ' The full path of the resolved output layer is used to create a new feature layer
                ' value; pathMsg is not checked.
                Dim filePath As String = ApConfigGPNoAHD.GetApLayerFullPath(outLayer, pathMsg)
                Dim newInValue As IGPValue
                newInValue = m_gpUtilities.CreateParameterValue(filePath, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                ' Pack the value object into the output parameter and add it to the map.
                m_gpUtilities.PackGPValue(newInValue, CObj(outParameter))
                ' The layer is added under the output ApLayer's name.
                m_gpUtilities.AddToMap(newInValue, outLayer.Name, False, Nothing)
                ' Update the output parameter value with the full path of the saved output dataset.
                outParameter.Value.SetAsText(filePath)
            End If
        Catch exc As Exception
            ' Any exception is reported with its full text, including the stack trace, as an error
            ' with code 2 and is not thrown again.
            message.AddError(2, exc.ToString)
        Finally

        End Try
    End Sub

End Class
