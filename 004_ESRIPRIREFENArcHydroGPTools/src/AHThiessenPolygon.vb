' Runs the standard CreateThiessenPolygons_analysis tool on a configured point layer, then copies
' each point's HydroID into a FEATUREID field on the matching output polygon. ParameterInfo builds
' three parameters from layer templates in ArcHydroTools.xml and records the array positions that
' UpdateParameters later reads, so it must run before UpdateParameters. Validate fetches
' ParameterInfo once into m_parameters and then runs the framework's internal validation between
' UpdateParameters and UpdateMessages. Execute validates again and resolves the configuration and
' project name again. It maps the GP values onto tagged ApLayers, runs the analysis tool, joins
' the polygons to the points in memory, and writes the IDs inside an edit session.
Imports System.Collections
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework

Public Class AHThiessenPolygon
    Implements IGPFunction2

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "CreateThiessenPolygons_archydro.xml"

    ''' <summary>
    ''' Held as a Long but narrowed with CInt in HelpContext; the value fits in the Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60050004
    ''' <summary>
    ''' Created lazily in ParameterInfo and then shared by Validate, Execute and UpdateParameters,
    ''' which use it without creating it themselves.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions passed to InternalValidate; first filled from ParameterInfo, then
    ''' replaced by the live values array each time UpdateParameters runs.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Runs the analysis tool in Execute; its OverwriteOutput setting decides whether an existing
    ''' output dataset is deleted first.
    ''' </summary>
    Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    ' ap specific variables
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name from GetMapElementName; it is only refreshed when a program manager is
    ''' already present in the map, otherwise it keeps its earlier value.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Either found in the current map or newly created from the XML file; ParameterInfo and
    ''' Execute both redo this lookup before resolving layers.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap and overwritten by LoadXml when a new manager has to be created.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions of the point and polygon parameters in the values array, set while ParameterInfo
    ''' builds it (0 and 1).
    ''' </summary>
    Private m_pointIndex As Integer
    Private m_thiessenIndex As Integer

    ''' <summary>
    ''' COM identifiers for the class registration.
    ''' </summary>
    Public Const ClassId As String = "08f9ee62-5b9b-42d3-858e-cbcf03fd8ffd"
    Public Const InterfaceId As String = "21025f42-f455-4207-af05-0d6bedc2ee3b"
    Public Const EventsId As String = "64f30cf4-e887-48cf-a2e5-aa3f0e4093db"

#Region "IGPFunction2 Members"
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "CreateThiessenPolygons"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Create Thiessen Polygons"
        End Get
    End Property

    ''' <summary>
    ''' Builds the tool's parameter list, resolving the point and Thiessen layers from the
    ''' configuration so the defaults match the current project.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            Try

                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' Reuses the manager already loaded in the map; when none exists, the
                ' configuration is loaded from the application folder instead.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pInputParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                Dim pOutputParam As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()

                ' first parameter - in_point_features
                Dim pLayer As ApLayer
                Dim label As String
                ' Resolves the "Point" template layer with point geometry; the same call with
                ' "ThiessenPoly" and polygon geometry follows for the output.
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", label, True, ApLayer.ApLayerType.ApTemplateLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasAny, ApLayer.ApHas.ApHasAny, Nothing)
                pInputParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_point_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(pInputParam)
                ' UpdateParameters reads the input back through this index.
                m_pointIndex = 0

                ' second parameter - out_thiessen_poly_features 
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ThiessenPoly", label, True, ApLayer.ApLayerType.ApTemplateLayer, esriGeometryType.esriGeometryPolygon, ApLayer.ApHas.ApHasAny, ApLayer.ApHas.ApHasAny, Nothing)
                ' The output parameter receives the label variable from the preceding GetApLayer
                ' call, whereas the input parameter receives an empty label.
                pOutputParam = ApConfigGP.GetGPParameterFromApLayer(label, pLayer, "out_thiessen_poly_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(pOutputParam)
                m_thiessenIndex = 1

                ' Third parameter - output_fields
                Dim pOptionsDomain As IGPDomain = ApConfigGP.ReturnStringDomain(New String() {"ONLY_FID", "ALL"})
                Dim pOptionsValueObject As IGPString = New GPStringClass
                pOptionsValueObject.Value = "ONLY_FID"
                pInputParam = New GPParameterClass()
                pInputParam.Name = "output_fields"
                pInputParam.DisplayName = "Output Fields"
                pInputParam.DataType = New GPStringTypeClass()
                pInputParam.Value = pOptionsValueObject
                pInputParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pInputParam.ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                pInputParam.Domain = pOptionsDomain
                [paramArray].Add(pInputParam)

                ' On an exception the Get ends without a Return, so the property yields Nothing
                ' after logging.
                Return [paramArray]
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

            Finally
                ' Runs a full collection and waits for finalizers on every read, whether building
                ' succeeded or failed.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try

            ' Only the first call fetches ParameterInfo; after UpdateParameters runs, m_parameters
            ' holds the values array instead.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            ' Framework validation runs against the current definitions and may update values when
            ' updateValues is set.
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages)

            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Any failure is reported as a fresh message set holding a single error with code 2
            ' and the exception text.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Dim label As String
        Dim valMessages As IGPMessages
        Dim featureCursor As IFeatureCursor = Nothing
        Dim enumRelatedObjects As ISet
        Dim pInputParam As IGPParameter
        Dim pOutputParam As IGPParameter

        Dim pPinLayerApField, pThiessenLayer, pFieldLayer As ApLayer
        Dim pFeatLayer As IFeatureLayer

        Dim gpThiessenLayer As IGPValue
        Dim gpPinLayer As IGPValue
        Dim gpSearchRadius As IGPValue
        Dim pThiessenFC As IFeatureClass
        Dim pPinFC As IFeatureClass

        Dim res As String
        Dim sr As ISpatialReference = Nothing
        Dim pAprojectLayers As ApLayers
        Dim pVarArray As IVariantArray

        Dim relClass As IRelationshipClass
        Dim pThiessenFeat As IFeature
        Dim pRelThiessenFeat As IFeature

        Dim fIDFld As Long
        Dim HID As Long
        Dim HydroIDPinFld As ApField
        Dim FIDThiesFld As ApField

        Dim GPValueCollection As New Hashtable
        Dim pApLayers As ApLayers
        Dim pApField As ApField

        Dim hasError As Boolean

        Try

            ' First validation only checks the values, with no updates, to decide whether the
            ' input parameter needs repairing.
            valMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            If valMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                hasError = True
            End If

            ' the m_apProgMgr has to be gotten before everything else since the name of the hydro project depends on it.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' first problem is that the user can edit the map from the geoprocessing dialog
            ' and this changes the properties of the first parameter (in_point_features).
            ' Since the user can delete the layer we assume that if the layer is missing the Paramvalues can be empty
            ' or can not exist. In this event we can not continue and an informative message must be provided.

            If valMessages.GetMessage(0).IsError Then
                pInputParam = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(pInputParam)

                pFieldLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", label, True, ApLayer.ApLayerType.ApTemplateLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasAny, ApLayer.ApHas.ApHasAny, Nothing)

                gpPinLayer = ApConfigGP.GPValueFromApLayer(label, pFieldLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpPinLayer, pInputParam)

                hasError = True
            End If

            If hasError Then
                valMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reset so that only the result of the final validation can stop
            ' execution.
            hasError = False
            If valMessages.GetMessage(0).IsError Then
                message.AddError(2, "in_point_features not defined properly.")
                hasError = True
            End If

            ' Message 1 belongs to out_thiessen_poly_features.
            If valMessages.GetMessage(1).IsError Then
                message.AddError(2, "out_thiessen_poly_features not defined properly.")
                hasError = True
            End If

            If hasError = True Then
                Exit Sub
            End If

            pInputParam = paramvalues.Element(0)
            gpPinLayer = m_gpUtilities.UnpackGPValue(pInputParam)

            pOutputParam = paramvalues.Element(1)
            gpThiessenLayer = m_gpUtilities.UnpackGPValue(pOutputParam)

            ' The third value is the output_fields choice (ONLY_FID or ALL), held in
            ' gpSearchRadius.
            pInputParam = paramvalues.Element(2)
            gpSearchRadius = m_gpUtilities.UnpackGPValue(pInputParam)

            'get the projection information from the DE
            sr = CType(gpPinLayer, IDEGeoDataset).SpatialReference

            'Fill up the Ap layer collection which will be used to add the layers to a map.

            GPValueCollection = New Hashtable
            pApLayers = New ApLayers

            'this is the pin layer. Pin layers are normally ApLayerType.ApTemplateLayer
            pPinLayerApField = pApLayers.Create("Point", True)
            With pPinLayerApField.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.ApMustExist)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pPinLayerApField, pPinLayerApField.TagName)
            GPValueCollection.Add(pPinLayerApField.TagName, gpPinLayer)

            'this is the Thiessen polygon layer and it could be a create layer. Create layers are normally ApLayerType.ApShapefile.
            pThiessenLayer = pApLayers.Create("ThiessenPoly", False, ApLayer.ApLayerType.ApShapefile, ApLayer.ApLayerCreation.ApCreateIfMissing)
            With pThiessenLayer.Fields
                pApField = .Create("FEATUREID", ApField.ApFieldMustExist.ApCreateIfMissing)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pThiessenLayer, pThiessenLayer.TagName)

            GPValueCollection.Add(pThiessenLayer.TagName, gpThiessenLayer)

            ' A non-empty res string signals failure and holds the message shown to the user.
            pAprojectLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, GPValueCollection, res, sr, "", False)
            If Not res = "" Then
                message.AddError(2, res)
                Exit Sub
            End If

            pPinLayerApField = pAprojectLayers.GetApLayerByTagName("Point")
            pFeatLayer = pPinLayerApField.pLayer
            pPinFC = pFeatLayer.FeatureClass

            pThiessenLayer = pAprojectLayers.GetApLayerByTagName("ThiessenPoly")


            ' An existing output is deleted only when overwrite is enabled; otherwise the analysis
            ' tool meets the existing dataset.
            If m_geoProcessor.OverwriteOutput = True Then
                If m_gpUtilities.Exists(gpThiessenLayer) = True Then
                    m_gpUtilities.Delete(gpThiessenLayer)
                End If
            End If

            ' Argument order: input point layer, output feature class path, output_fields text.
            pVarArray = New VarArray
            pVarArray.Add(pFeatLayer)
            pVarArray.Add(pThiessenLayer.FullDataPathFC)
            pVarArray.Add(gpSearchRadius.GetAsText)

            m_geoProcessor.Execute("CreateThiessenPolygons_analysis", pVarArray, trackcancel)

            pThiessenFC = m_gpUtilities.OpenDatasetFromLocation(pThiessenLayer.FullDataPathFC)
            ' Builds an in-memory one-to-one relationship from the polygons' Input_FID field,
            ' written by the analysis tool, to the points' object ID field.
            relClass = GDBHelper.JoinObjectClassesInMemory(pThiessenFC, pPinFC, esriRelCardinality.esriRelCardinalityOneToOne, "Input_FID", pPinFC.OIDFieldName, res)

            FIDThiesFld = pThiessenLayer.Fields.GetApFieldByTagName("FEATUREID")
            ' Adds FEATUREID as LONG, then looks up its index, where -1 means it is still absent.
            GDBHelper.AddFieldToObjectClass(pThiessenLayer.FullDataPathFC, FIDThiesFld.Name, "LONG", res, False)
            fIDFld = pThiessenFC.FindField(FIDThiesFld.Name)
            If fIDFld = -1 AndAlso Not message Is Nothing Then
                message.AddError(2, FIDThiesFld.Name & " field missing in layer " & pThiessenLayer.Name)
                Exit Sub
            End If

            HydroIDPinFld = pPinLayerApField.Fields.GetApFieldByTagName("HYDROID")
            HID = pPinFC.FindField(HydroIDPinFld.Name)
            If HID = -1 AndAlso Not message Is Nothing Then
                message.AddError(2, HydroIDPinFld.Name & " field missing in layer " & pPinLayerApField.Name)
                Exit Sub
            End If

            If Not message Is Nothing Then
                message.AddMessage("Assigning FeatureIDs...")
            End If
            ' All Store calls below happen inside this edit session; Catch closes it with True,
            ' and Finally closes it with False on every exit path.
            m_gpUtilities.SetupEditSession(pThiessenFC)

            featureCursor = pThiessenFC.Search(Nothing, False)
            pThiessenFeat = featureCursor.NextFeature

            ' For each polygon, the first related point's HYDROID is stored in FEATUREID. For
            ' example, a polygon with Input_FID 7 joins to point OID 7, and if that point's
            ' HYDROID is 1234, the polygon's FEATUREID becomes 1234. Each polygon is expected to
            ' have a related point.
            Do While Not pThiessenFeat Is Nothing
                enumRelatedObjects = relClass.GetObjectsRelatedToObject(pThiessenFeat)
                enumRelatedObjects.Reset()
                pRelThiessenFeat = enumRelatedObjects.Next
                pThiessenFeat.Value(fIDFld) = pRelThiessenFeat.Value(HID)
                pThiessenFeat.Store()
                pThiessenFeat = featureCursor.NextFeature
            Loop

            m_gpUtilities.CleanupEditSession(False)
            ' Writes the output path back into the output parameter so it becomes the tool's
            ' reported result.
            pOutputParam.Value.SetAsText(pThiessenLayer.FullDataPathFC)

            Exit Sub

        Catch ex As Exception
            If Not m_gpUtilities Is Nothing Then m_gpUtilities.CleanupEditSession(True)
            ' The full exception text, including the stack, is added as an error with code 2.
            message.AddError(2, ex.ToString)
            Exit Sub

        Finally
            If Not m_gpUtilities Is Nothing Then m_gpUtilities.CleanupEditSession(False)
            ' The cursor and spatial reference are released explicitly on every exit, including
            ' early Exit Sub paths.
            If Not featureCursor Is Nothing Then
                Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If

            If Not sr Is Nothing Then
                Marshal.ReleaseComObject(sr)
                sr = Nothing
            End If

        End Try

    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get
            ' Resolves the function's name object through the toolbox factory under the same tool
            ' name that Name returns.
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(factory.GetFunctionName("CreateThiessenPolygons"), IName)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        ' No licence check is made; the tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Other Functions"
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try
            ' Only reads IsError and adds no messages, so the messages from InternalValidate are
            ' returned unchanged.
            Messages.IsError()
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Keeps the live values so later InternalValidate calls validate against them.
            m_parameters = paramvalues

            Dim pInputParam As IGPParameter
            Dim gpPinLayer As IGPValue
            Dim gpThiessenLayer As IGPValue
            Dim pOutputParam As IGPParameter

            pInputParam = paramvalues.Element(m_pointIndex)
            gpPinLayer = m_gpUtilities.UnpackGPValue(pInputParam)

            ' The output is only updated after input points are chosen; UpdateOutputProperties
            ' adjusts the output value from the input and the environment, then the result is
            ' packed back into the parameter.
            If Not gpPinLayer.IsEmpty Then
                ' this param will work always only with shapefile output
                pOutputParam = paramvalues.Element(m_thiessenIndex)
                gpThiessenLayer = m_gpUtilities.UnpackGPValue(pOutputParam)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpPinLayer, gpThiessenLayer)
                m_gpUtilities.PackGPValue(gpThiessenLayer, pOutputParam)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

#End Region

End Class
