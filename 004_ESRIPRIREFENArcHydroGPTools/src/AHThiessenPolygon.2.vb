' Exposes a geoprocessing tool that builds Thiessen polygons from a point feature class with the
' system tool CreateThiessenPolygons_analysis. It then writes each source point's HYDROID value
' into a FEATUREID field on the polygon made from that point. ParameterInfo defines three
' parameters: input points, output polygon class, and an output-field option. Their defaults come
' from layers found through an ApProgWorkMgr, taken from the current map or loaded from
' ArcHydroTools.xml. Validate and Execute both swap in the configured point layer when the first
' parameter fails validation, then validate again. m_gpUtilities is created only in ParameterInfo,
' and Validate reads ParameterInfo on first use to fill m_parameters, which Execute later reuses.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9

<ComClass("08f9ee62-5b9b-42d3-858e-cbcf03fd8ffd", "21025f42-f455-4207-af05-0d6bedc2ee3b", "64f30cf4-e887-48cf-a2e5-aa3f0e4093db")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHThiessenPolygon")> _
Public Class AHThiessenPolygon
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "class members"
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "CreateThiessenPolygons_archydro.xml" 'Metadata file name
    ''' <summary>
    ''' Held as Long but narrowed with CInt by HelpContext, so it must stay within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60050004
    ''' <summary>
    ''' Created once per instance; Execute reads its OverwriteOutput and AddOutputsToMap settings
    ''' and runs the system tool through it.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo and shared by Validate and Execute for validation, packing
    ''' and unpacking values, dataset access and edit sessions.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
    ''' <summary>
    ''' Replaced each time ParameterInfo or Execute runs, either by the manager found in the map or
    ''' by a new one loaded from the XML file.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Set only when a manager is found in the map; when a new manager is built from XML it keeps
    ''' whatever value it had, Nothing at first.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Passed to GetProgMgrInMap before it has been assigned; it gets a value only from LoadXml
    ''' when a new manager is built.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Full path of the configuration file, application path followed by the file name.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Parameter definitions cached by Validate on its first call and passed to InternalValidate by
    ''' both Validate and Execute.
    ''' </summary>
    Private m_parameters As IArray
#End Region

#Region "Constructor"
    Public Sub New()

        m_geoProcessor = New GeoProcessor

    End Sub
#End Region

#Region "IGPFunction Implementations"

    ''' <summary>
    ''' Must stay equal to the string FullName passes to the function factory.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "CreateThiessenPolygons"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Thiessen Polygons"
        End Get
    End Property

    ''' <summary>
    ''' Builds a new array on every read, so defaults reflect the layers configured at that moment.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get

            Try

                Dim sInputDataset As String
                Dim inPoint As ApFramework9.ApLayer
                Dim paramDomain As IGPDomain
                Dim GPParamEdit1 As IGPParameterEdit
                Dim GPParamEdit2 As IGPParameterEdit
                Dim [paramArray] As IArray

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' A manager already attached to the map is reused so the tool targets the same
                ' project as the toolbar; otherwise a fresh one is loaded from the XML file.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    'do this to make sure the toolbar and the tool are in synch on what proj we work on
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' Order of additions fixes the indexes Validate and Execute use: 0 input points, 1
                ' output polygons, 2 output fields.
                [paramArray] = New ESRI.ArcGIS.esriSystem.Array

                'Parameter0 -- in_point_features
                inPoint = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", sInputDataset, True)
                ' The point layer found by configuration becomes the default value of the required
                ' input parameter.
                GPParamEdit1 = ApConfigGPNoAHD.GetGPParameterFromApLayer("", inPoint, "in_point_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(GPParamEdit1)

                'Parameter1 -- out_thiessen_poly_features
                Dim outThiessenPolyFeatureClass As ApFramework9.ApLayer
                outThiessenPolyFeatureClass = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ThiessenPoly", sInputDataset, True)
                ' The output parameter is built from the ThiessenPoly layer and sInputDataset.
                GPParamEdit2 = ApConfigGPNoAHD.GetGPParameterFromApLayer(sInputDataset, outThiessenPolyFeatureClass, "out_thiessen_poly_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(GPParamEdit2)

                'Parameter2 -- output_fields
                'use ONLY FIDs to avoid renumbering issues that we use to have for imported Thiessen proygons
                Dim outputFields() As String = {"ONLY_FID", "ALL"}
                ' Limits the parameter to exactly the two listed values.
                paramDomain = ApConfigGPNoAHD.ReturnStringDomain(outputFields)

                Dim pGPStringOF As IGPString
                pGPStringOF = New GPString
                ' ONLY_FID is the default, so the output carries only the FID link unless ALL is
                ' chosen.
                pGPStringOF.Value = "ONLY_FID"

                ' The variable is reused for a new parameter object; the input parameter already
                ' added stays in the array.
                GPParamEdit1 = New GPParameter
                With GPParamEdit1
                    .Name = "output_fields"
                    .DisplayName = "Output Fields"
                    .DataType = New GPStringTypeClass
                    .Value = pGPStringOF
                    .Direction = ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeOptional
                    .Domain = paramDomain
                End With
                [paramArray].Add(GPParamEdit1)

                Return [paramArray]
            Catch ex As Exception
                ' Any failure while building parameters yields Nothing rather than a partial
                ' array.
                Return Nothing
            Finally
                ' Runs after both the normal and the Nothing return, forcing a collection and
                ' waiting for finalizers before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Validates, replaces a failing input value with the configured point layer, revalidates, and
    ''' on success updates the output's properties from the input.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        Try
            Dim pGPInPoint As IGPValue
            Dim pGPMessages As IGPMessages
            Dim updatedInputPoint As Boolean
            Dim gpParamInputPoint As IGPParameter
            Dim inPoint As ApFramework9.ApLayer
            Dim inPointPoint As IGPValue
            Dim msg As String

            ' The first call fills the cache, which also creates m_gpUtilities through
            ' ParameterInfo.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo

            ' InternalValidate returns one message per parameter, in parameter order, so message 0
            ' belongs to the input points.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'check the point
            Dim message0 As IGPMessage
            message0 = pGPMessages.GetMessage(0)
            If message0.IsError() Then
                ' Overwrites the user's input value with the point layer from configuration,
                ' packed back into the same parameter.
                gpParamInputPoint = paramvalues.Element(0)
                inPointPoint = m_gpUtilities.UnpackGPValue(gpParamInputPoint)
                inPoint = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", msg, True)
                pGPInPoint = ApConfigGPNoAHD.GPValueFromApLayer(msg, inPoint, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPInPoint, gpParamInputPoint)
                updatedInputPoint = True
            End If

            ' Check to see if any of the parameters are in error before calling the tool
            If updatedInputPoint Then
                ' Revalidates so the returned messages describe the replaced value, not the
                ' rejected one.
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            'UpdateProperties
            If pGPMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Reached only when the worst message is below error severity, so output
                ' properties are never derived from an invalid input.
                Dim pGPParam1 As IGPParameter = paramvalues.Element(0)
                Dim pGPInput1 As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam1)

                ' An empty input leaves the output parameter untouched.
                If Not pGPInput1.IsEmpty() Then
                    Dim pGPParam2 As IGPParameter = paramvalues.Element(1)
                    Dim pGPInput2 As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam2)
                    ' Output properties are derived from the input value and the environment, then
                    ' packed back into parameter 1.
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pGPInput1, pGPInput2)
                    m_gpUtilities.PackGPValue(pGPInput2, pGPParam2)
                End If

            End If
            ' Returns the latest messages, from the second validation when the input was replaced.
            Return pGPMessages
        Catch ex As Exception
            ' On any failure Validate returns the exception as an error message.
            Dim errMessages As IGPMessages = New GPMessages
            ' On any exception the exception's text is returned as a single error message with
            ' code 2.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Validates, resolves configured layers, runs the system tool, then links each output polygon
    ''' to its source point and copies HYDROID into FEATUREID.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements _
        ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Dim inPoint As ApFramework9.ApLayer
        Dim pGPInPoint As IGPValue
        Dim shpLoc As String
        Dim pGPOutThiessenPolyFeatureClass As IGPValue
        Dim inPointLayer As IFeatureLayer
        Dim inPointfc As IFeatureClass
        Dim outThiessenPolyfc As IFeatureClass
        Dim inPointOID As String
        Dim pGPMessages As IGPMessages
        Dim updatedInputPoint As Boolean
        Dim pParam0 As IGPParameter
        Dim pGPFeatureOverlapType As IGPValue
        Dim paramlayerCollection As Hashtable 'of pGPInput
        Dim outThiessenPolygon As ApFramework9.ApLayer
        Dim apInPoints As ApFramework9.ApLayers
        Dim apThiessenPolygon As ApFramework9.ApLayers
        Dim inPointPoint As IGPValue

        Dim outThiessenPointPoly As IFeature
        Dim inPointPolyFeature As IFeature

        Dim inPointPolyFeatureCursor As IFeatureCursor = Nothing
        Dim outThiessenHydroID As Long

        Dim fields As ApFramework9.ApFields
        Dim outThiessenHId As Long
        Dim relClass As IRelationshipClass
        Dim relEnum As ISet
        Dim sSRef As ISpatialReference
        Dim MsgAboutElementaryLayer As String
        Dim msgError As String

        Dim pApField As ApFramework9.ApField
        Dim pApFieldOH As ApFramework9.ApField
        Dim inFeaturesId As String
        Dim bEditSessionOpen As Boolean = False

        Try

            ' Validates without updating values; an error on any parameter sets the flag, so
            ' revalidation happens even when only parameter 1 failed.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                updatedInputPoint = True
            End If

            'check the input layer
            Dim message0 As IGPMessage
            message0 = pGPMessages.GetMessage(0)
            ' Same replacement as in Validate: a failing input is replaced by the configured point
            ' layer.
            If message0.IsError() Then

                pParam0 = paramvalues.Element(0)
                inPointPoint = m_gpUtilities.UnpackGPValue(pParam0)
                inPoint = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", MsgAboutElementaryLayer, True)
                pGPInPoint = ApConfigGPNoAHD.GPValueFromApLayer(MsgAboutElementaryLayer, inPoint, ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPInPoint, pParam0)

                updatedInputPoint = True

            End If

            ' Check to see if any of the parameters are in error before calling the tool
            If updatedInputPoint Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused below to mean that the run must stop.
            updatedInputPoint = False

            message0 = pGPMessages.GetMessage(0)
            If message0.IsError() Then
                ' Both parameter checks run before stopping, so one run can report errors for
                ' input and output together.
                message.AddError(2, "in_point_features not defined properly.")
                updatedInputPoint = True
            End If

            Dim message1 As IGPMessage
            message1 = pGPMessages.GetMessage(1)
            If message1.IsError() Then
                message.AddError(2, "out_thiessen_poly_features not defined properly.")
                updatedInputPoint = True
            End If

            ' Check again
            If updatedInputPoint Then Exit Sub

            'if all layers are fine execute the tool

            'feature data
            pParam0 = paramvalues.Element(0)
            ' Values are read only after both parameters passed validation.
            inPointPoint = m_gpUtilities.UnpackGPValue(pParam0)

            Dim pParam1 As IGPParameter
            pParam1 = paramvalues.Element(1)
            pGPOutThiessenPolyFeatureClass = m_gpUtilities.UnpackGPValue(pParam1)

            Dim pParam2 As IGPParameter
            pParam2 = paramvalues.Element(2)
            ' Holds ONLY_FID or ALL and is passed as text to the system tool.
            pGPFeatureOverlapType = m_gpUtilities.UnpackGPValue(pParam2)

            ' Resolves the manager again because Execute may run on an instance whose
            ' ParameterInfo was not read.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                'do this to make sure the toolbar and the tool are in synch on what proj we work on
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ' Keys are layer tag names and values are the GP values the user supplied, used to
            ' bind descriptors to real data.
            paramlayerCollection = New Hashtable

            'Point layer
            apInPoints = New ApLayers
            ' The point descriptor requires a string HYDROID field, whose value later becomes each
            ' polygon's FEATUREID.
            inPoint = apInPoints.Create("Point", True)

            Dim apField As ApFramework9.ApField
            Dim apFields As ApFramework9.ApFields
            apFields = inPoint.Fields
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.ApFieldMustExistYes, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(apField, apField.TagName)
            apInPoints.Add(inPoint, inPoint.TagName)

            ' Binds the Point tag to the input value.
            paramlayerCollection.Add(inPoint.TagName, inPointPoint)

            'Thiessen Poly layer
            outThiessenPolygon = apInPoints.Create("ThiessenPoly", False, ApFramework9.ApLayerType.ApPGdbFC, ApFramework9.ApLayerCreation.ApCreateFromDefault)
            ' The output descriptor is created from defaults, and its FEATUREID field uses the
            ' copy option instead of must-exist.
            apFields = outThiessenPolygon.Fields
            apField = apFields.Create("FEATUREID", ApFramework9.ApFieldMustExist.ApFieldMustExistCopy, esriFieldType.esriFieldTypeString, , , , , , 1)
            apFields.Add(apField, apField.TagName)
            apInPoints.Add(outThiessenPolygon, outThiessenPolygon.TagName)

            ' Binds the ThiessenPoly tag to the output value.
            paramlayerCollection.Add(outThiessenPolygon.TagName, pGPOutThiessenPolyFeatureClass)

            Dim pDEGeoDS As IDEGeoDataset
            ' An input that does not implement IDEGeoDataset throws here and is reported by the
            ' Catch below.
            pDEGeoDS = inPointPoint
            sSRef = pDEGeoDS.SpatialReference()

            ' Resolves both descriptors against the supplied values and spatial reference; a
            ' non-empty msgError stops the run with that message.
            apThiessenPolygon = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apInPoints, paramlayerCollection, msgError, sSRef)
            If msgError <> "" Then  'data error
                message.AddError(2, msgError)
                Exit Sub
            End If

            inPoint = apThiessenPolygon.GetApLayerByTagName("Point")
            inPointLayer = inPoint.pLayer
            inPointfc = inPointLayer.FeatureClass

            outThiessenPolygon = apThiessenPolygon.GetApLayerByTagName("ThiessenPoly")

            'Export Features to create the Thiessen polygon layer
            inPointOID = ApConfigGPNoAHD.GetApLayerFullPath(inPoint, shpLoc)
            ' inPointOID holds the full path of the point layer and inFeaturesId that of the
            ' output layer; these paths are the tool's arguments.
            inFeaturesId = ApConfigGPNoAHD.GetApLayerFullPath(outThiessenPolygon, shpLoc)

            'make sure to overwrite output if environment overwrite option is set
            Dim bOverwrite As Boolean = m_geoProcessor.OverwriteOutput
            ' An existing output is deleted first only when the overwrite setting is on.
            If (bOverwrite = True) Then
                If (m_gpUtilities.Exists(pGPOutThiessenPolyFeatureClass)) Then
                    m_gpUtilities.Delete(pGPOutThiessenPolyFeatureClass)
                End If
            End If

            Dim paramvararray As IVariantArray
            paramvararray = New VarArray
            ' Argument order for the system tool is input features, output feature class, output
            ' fields.
            paramvararray.Add(inPointOID)
            paramvararray.Add(inFeaturesId)
            paramvararray.Add(pGPFeatureOverlapType.GetAsText())

            Dim bAddOutputsToMap As Boolean
            ' The previous setting is saved and restored in Finally, so the geoprocessor's setting
            ' is unchanged even if the tool throws.
            bAddOutputsToMap = m_geoProcessor.AddOutputsToMap
            m_geoProcessor.AddOutputsToMap = True 'weird that I have to do this
            Try
                m_geoProcessor.Execute("CreateThiessenPolygons_analysis", paramvararray, trackcancel)
            Finally
                m_geoProcessor.AddOutputsToMap = bAddOutputsToMap
            End Try

            'join feature classes with feature classes
            outThiessenPolyfc = CType(m_gpUtilities.OpenDatasetFromLocation(outThiessenPolygon.TargetLocation & "\" & outThiessenPolygon.Name), IFeatureClass)

            ' Links each output polygon to its source point one-to-one through Input_FID and the
            ' point OID field; for example, a polygon with Input_FID 7 relates to the point whose
            ' OID is 7.
            relClass = GDBHelper.JoinObjectClassesInMemory(outThiessenPolyfc, inPointfc, esriRelCardinality.esriRelCardinalityOneToOne, "Input_FID", inPointfc.OIDFieldName, msgError)

            fields = outThiessenPolygon.Fields
            pApField = fields.GetApFieldByTagName("FEATUREID")
            ' Adds the FEATUREID field to the output layer.
            ApConfigGPNoAHD.AddFieldGP(outThiessenPolygon, pApField.TagName, msgError)
            fields = inPoint.Fields
            pApFieldOH = fields.GetApFieldByTagName("HYDROID")

            ' Stops with an error if the point class lacks HYDROID, before any edit session opens.
            outThiessenHydroID = inPointfc.FindField(pApFieldOH.Name)
            If (outThiessenHydroID = -1) Then
                message.AddError(2, pApFieldOH.Name & " field missing in layer " & inPoint.Name)
                Exit Sub
            End If

            outThiessenHydroID = inPointfc.FindField(pApFieldOH.Name)
            ' Index of FEATUREID in the output class, the target of each copy.
            outThiessenHId = outThiessenPolyfc.FindField(pApField.Name)

            message.AddMessage("Assigning FeatureIDs...")
            ' The flag lets Finally close the session if an exception occurs while editing.
            m_gpUtilities.SetupEditSession(outThiessenPolyfc)
            bEditSessionOpen = True

            ' A non-recycling cursor gives each row its own feature object, which is needed
            ' because every row is stored individually.
            inPointPolyFeatureCursor = outThiessenPolyfc.Search(Nothing, False)
            inPointPolyFeature = inPointPolyFeatureCursor.NextFeature()
            While Not inPointPolyFeature Is Nothing
                ' Takes the first point related to this polygon and copies its HYDROID into the
                ' polygon's FEATUREID, so polygon 7 receives the HYDROID of point 7.
                relEnum = relClass.GetObjectsRelatedToObject(inPointPolyFeature)
                relEnum.Reset()
                outThiessenPointPoly = relEnum.Next()
                ' The Long field indexes are narrowed with CInt for the Value indexer.
                inPointPolyFeature.Value(CInt(outThiessenHId)) = outThiessenPointPoly.Value(CInt(outThiessenHydroID))
                inPointPolyFeature.Store()
                inPointPolyFeature = inPointPolyFeatureCursor.NextFeature()
            End While

            ' The flag is cleared before cleanup so the Finally block does not close the session a
            ' second time.
            bEditSessionOpen = False
            m_gpUtilities.CleanupEditSession(False)

            ' The output parameter text is set to the output layer's full path.
            pParam1.Value.SetAsText(inFeaturesId)
        Catch ex As Exception
            ' Any exception is reported as an error with its full text, including the stack trace.
            message.AddError(2, ex.ToString())
        Finally
            If inPointPolyFeatureCursor IsNot Nothing Then
                ' Releases the cursor's COM object right away instead of waiting for garbage
                ' collection.
                Marshal.ReleaseComObject(inPointPolyFeatureCursor)
                inPointPolyFeatureCursor = Nothing
            End If
            ' Closes an edit session that was left open because of an exception.
            If bEditSessionOpen Then
                m_gpUtilities.CleanupEditSession(False)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Looks up this tool's name through the function factory, using the same string as Name.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get

            Dim gpFunctionFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            gpFunctionFactory = New AHGPFunctionFactory
            Return DirectCast(gpFunctionFactory.GetFunctionName("CreateThiessenPolygons"), IName)
        End Get
    End Property

    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements _
      ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' Narrows the Long help ID to Integer.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements _
        ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself as licensed every time, without any check.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Nothing means no custom dialog class is supplied for the tool.
            Return Nothing
        End Get
    End Property

#End Region

End Class
