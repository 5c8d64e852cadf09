' Exposes a geoprocessing tool through COM that burns stream slope into a DEM raster and writes an
' edit points feature class. ParameterInfo loads the project configuration and builds four
' parameters from configured layers: DEM, streams, stream slope raster and edit points. Validate
' and Execute both run InternalValidate, fill the two inputs from configured defaults when they
' report errors, and then validate again. Execute maps each layer tag to its GP value, resolves
' them into ApLayers, reads the step size and start elevation from configuration, and calls
' ArcHydroOp.BurnStreamSlope. It then optionally adds the outputs to the map and saves the
' configuration node back to the document. Validate and Execute use m_gpUtilities, which only the
' ParameterInfo getter creates, so that getter must run before them.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP

Imports ApFramework9
Imports ApUniqueIDMgr


<ComClass("98d0a2e1-fbb2-4cc3-bf96-a673d81a13e2", "e894f775-46ca-4dfc-9db1-f2b75859187c", "84a1857b-9c0d-4291-a9d1-2bc6c217717d"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHBurnStreamSlope")> _
  Public Class AHBurnStreamSlope
    Implements IGPFunction

#Region "Private Variables"

    ''' <summary>
    ''' Cached parameter array, filled lazily by Validate from ParameterInfo and passed to every
    ''' InternalValidate call in Validate and Execute.
    ''' </summary>
    Private m_parameters As IArray
    Private m_geoProcessor As IGeoProcessor
    ''' <summary>
    ''' Created only in the ParameterInfo getter; Validate and Execute call through it without
    ''' creating it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_metaDataFile As String = "BurnStreamSlope_archydro.xml"
    ''' <summary>
    ''' Declared Long but returned through CInt in HelpContext, so the value must stay within
    ''' Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60030003

    Private m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; every configured layer and function parameter lookup is keyed
    ''' by it, and Execute saves this node back to the document.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Document name taken from the "ahdocument" environment value and then replaced by whatever
    ''' CheckAndCreateAHD returns.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
#End Region

#Region "Constructor"

    Public Sub New()
        ' The geoprocessor is used only to read the "ahdocument" and "ahprojectname" environment
        ' values.
        m_geoProcessor = New GeoProcessor
    End Sub

#End Region

#Region "IGPFunction interface Members"

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return "BurnStreamSlope"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Burn Stream Slope"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                ' Each read of ParameterInfo replaces the utilities object and reloads the
                ' configuration from the current environment values.
                m_gpUtilities = New GPUtilities
                m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
                m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)
                m_ahdName = CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApProgWorkMgr
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                ' The order of the parameters added here fixes the indexes 0 to 3 that Validate
                ' and Execute use to read them back.
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pApLayer As ApLayer
                Dim pGPParam As IGPParameterEdit
                Dim eWSPtParam As IGPParameterEdit
                Dim errMsg As String

                'Create input DEM raster parameter
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", errMsg)
                ' Inputs get an empty string as the first argument, while the two outputs receive
                ' the errMsg left by their own layer lookup.
                pGPParam = GetGPParameterFromApLayer("", pApLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pGPParam)
                'Create input stream feature class parameter
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", errMsg)
                pGPParam = GetGPParameterFromApLayer("", pApLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(pGPParam)
                'Create output stream slope raster parameter
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "StrSlpDEM", errMsg)
                ' The same variable holds both output parameters; each one is added to the array
                ' before the variable is reused.
                eWSPtParam = GetGPParameterFromApLayer(errMsg, pApLayer, "out_streamslope_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(eWSPtParam)
                'Create output edit points feature class parameter
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "EditPoints", errMsg)
                eWSPtParam = GetGPParameterFromApLayer(errMsg, pApLayer, "out_editpoints_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(eWSPtParam)

                Return [paramArray]

            Catch ex As Exception
                ' Rethrows the original exception to the caller unchanged.
                Throw
            End Try
        End Get
    End Property

    'Assigns default inputs and updates the output properties from the input DEM
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
      ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
      As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Try
            ' Builds the parameters on first use, which also creates m_gpUtilities and loads the
            ' configuration used by the default lookups below.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            Dim updatedParam As IGPParameter
            Dim updatedValue As IGPValue
            Dim bAssignDefault As Boolean
            Dim pApLayer As ApLayer
            Dim pGPValue As IGPValue
            Dim errMsg As String
            'First call validate on the GPUtilities object
            Dim gpMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Assign Default to in_dem_raster
            Dim pMessage As IGPMessage = gpMessages.GetMessage(0)
            ' Message indexes match parameter indexes, so an error on message 0 means the DEM
            ' input is missing or invalid and is replaced with the configured "DEM" layer.
            If pMessage.IsError Then
                updatedParam = CType(paramvalues.Element(0), IGPParameter)
                updatedValue = m_gpUtilities.UnpackGPValue(updatedParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", errMsg)
                pGPValue = GPValueFromApLayer(errMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, updatedParam)
                ' Records that a default was packed, so the messages can be refreshed.
                bAssignDefault = True
            End If

            'Assign Default to in_stream_features
            pMessage = gpMessages.GetMessage(1)
            ' Same fallback for the stream input at index 1, using the configured "Stream" layer.
            If pMessage.IsError Then
                updatedParam = CType(paramvalues.Element(1), IGPParameter)
                updatedValue = m_gpUtilities.UnpackGPValue(updatedParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", errMsg)
                pGPValue = GPValueFromApLayer(errMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, updatedParam)
                bAssignDefault = True
            End If

            'Call InternalValidate again if a default was assigned
            If bAssignDefault = True Then
                ' Revalidates so the returned messages describe the defaults just packed rather
                ' than the values the user left.
                gpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            'Update the output raster properties from the input DEM.
            If gpMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim outParam As IGPParameter

                ' Runs only when no message reaches error severity; output properties at index 2
                ' are derived from the DEM value at index 0.
                outParam = CType(paramvalues.Element(0), IGPParameter)
                Dim outGPValue0 As IGPValue = m_gpUtilities.UnpackGPValue(outParam)
                ' An empty DEM leaves the output raster parameter untouched.
                If Not outGPValue0.IsEmpty() Then
                    outParam = CType(paramvalues.Element(2), IGPParameter)
                    Dim outGPValue2 As IGPValue = m_gpUtilities.UnpackGPValue(outParam)
                    ' The output value is changed in place and then packed back into its parameter
                    ' so the change is kept.
                    UpdateOutputProperties(envMgr, outGPValue0, outGPValue2)
                    m_gpUtilities.PackGPValue(outGPValue2, outParam)
                End If
            End If

            Return gpMessages

        Catch ex As Exception
            ' Any exception is returned as an error in a message set.
            Dim errMessages As IGPMessages = New GPMessages
            ' Errors are returned rather than raised; ex.ToString includes the exception type,
            ' message and stack trace.
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
      ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Try
            Dim pGPMsgs As IGPMessages
            ' Validates without updating values, using the parameters cached by an earlier
            ' Validate call.
            pGPMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim bHasError As Boolean
            ' Starts as True when any message has error severity, which forces the revalidation
            ' below even if neither input needed a default.
            If pGPMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then bHasError = True

            Dim pGPMsg As IGPMessage = pGPMsgs.GetMessage(0)
            Dim updatedParam As IGPParameter
            Dim updatedValue As IGPValue
            Dim errMsg As String
            Dim pApLayer As ApLayer
            Dim pGPValue As IGPValue
            ' Repeats the default fallback from Validate so that inputs left empty are filled from
            ' configuration at run time as well.
            If pGPMsg.IsError Then
                updatedParam = CType(paramvalues.Element(0), IGPParameter)
                updatedValue = m_gpUtilities.UnpackGPValue(updatedParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", errMsg)
                pGPValue = GPValueFromApLayer(errMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, updatedParam)
                bHasError = True
            End If

            pGPMsg = pGPMsgs.GetMessage(1)
            If pGPMsg.IsError Then
                updatedParam = CType(paramvalues.Element(1), IGPParameter)
                updatedValue = m_gpUtilities.UnpackGPValue(updatedParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", errMsg)
                pGPValue = GPValueFromApLayer(errMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, updatedParam)
                bHasError = True
            End If

            ' Refreshes the messages so the checks below see the packed defaults.
            If bHasError Then pGPMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            'Check if we need to continue.
            bHasError = False
            ' The flag is reset and only the two inputs can stop execution; errors on the outputs
            ' at indexes 2 and 3 do not end the run here.
            pGPMsg = pGPMsgs.GetMessage(0)
            If pGPMsg.IsError Then
                message.AddError(2, "in_dem_raster not defined properly.")
                bHasError = True
            End If
            pGPMsg = pGPMsgs.GetMessage(1)
            If pGPMsg.IsError Then
                message.AddError(2, "in_stream_features not defined properly.")
                bHasError = True
            End If
            ' Returns with the error messages added above and skips all processing and the
            ' configuration save.
            If bHasError Then Exit Sub

            'Process parameters
            Dim gpvInDEM As IGPValue
            Dim updatedParamInDEM As IGPParameter = CType(paramvalues.Element(0), IGPParameter)
            gpvInDEM = m_gpUtilities.UnpackGPValue(updatedParamInDEM)
            Dim gpvInStreams As IGPValue
            Dim updatedParamInStreams As IGPParameter = CType(paramvalues.Element(1), IGPParameter)
            gpvInStreams = m_gpUtilities.UnpackGPValue(updatedParamInStreams)

            Dim gpvOutDEM As IGPValue
            Dim updatedParamOutDEM As IGPParameter = CType(paramvalues.Element(2), IGPParameter)
            gpvOutDEM = m_gpUtilities.UnpackGPValue(updatedParamOutDEM)
            Dim gpvEditPoints As IGPValue
            Dim updatedParamEditPoints As IGPParameter = CType(paramvalues.Element(3), IGPParameter)
            gpvEditPoints = m_gpUtilities.UnpackGPValue(updatedParamEditPoints)


            Dim pStrFtrCls As IFeatureClass

            Dim qf As IQueryFilter = Nothing

            ' Fills pStrFtrCls and qf from the stream value through ByRef arguments.
            m_gpUtilities.DecodeFeatureLayer(gpvInStreams, pStrFtrCls, qf)


            ' Reloads the configuration from the current environment so Execute reads and saves
            ' the document named at run time.
            m_ahdName = CType(m_geoProcessor.GetEnvironmentValue("ahdocument"), String)
            m_ahProjName = CType(m_geoProcessor.GetEnvironmentValue("ahprojectname"), String)
            m_ahdName = CheckAndCreateAHD(m_ahdName)
            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Dim apLayersCol As ApLayers

            'Create ApLayers pCol Collection for display in the AH Project Manager TOC
            Dim gpValueUHash As New Hashtable
            ' pCol lists the layers the operation needs, and gpValueUHash maps each tag name to
            ' its GP value; both are resolved together below. Hashtable.Add throws on a duplicate
            ' key, so each tag may be added only once.
            Dim pCol As New ApLayers
            Dim pApLayerU As ApLayer
            Dim pApFlds As ApFields
            Dim pApFlU As ApField
            Dim pApFlD As ApField
            ' Input layers are created with True and output layers with False as the second
            ' argument.
            pApLayerU = pCol.Create("DEM", True)
            pCol.Add(pApLayerU, pApLayerU.TagName)
            gpValueUHash.Add(pApLayerU.TagName, gpvInDEM)
            pApLayerU = pCol.Create("Stream", True)
            pApFlds = pApLayerU.Fields
            'Populate fields of Stream to ApLayer's Fields Collection
            pApFlU = pApFlds.Create("FromElev", ApFieldMustExist.aeNo, esriFieldType.esriFieldTypeString)
            pApFlds.Add(pApFlU, pApFlU.TagName)
            pApFlD = pApFlds.Create("ToElev", ApFieldMustExist.aeNo, esriFieldType.esriFieldTypeString)
            pApFlds.Add(pApFlD, pApFlD.TagName)
            'End of Populating Fields
            pCol.Add(pApLayerU, pApLayerU.TagName)
            gpValueUHash.Add(pApLayerU.TagName, gpvInStreams)
            pApLayerU = pCol.Create("StrSlpDEM", False)
            pCol.Add(pApLayerU, pApLayerU.TagName)
            gpValueUHash.Add(pApLayerU.TagName, gpvOutDEM)
            ' Populate fields of EditPoints to ApLayer's Fields Collection
            pApLayerU = pCol.Create("EditPoints", False)
            pApFlds = pApLayerU.Fields

            pApFlU = pApFlds.Create("ElevOld", ApFieldMustExist.aeRequired, esriFieldType.esriFieldTypeString)
            pApFlds.Add(pApFlU, pApFlU.TagName)

            pApFlU = pApFlds.Create("ElevNew", ApFieldMustExist.aeRequired, esriFieldType.esriFieldTypeString)
            pApFlds.Add(pApFlU, pApFlU.TagName)

            'End of Populating Fields
            pCol.Add(pApLayerU, pApLayerU.TagName)
            gpValueUHash.Add(pApLayerU.TagName, gpvEditPoints)

            ' Any non-empty errMsg from layer resolution aborts the run after it is reported.
            apLayersCol = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pCol, gpValueUHash, errMsg)
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            Dim pStrApLayer As ApLayer
            pStrApLayer = apLayersCol.GetApLayerByTagName("Stream")

            Dim pStrlyr As IFeatureLayer = CType(pStrApLayer.pLayer, IFeatureLayer)
            Dim outputElementClass As IFeatureClass = pStrlyr.FeatureClass

            Dim pStrFldFn, pStrFldTn, pStrFldFNode, pStrFldTNode As ApField

            pStrFldFn = pStrApLayer.Fields.GetApFieldByTagName("FromNode")
            pStrFldTn = pStrApLayer.Fields.GetApFieldByTagName("ToNode")
            pStrFldFNode = pStrApLayer.Fields.GetApFieldByTagName("FromElev")
            pStrFldTNode = pStrApLayer.Fields.GetApFieldByTagName("ToElev")
            ' The step size comes from the "BurnStreamSlope" function settings and defaults to
            ' 0.75 when it is empty or not numeric; for example "abc" becomes 0.75, and a value of
            ' "1.5" is passed on as 1.5.
            Dim sEMStep As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "BurnStreamSlope", "StepSize", "")
            sEMStep = IIf(sEMStep = "", 0.75, sEMStep)
            sEMStep = IIf(IsNumeric(sEMStep), sEMStep, 0.75)
            ' The start elevation is read from the "AssignStreamSlope" function settings, not this
            ' tool's, and defaults to 10000 by the same empty or non-numeric checks.
            Dim sSElev As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation", "")
            sSElev = IIf(sSElev = "", 10000, sSElev)
            sSElev = IIf(IsNumeric(sSElev), sSElev, 10000)

            Dim pRst As IRasterDataset

            'Call Operation function, errMsg set in ApHydro.dll
            pRst = ESRI.PRIREFEN.ApHydro.ArcHydroOp.BurnStreamSlope(apLayersCol, CDbl(sEMStep), CDbl(sSElev), trackcancel, message, errMsg)
            ' The operation reports failure through errMsg; any non-empty value is added as an
            ' error and the configuration is not saved.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            ' Outputs are added to the map only when the utilities report that this is allowed;
            ' the configuration save below runs in either case.
            If m_gpUtilities.CanAddToMap Then
                pApLayerU = apLayersCol.GetApLayerByTagName("StrSlpDEM")

                Dim newGpValue As IGPValue
                ' The output path is built as TargetLocation, a backslash and Name of the resolved
                ' layer; a TargetLocation of C:\data and a Name of StrSlpDEM give
                ' C:\data\StrSlpDEM.
                newGpValue = m_gpUtilities.CreateParameterValue(pApLayerU.TargetLocation & "\" & pApLayerU.Name, _
                  New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                m_gpUtilities.PackGPValue(newGpValue, updatedParamOutDEM)
                m_gpUtilities.AddToMap(newGpValue, pApLayerU.Name, False, Nothing)
                ' Also writes the path as text, so the parameter shows the location actually
                ' produced.
                updatedParamOutDEM.Value.SetAsText(pApLayerU.TargetLocation & "\" & pApLayerU.Name)

                pApLayerU = apLayersCol.GetApLayerByTagName("EditPoints")

                ' Same steps for the edit points output, created as a feature layer value instead
                ' of a raster layer.
                newGpValue = m_gpUtilities.CreateParameterValue(pApLayerU.TargetLocation & "\" & pApLayerU.Name, _
                  New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                m_gpUtilities.PackGPValue(newGpValue, updatedParamEditPoints)
                m_gpUtilities.AddToMap(newGpValue, pApLayerU.Name, False, Nothing)
                updatedParamEditPoints.Value.SetAsText(pApLayerU.TargetLocation & "\" & pApLayerU.Name)
            End If

            ' Reached only on success and writes the configuration node back to the document file;
            ' every early exit above skips this save.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)

        Catch ex As Exception
            ' Any exception is reported as an error message instead of being raised to the caller.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            ' The function name is looked up through the tool's factory under the same
            ' "BurnStreamSlope" name that the Name property returns.
            Dim productName As IGPFunctionFactory = New AHGPFunctionFactory

            Return CType(productName.GetFunctionName("BurnStreamSlope"), IName)
        End Get
    End Property

    Public Function GetRenderer(pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' Returns Nothing for every parameter, so no custom renderer is supplied.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        ' Returns True in every case, so the tool is always reported as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Returns Nothing, so the geoprocessing framework shows its standard tool dialog.
            Return Nothing
        End Get
    End Property

#End Region
End Class
