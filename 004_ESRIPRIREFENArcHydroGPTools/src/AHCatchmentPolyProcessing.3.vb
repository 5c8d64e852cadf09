' Defines a geoprocessing tool that turns a catchment raster into dissolved catchment polygons and
' records the input and output in a project configuration document. ParameterInfo reads the
' document and project names from the geoprocessor environment and loads the configuration. It
' then builds a two-entry parameter list, input raster first and output features second, from the
' layers tagged "CatchmentGrid" and "Catchment". When the first validation message is an error,
' Validate and Execute substitute the configured catchment grid and validate again. Execute
' reloads the configuration, converts the raster to a temporary shapefile, dissolves it into the
' output, assigns HydroID, fills GridID from GRIDCODE and saves the updated configuration node
' back to the document.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry

Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The three GUIDs are the COM class, interface and event identifiers, and the ProgId is the name
''' COM clients use to create this tool.
''' </summary>
<ComClass("8052927e-182f-4d8b-9fc2-5e71274937f0", "30e4bdaa-e69f-47a2-9fa6-ff2b9f4d008b", "62df8649-6ae1-42e8-9543-e0ef1e68fcc3"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHCatchmentPolyProcessing")> _
Public Class AHCatchmentPolyProcessing
    Implements IGPFunction
    'Construction    
    Public Sub New()
    End Sub

#Region "IGPFunction Members"

    ''' <summary>
    ''' Returned as Name and passed to AHGPFunctionFactory in FullName, so it must match the name
    ''' that factory resolves.
    ''' </summary>
    Private Const m_toolName As String = "CatchmentPolyProcessing"
    Private m_metaDataFile As String = "CatchmentPolyProcessing_archydro.xml"
    Private Const m_displayName As String = "Catchment Polygon Processing"
    ' this HelpKeyword must exist in Arc_Hydro_toc.chm
    Private m_helpContextID As Long = 60030005
    Private Const m_helpFile As String = "Arc_Hydro_toc.chm"

    Private m_gpUtilities As IGPUtilities = New GPUtilitiesClass
    Private m_geoProcessor As IGeoProcessor2 = New GeoProcessorClass
    ''' <summary>
    ''' Configuration state shared by all members. ParameterInfo sets it, Validate and the cache
    ''' fallback in Execute read it, and Execute sets it again.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Cached parameter definitions, filled from ParameterInfo the first time Validate runs and
    ''' then reused by both validation passes in Execute.
    ''' </summary>
    Private m_parameters As IArray
    Private m_ahdName As String
    Private m_ahProjName As String

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return m_toolName
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return m_displayName
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
            Return factory.GetFunctionName(m_toolName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            ' The stored Long is narrowed to Integer for the interface; the assigned value fits in
            ' Integer range.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property

    ''' <summary>
    ''' No license check is made; the tool reports itself available in every case.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the geoprocessor to use its default tool dialog.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            Dim [paramArray] As IArray
            Dim appLayer As ApFramework9.ApLayer
            Dim param As IGPParameterEdit
            Dim outParam As IGPParameterEdit
            Dim gridName As String
            Dim outputName As String

            Try

                'get config path
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")

                ' The checked document path replaces the raw environment value, and every later
                ' config lookup uses it.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' LoadXml returns the node name that identifies this configuration in every
                ' GetApLayer and UpdateApLayerNode call.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                '//create array of parameters
                [paramArray] = New ArrayClass

                appLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                            "CatchmentGrid", gridName)
                ' The input parameter gets an empty default name, while the output below gets
                ' outputName as left by its GetApLayer call.
                param = ApConfigGP.GetGPParameterFromApLayer("", appLayer, _
                                                                "in_catchment_raster", _
                                                                esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired)
                ' Order matters: Validate and Execute read the raster as Element(0) and the output
                ' as Element(1).
                [paramArray].Add(param)


                appLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                "Catchment", outputName)
                outParam = ApConfigGP.GetGPParameterFromApLayer(outputName, appLayer, _
                                                                "out_catchment_features", _
                                                                esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(outParam)

                Return [paramArray]

            Catch ex As Exception

                ' Any failure while reading the configuration yields no parameter list rather than
                ' a partial one.
                Return Nothing

            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Try

            'make sure m_parameters is current
            If (m_parameters Is Nothing) Then _
                m_parameters = ParameterInfo
            If (m_gpUtilities Is Nothing) Then _
                m_gpUtilities = New GPUtilitiesClass

            ' The first returned message belongs to the input raster parameter and is checked
            ' next.
            Dim retVal As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim msg As IGPMessage = retVal.GetMessage(0)
            Dim bGetOutputFromCache As Boolean
            If msg.IsError Then
                Dim gpParam As IGPParameter = paramvalues.Element(0)
                Dim pGPVal As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                Dim appLayer As ApFramework9.ApLayer
                Dim outputName As String
                appLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", outputName)
                Dim gpval As IGPValue = ApConfigGP.GPValueFromApLayer(outputName, appLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpval, gpParam)
                bGetOutputFromCache = True
            End If

            If (bGetOutputFromCache) Then _
                retVal = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Severity 2 is the error level, so output properties are derived only when validation
            ' found no errors.
            If CInt(retVal.MaxSeverity) < 2 Then
                Dim gpParam As IGPParameter = paramvalues.Element(0)
                Dim pGPInVal As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                ' With no input value there is nothing to derive the output from, so the output
                ' parameter is left unchanged.
                If Not pGPInVal.IsEmpty Then
                    gpParam = paramvalues.Element(1)
                    Dim pGPOutVal As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)
                    ' need to update the output gpvalue
                    ' call ApConfigGP.UpdateOutputProperties
                    ApConfigGP.UpdateOutputProperties(envMgr, pGPInVal, pGPOutVal)
                    ' Writes the adjusted output value back into the parameter so the dialog shows
                    ' it.
                    m_gpUtilities.PackGPValue(pGPOutVal, gpParam)
                End If
            End If

            Return retVal

        Catch ex As Exception

            ' Any exception becomes a single error message holding the full exception text instead
            ' of propagating to the geoprocessor.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.ToString)
            Return errMessages

        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction.Execute
        Dim retval As IGPMessages
        ' Captured before anything changes AddOutputsToMap so the Finally block can restore the
        ' user's setting.
        Dim bAddToDisplay As Boolean = m_geoProcessor.AddOutputsToMap
        Dim inAppLayer As ApFramework9.ApLayer
        Dim outAppLayer As ApFramework9.ApLayer
        Dim gpInVarParam As IGPParameter
        Dim pInRasterGPVal As IGPValue
        Dim gpOutVarParam As IGPParameter
        Dim pOutFeaGPVal As IGPValue
        Dim tempGDB As String
        Dim tempShapefile As String
        Dim outPath As String
        Dim pOutFeaName As String
        Dim outputFields As String
        Dim gpMessage As IGPMessage
        Dim apGridID As ApFramework9.ApField
        Dim bGetInputFromCache As Boolean
        Dim bOverwriteOutput As Boolean
        Dim catchDir As String
        Dim catchName As String
        Try
            Dim pVariantArray As IVariantArray
            ' Validates without updating values, only to find out whether the supplied parameters
            ' are usable.
            retval = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If (retval.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then _
            bGetInputFromCache = True

            gpMessage = retval.GetMessage(0)
            If gpMessage.IsError Then
                ' checked false from internal validate and detected Error
                ' take the value from CacheDataSets                
                gpInVarParam = paramvalues.Element(0)
                pInRasterGPVal = m_gpUtilities.UnpackGPValue(gpInVarParam)
                Dim pInGpValue As IGPValue
                Dim inputName As String
                inAppLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", inputName)
                pInGpValue = ApConfigGP.GPValueFromApLayer(inputName, inAppLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pInGpValue, gpInVarParam)
                bGetInputFromCache = True
            End If
            ' Revalidates after the first-parameter fallback so the checks below see the
            ' substituted input.
            If (bGetInputFromCache) Then _
                retval = m_gpUtilities.InternalValidate(m_parameters, paramvalues, _
                    False, False, envMgr)

            'to make sure that both parameters are not empty
            bGetInputFromCache = False

            ' then check everything is ok

            ' check parameter 1: in_catchment_raster

            gpMessage = retval.GetMessage(0)
            ' Both parameters are checked before the early exit, so the user sees every error
            ' rather than only the first.
            If gpMessage.IsError Then
                ' no in_catchment_raster found
                message.AddError(2, "in_catchment_raster not defined properly.")
                bGetInputFromCache = True
            End If

            ' check parameter 2: out_catchment_features
            gpMessage = retval.GetMessage(1)
            If gpMessage.IsError Then
                ' no out_catchment_features found
                message.AddError(2, "out_catchment_features not defined properly.")
                bGetInputFromCache = True
            End If

            If (bGetInputFromCache = True) Then Exit Sub

            ' Read here because the existing output is deleted only when overwriting is allowed.
            bOverwriteOutput = m_geoProcessor.OverwriteOutput

            ' first get input and output parameters

            ' 1. in_catchment_raster
            gpInVarParam = paramvalues.Element(0)
            pInRasterGPVal = m_gpUtilities.UnpackGPValue(gpInVarParam)

            ' 2. out_catchment_features
            gpOutVarParam = paramvalues.Element(1)
            pOutFeaGPVal = m_gpUtilities.UnpackGPValue(gpOutVarParam)

            'get ArcHydro Schema and config info
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            m_apProgMgr = New ApFramework9.ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            ' The configured vector location is passed as catchDir when the output path and name
            ' are split from the output value.
            catchDir = m_apProgMgr.GetVectorLocation(m_configNodeName, m_ahProjName)

            outAppLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", catchName)
            ApConfigGP.GetOutputDataPathAndNameFromGPValue(pOutFeaGPVal, outPath, pOutFeaName, catchDir)
            'update output names
            ApConfigGP.UpdateApLayer(m_apProgMgr, outAppLayer, pOutFeaName, pOutFeaName, outPath, "")
            ' Updates both the in-memory output layer and the document node, so the new name
            ' survives the save at the end.
            ApConfigGP.UpdateApLayerNode(m_apProgMgr, m_configNodeName, m_ahProjName, "Catchment", pOutFeaName, pOutFeaName, outPath, "")

            If (bOverwriteOutput = True) Then
                If (m_gpUtilities.Exists(pOutFeaGPVal)) Then
                    m_gpUtilities.Delete(pOutFeaGPVal)
                End If
            End If

            ' define temp stuff
            bAddToDisplay = m_geoProcessor.AddOutputsToMap
            ' Keeps the intermediate polygon shapefile from being added to the map.
            m_geoProcessor.AddOutputsToMap = False
            tempGDB = RasterHelper.GetTempBaseName()
            ' For example, a base name "abc" with a temp path "C:\Temp\" gives "C:\Temp\abc.shp".
            tempShapefile = System.IO.Path.GetTempPath + tempGDB + ".shp"
            Dim tempDDS As IDataset
            ' delete if exists
            tempDDS = m_gpUtilities.OpenDatasetFromLocation(tempShapefile)
            ' Removes any leftover dataset at that location so RasterToPolygon can create it
            ' fresh.
            If (Not tempDDS Is Nothing) Then
                If (tempDDS.CanDelete) Then
                    tempDDS.Delete()
                End If
            End If

            ' 1. convert raster to polygon
            pVariantArray = New VarArray

            ' Arguments are the input raster, the output shapefile, NO_SIMPLIFY so polygon edges
            ' follow cell boundaries exactly, and an empty raster field so the default value field
            ' is used.
            pVariantArray.Add(pInRasterGPVal.GetAsText)
            pVariantArray.Add(tempShapefile)
            pVariantArray.Add("NO_SIMPLIFY")
            pVariantArray.Add("")
            m_geoProcessor.Execute("RasterToPolygon_conversion", pVariantArray, trackcancel)

            ' 2. dissolve, the result will be named after output name to add to map
            m_geoProcessor.AddOutputsToMap = bAddToDisplay
            pVariantArray = New VarArray
            pVariantArray.Add(tempShapefile)
            pVariantArray.Add(outPath + "\" + pOutFeaName)
            ' RasterToPolygon writes each cell value into GRIDCODE. Dissolving on it merges every
            ' polygon with the same value into one feature, so each catchment becomes a single
            ' record.
            pVariantArray.Add("GRIDCODE")
            ' Turned on just for the dissolve so the final output is added to the map, then reset
            ' to the saved setting.
            m_geoProcessor.AddOutputsToMap = True
            m_geoProcessor.Execute("Dissolve_management", pVariantArray, trackcancel)
            m_geoProcessor.AddOutputsToMap = bAddToDisplay

            ' 3. remove temp shapefiles
            tempDDS = m_gpUtilities.OpenDatasetFromLocation(tempShapefile)
            If (Not tempDDS Is Nothing) Then
                If (tempDDS.CanDelete) Then
                    tempDDS.Delete()
                End If
            End If

            ' 4. attrbute process            

            ' first to get GridID, HydroID field
            apGridID = (CType(outAppLayer.Fields, ApFramework9._ApFields)).GetApFieldByTagName("GridID")
            outputFields = ""

            ' 3. create field list
            If (Not ApConfigGP.AddFieldGP(outAppLayer, "HydroID", outputFields)) Then
                message.AddError(2, outputFields)
                Exit Sub
            End If
            If (Not ApConfigGP.AddFieldGP(outAppLayer, "GridID", outputFields)) Then
                message.AddError(2, outputFields)
                Exit Sub
            End If

            ' then add the fields to new dissoved shapefile
            pVariantArray = New VarArray
            pVariantArray.Add(outPath + "\" + pOutFeaName)
            pVariantArray.Add("")
            ' Assigns HydroID values to the dissolved features; the empty second argument leaves
            ' that tool's optional setting at its default.
            m_geoProcessor.Execute("AssignHydroID_archydro", pVariantArray, trackcancel)


            ' calculate gridID
            pVariantArray = New VarArray
            pVariantArray.Add(outPath + "\" + pOutFeaName)
            pVariantArray.Add(apGridID.Name)
            ' The bracketed expression copies each feature's GRIDCODE into the GridID field. A
            ' feature dissolved from cells valued 17 gets GridID 17.
            pVariantArray.Add("[GRIDCODE]")
            m_geoProcessor.Execute("CalculateField_management", pVariantArray, trackcancel)

            ' Records the raster actually used in the CatchmentGrid node, so later runs fall back
            ' to it.
            ApConfigGP.UpdateApLayerNode(pInRasterGPVal, m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid")

            ' Persists the configuration node to the document so other tools reading it see the
            ' new layer names and paths.
            CType(m_apProgMgr.pXMLMgr, ApFramework9._ApXmlMgr).SaveNode2File(m_ahdName, m_configNodeName)

            ' update output features value
            gpOutVarParam.Value.SetAsText(outPath + "\" + pOutFeaName)

        Catch ex As Exception
            ' Failures from any step, including the geoprocessing calls, are reported as one error
            ' with the full exception text.
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every exit, including the early Exit Sub paths, so the add-to-map setting is
            ' always restored.
            m_geoProcessor.AddOutputsToMap = bAddToDisplay
        End Try
    End Sub

#End Region

End Class
