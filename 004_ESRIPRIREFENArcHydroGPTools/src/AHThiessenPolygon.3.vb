' Wraps the standard CreateThiessenPolygons_analysis tool as an Arc Hydro geoprocessing function
' whose inputs and outputs come from layer definitions in an Arc Hydro configuration document.
' ParameterInfo reads the "ahdocument" and "ahprojectname" environment values, loads that document
' and builds three parameters: point input, polygon output and an optional output-fields choice.
' Validate fills in the configured "Point" layer when the first parameter fails, and derives
' output properties from the input. Execute validates again, writes the chosen paths back into the
' "Point" and "ThiessenPoly" nodes, runs the tool, and copies each point's HydroID into its
' polygon's FeatureID before saving the document. The shared name fields and m_apProgMgr are set
' by ParameterInfo and reset in Execute, so Validate depends on ParameterInfo having run first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApHydro
Imports ApUniqueIDMgr

Imports ESRI.PRIREFEN.ApHydro.AHGP
Imports Ap = ApFramework9

<ComClass("08f9ee62-5b9b-42d3-858e-cbcf03fd8ffd", "21025f42-f455-4207-af05-0d6bedc2ee3b", "64f30cf4-e887-48cf-a2e5-aa3f0e4093db"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHThiessenPolygon")> _
Partial Public Class AHThiessenPolygon
    Implements IGPFunction

    ''' <summary>
    ''' Shared, not per instance, so whichever instance last ran ParameterInfo or Execute sets these
    ''' values for every instance of the tool.
    ''' </summary>
    Private Shared m_ahProjName As String
    Private Shared m_ahdName As String
    Private Shared m_configNodeName As String

    ''' <summary>
    ''' The metadata file and help context ID set here are returned unchanged by MetadataFile and
    ''' HelpContext.
    ''' </summary>
    Public Sub New()
        m_metaDataFile = "CreateThiessenPolygons_archydro.xml"
        m_helpContextID = 60050004L
        m_geoProcessor = New GeoProcessor
    End Sub


    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "CreateThiessenPolygons"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Create Thiessen Polygons"
        End Get
    End Property

#Region "Refactored"

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                Dim msg As String

                'Check and Open Arc Hydro Document
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                ' An empty or missing document name is handled by CheckAndCreateAHD, and the name
                ' it returns replaces the environment value for all later loads and saves.
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)


                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' The node name returned by LoadXml is the key every later GetApLayer,
                ' UpdateApLayerNode and SaveNode2File call uses, so it must be set before any of
                ' them run.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim [paramArray] As IArray = New ArrayClass

                Dim fcApLayer As Ap.ApLayer
                Dim in_point_features As IGPParameterEdit

                Dim out_thiessen_poly_features As IGPParameterEdit
                Dim thiessenpolyApLayer As Ap.ApLayer

                'Get Layer definitions from ArcHydroConfig.xml
                'Input Parameters
                fcApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", msg)
                in_point_features = ApConfigGP.GetGPParameterFromApLayer("", fcApLayer, "in_point_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' The order of the Add calls fixes the indices: 0 is the point input, 1 the
                ' polygon output and 2 the output fields, as read by Validate and Execute through
                ' paramvalues.Element.
                [paramArray].Add(in_point_features)
                'Output Parameters
                thiessenpolyApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ThiessenPoly", msg)
                out_thiessen_poly_features = ApConfigGP.GetGPParameterFromApLayer(msg, thiessenpolyApLayer, "out_thiessen_poly_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(out_thiessen_poly_features)


                Dim pDomain As IGPDomain
                ' The domain limits the third parameter to these two strings, and its text is
                ' passed unchanged to the system tool as its output-fields argument.
                Dim allDomainStrings() As String = {"ONLY_FID", "ALL"}
                pDomain = ApConfigGP.ReturnStringDomain(allDomainStrings)

                Dim DefaultValueString As IGPString
                DefaultValueString = New GPString
                DefaultValueString.Value = "ONLY_FID"

                ' The variable is reused for a new parameter object; the output parameter added
                ' just above stays in the array because it is already held there.
                out_thiessen_poly_features = New GPParameter
                With out_thiessen_poly_features
                    .Name = "output_fields"
                    .DisplayName = "Output Fields"
                    .DataType = New GPStringType
                    .Value = DefaultValueString
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .ParameterType = esriGPParameterType.esriGPParameterTypeOptional
                    .Domain = pDomain
                End With
                [paramArray].Add(out_thiessen_poly_features)

                Return [paramArray]

            Catch ex As Exception
                ' On any failure the property returns Nothing, so Validate leaves m_parameters
                ' empty and builds it again on its next call.
                Return Nothing
            End Try

        End Get
    End Property

    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Try
            Dim msg As String
            Dim hasUpdateParam As Boolean = False

            ' m_parameters is built only once and then reused for every later Validate and Execute
            ' call.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            Dim errMessages As IGPMessages
            ' Only the first message, which belongs to the point input, is checked below, so
            ' errors on the other parameters are not replaced by configured defaults here.
            errMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim errMessage As IGPMessage
            errMessage = errMessages.GetMessage(0)
            ' When the point input fails, the value built from the configured "Point" layer is
            ' packed into parameter 0 in its place, and validation is run again so the returned
            ' messages reflect that default.
            If errMessage.IsError Then
                Dim in_point_features_param As IGPParameter
                Dim in_point_features_value As IGPValue

                Dim in_pointApLayer As Ap.ApLayer

                in_point_features_param = paramvalues.Element(0)
                in_point_features_value = m_gpUtilities.UnpackGPValue(in_point_features_param)
                in_pointApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", msg)

                Dim in_point_value As IGPValue
                in_point_value = ApConfigGP.GPValueFromApLayer(msg, in_pointApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(in_point_value, in_point_features_param)

                hasUpdateParam = True
            End If

            If hasUpdateParam Then
                errMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' Output properties are updated only when no message reaches error severity and a
            ' point input is present, because UpdateOutputProperties derives the output value from
            ' that input.
            If errMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim in_point_features_param As IGPParameter
                Dim in_point_features_value As IGPValue
                in_point_features_param = paramvalues.Element(0)
                in_point_features_value = m_gpUtilities.UnpackGPValue(in_point_features_param)

                If Not in_point_features_value.IsEmpty Then
                    Dim out_thiessen_poly_features_param As IGPParameter
                    Dim out_thiessen_poly_features_value As IGPValue
                    out_thiessen_poly_features_param = paramvalues.Element(1)
                    out_thiessen_poly_features_value = m_gpUtilities.UnpackGPValue(out_thiessen_poly_features_param)
                    ApConfigGP.UpdateOutputProperties(envMgr, in_point_features_value, out_thiessen_poly_features_value)
                    m_gpUtilities.PackGPValue(out_thiessen_poly_features_value, out_thiessen_poly_features_param)
                End If
            End If
            ' The caller receives the messages from the second validation when a default was
            ' packed, or else from the first; an exception returns Nothing.
            Return errMessages

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


#End Region

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute

        Try
            Dim errMessages As IGPMessages
            Dim gpMessage As IGPMessage
            Dim baseDataPath As String
            Dim outputDataName As String
            Dim msg As String
            Dim fieldMsg As String
            Dim hasUpdateParam As Boolean = False

            ' updateValues is False here, so this pass checks the values the user supplied and
            ' does not alter them.
            errMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' Any error-level message forces a second validation, even when the first message
            ' alone is not an error.
            If errMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                hasUpdateParam = True
            End If

            ' This applies the same fallback to the configured "Point" layer as Validate does.
            gpMessage = errMessages.GetMessage(0)
            If (gpMessage.IsError) Then
                Dim in_point_features_param As IGPParameter
                Dim in_point_features_value As IGPValue

                Dim in_pointApLayer As Ap.ApLayer

                in_point_features_param = paramvalues.Element(0)
                in_point_features_value = m_gpUtilities.UnpackGPValue(in_point_features_param)
                in_pointApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", msg)

                Dim default_point_value As IGPValue
                default_point_value = ApConfigGP.GPValueFromApLayer(msg, in_pointApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(default_point_value, in_point_features_param)

                hasUpdateParam = True
            End If

            If hasUpdateParam Then
                errMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' From here the flag means abort: it is set only when parameter 0 or 1 still fails
            ' after the fallback. The output-fields parameter is not checked.
            hasUpdateParam = False
            gpMessage = errMessages.GetMessage(0)
            If (gpMessage.IsError) Then
                message.AddError(2, "in_point_features not defined properly.")
                hasUpdateParam = True
            End If

            gpMessage = errMessages.GetMessage(1)
            If (gpMessage.IsError) Then
                message.AddError(2, "out_thiessen_poly_features not defined properly.")
                hasUpdateParam = True
            End If

            'When it comes to executing, we don't need to worry about AO codes, projections, tablenames, message passing, etc.

            If hasUpdateParam Then Exit Sub

            Dim in_point_param As IGPParameter
            Dim in_point_value As IGPValue
            in_point_param = paramvalues.Element(0)
            in_point_value = m_gpUtilities.UnpackGPValue(in_point_param)

            Dim in_point_features As IFeatureClass
            ' The decoded feature class is needed later for the relationship join and the HydroID
            ' field lookup.
            m_gpUtilities.DecodeFeatureLayer(in_point_value, in_point_features, Nothing)

            Dim out_thiessen_poly_param As IGPParameter
            Dim out_thiessen_poly_value As IGPValue
            out_thiessen_poly_param = paramvalues.Element(1)
            out_thiessen_poly_value = m_gpUtilities.UnpackGPValue(out_thiessen_poly_param)

            Dim output_fields_param As IGPParameter
            Dim output_fields_value As IGPValue
            output_fields_param = paramvalues.Element(2)
            output_fields_value = m_gpUtilities.UnpackGPValue(output_fields_param)

            ' The environment and configuration are read again, so Execute works from the current
            ' document even if ParameterInfo ran against another one.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)


            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Dim appath As String
            ' The project's vector location is passed to GetOutputDataPathAndNameFromGPValue as
            ' the base folder for the output path.
            appath = m_apProgMgr.GetVectorLocation(m_configNodeName, m_ahProjName)
            Dim layerLocation As String = Nothing

            'Get Layer definitions from ArcHydroConfig.xml
            'Input Parameters
            Dim in_point_ApLayer As ApFramework9.ApLayer
            in_point_ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", layerLocation)

            Dim out_thiessen_poly_ApLayer As ApFramework9.ApLayer
            out_thiessen_poly_ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ThiessenPoly", layerLocation)

            ApConfigGP.GetInputDataPathAndNameFromGPValue(in_point_value, baseDataPath, outputDataName)
            ' The in-memory layer and the configuration node are both updated with the path and
            ' name the user chose, so TargetLocation & "\" & Name below resolves to the user's
            ' datasets. For example, base path P and name N become P\N.
            ApConfigGP.UpdateApLayer(m_apProgMgr, in_point_ApLayer, outputDataName, outputDataName, baseDataPath, "")
            ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "Point", outputDataName, outputDataName, baseDataPath, "")

            ApConfigGP.GetOutputDataPathAndNameFromGPValue(out_thiessen_poly_value, baseDataPath, outputDataName, appath)
            ApConfigGP.UpdateApLayer(m_apProgMgr, out_thiessen_poly_ApLayer, outputDataName, outputDataName, baseDataPath, "")
            ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "ThiessenPoly", outputDataName, outputDataName, baseDataPath, "")

            Dim overwriteoutput As Boolean
            overwriteoutput = m_geoProcessor.OverwriteOutput
            ' An existing output is deleted only when the overwrite setting is on; otherwise it is
            ' left in place for the system tool to handle.
            If overwriteoutput = True AndAlso m_gpUtilities.Exists(out_thiessen_poly_value) Then
                m_gpUtilities.Delete(out_thiessen_poly_value)
            End If

            Dim thiessenargs As IVariantArray = New VarArray
            thiessenargs.Add(in_point_ApLayer.TargetLocation & "\" & in_point_ApLayer.Name)
            thiessenargs.Add(out_thiessen_poly_ApLayer.TargetLocation & "\" & out_thiessen_poly_ApLayer.Name)
            ' The arguments are passed in order as input path, output path and output-fields text,
            ' which is why the domain strings must match the tool's own keywords.
            thiessenargs.Add(output_fields_value.GetAsText())
            ' The map-output setting is forced on for this run and then restored. An exception
            ' thrown by Execute skips the restore.
            Dim addtomap As Boolean
            addtomap = m_geoProcessor.AddOutputsToMap
            m_geoProcessor.AddOutputsToMap = True
            m_geoProcessor.Execute("CreateThiessenPolygons_analysis", thiessenargs, trackcancel)
            m_geoProcessor.AddOutputsToMap = addtomap

            Dim outFeatureClass As IFeatureClass
            outFeatureClass = m_gpUtilities.OpenDatasetFromLocation(out_thiessen_poly_ApLayer.TargetLocation & "\" & out_thiessen_poly_ApLayer.Name)
            Dim relationshipClass As IRelationshipClass

            ' The in-memory relationship joins each polygon's Input_FID to the ObjectID of the
            ' point that produced it, which is how each polygon finds its point below.
            relationshipClass = ApHydro.GDBHelper.JoinObjectClassesInMemory(outFeatureClass, in_point_features, esriRelCardinality.esriRelCardinalityOneToMany, "Input_FID", in_point_features.OIDFieldName, fieldMsg)

            Dim out_thiessen_poly_feature_ApField As Ap.ApField
            out_thiessen_poly_feature_ApField = out_thiessen_poly_ApLayer.Fields.GetApFieldByTagName("FeatureID")
            ' The FeatureID field is added before the field lookups below, so the output column
            ' exists when its index is read.
            ApConfigGP.AddFieldGP(out_thiessen_poly_ApLayer, out_thiessen_poly_feature_ApField.TagName, fieldMsg)

            Dim in_point_feature_ApField As Ap.ApField
            in_point_feature_ApField = in_point_ApLayer.Fields.GetApFieldByTagName("HydroID")

            Dim in_point_feature_FieldID As Long
            in_point_feature_FieldID = in_point_features.FindField(in_point_feature_ApField.Name)
            ' A missing HydroID field ends the run with an error after the polygons have been
            ' created but before the configuration is saved.
            If in_point_feature_FieldID = -1 Then
                message.AddError(2, in_point_feature_ApField.Name & " field missing in layer " & in_point_ApLayer.Name)
                Exit Sub
            End If
            in_point_feature_FieldID = in_point_features.FindField(in_point_feature_ApField.Name)

            Dim out_feature_FieldID As Long
            out_feature_FieldID = outFeatureClass.FindField(out_thiessen_poly_feature_ApField.Name)

            message.AddMessage("Assigning FeatureIDs...")

            ' The FeatureID writes are made inside this edit session, which CleanupEditSession
            ' closes after the loop.
            m_gpUtilities.SetupEditSession(outFeatureClass)
            Dim outfeatureCursor As IFeatureCursor = Nothing
            Dim outfeature As IFeature = Nothing
            outfeatureCursor = outFeatureClass.Search(Nothing, False)
            outfeature = outfeatureCursor.NextFeature

            Dim relatedPointFeatures As ISet
            Dim relatedPointFeature As IFeature

            ' Each polygon takes the HydroID of only the first related point. If a polygon has no
            ' related point, Next returns Nothing and the value read throws, and that exception is
            ' reported by the handler below.
            While Not outfeature Is Nothing
                relatedPointFeatures = relationshipClass.GetObjectsRelatedToObject(outfeature)
                relatedPointFeatures.Reset()
                relatedPointFeature = relatedPointFeatures.Next()
                outfeature.Value(out_feature_FieldID) = relatedPointFeature.Value(in_point_feature_FieldID)
                outfeature.Store()
                outfeature = outfeatureCursor.NextFeature
            End While
            m_gpUtilities.CleanupEditSession(False)

            ' Saving the node keeps the updated Point and ThiessenPoly paths in the document for
            ' later tools.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

            ' Parameter 1 is set to the final output path so callers see where the polygons were
            ' written.
            out_thiessen_poly_param.Value.SetAsText(out_thiessen_poly_ApLayer.TargetLocation & "\" & out_thiessen_poly_ApLayer.Name)

        Catch ex As Exception
            ' Any exception, including ones from the system tool, is reported as a single error
            ' carrying the full exception text.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' The factory is asked for the same name that Name returns; if the two differ, lookup through
    ''' FullName fails.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim pGPFunctionFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            pGPFunctionFactory = New AHGPFunctionFactory()
            Return CType(pGPFunctionFactory.GetFunctionName("CreateThiessenPolygons"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves parameter drawing to the framework's default renderer.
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
    ''' The tool always reports itself licensed, with no license check.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    ''' <summary>
    ''' Returning Nothing means no custom dialog is supplied, so the framework's standard dialog is
    ''' used.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

End Class
