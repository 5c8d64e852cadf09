' Geoprocessing tool that builds 3D line features from 2D line features and a raw DEM raster, with
' the Arc Hydro library call Construct3DLine doing the work. ParameterInfo defines three
' parameters: the 2D lines, the DEM and the output 3D lines, and records each one's position in an
' index field. Validate caches those definitions, lets UpdateParameters derive the output from the
' input, and runs the framework's internal validation. Execute validates again and fills missing
' inputs with the project's configured default layers. It then maps each layer tag to its
' parameter value, resolves the tags to real layers, runs the construction, and can add the result
' to the map. m_gpUtilities and m_parameters are set only in ParameterInfo, Validate and
' UpdateParameters, and Execute uses them without a null check.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.WshpTools
Public Class AHConstruct3DLine : Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    Private m_metaDataFile As String = "Construct3DLine_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext, which narrows this Long to Integer; the value fits in an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60100005

    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute call it directly, so ParameterInfo
    ''' must already have run.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Set from ParameterInfo on the first Validate, then replaced by the live values whenever
    ''' UpdateParameters runs; Execute validates against whatever it holds at that moment.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Program manager, config node name and project name are refreshed at the start of both
    ''' ParameterInfo and Execute; m_ahProjName changes only when a manager is already attached to
    ''' the map.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Read only for its AddOutputsToMap setting when Execute decides whether to add the output to
    ''' the map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor()
    
    ''' <summary>
    ''' Positions in the parameter array, fixed at 0, 2 and 1 by ParameterInfo. Execute's
    ''' GetMessage(0), GetMessage(1) and GetMessage(2) checks depend on this same order.
    ''' </summary>
    Private m_line2dIndex As Integer
    Private m_line3dIndex As Integer
    Private m_rawDEMindex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "Construct3DLine"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Construct 3D Line"
        End Get
    End Property
    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Asks the toolbox factory for the function name that matches Name, so the tool can be
            ' found again by that key.
            Dim aGPFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(aGPFactory.GetFunctionName("Construct3DLine"), IName)
        End Get
    End Property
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
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' The utilities object is built once and reused, because every later call depends
                ' on it.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Prefer the program manager already attached to the map. Otherwise load the
                ' configuration XML from the application path, and LoadXml returns the config node
                ' name used for every layer lookup below.
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The map element name acts as the project name, so layer defaults are looked
                    ' up per project.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim aParams As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim aLayer As ApLayer
                Dim parameter0 As IGPParameterEdit3 = New GPParameter
                Dim parameter1 As IGPParameterEdit3 = New GPParameter

                'in_line2d_features 0
                Dim label As String
                ' Looks up the configured "Line2D" layer to use as this parameter's default. The
                ' inputs are given an empty label; only the output parameter receives the label
                ' variable that is passed through GetApLayer.
                aLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line2D", label, True, ApLayer.ApLayerType.INPUTLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                parameter0 = GetGPParameterFromApLayer("", aLayer, "in_line2d_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                aParams.Add(parameter0)
                ' Each index is assigned right after its Add, so it always equals that parameter's
                ' position in aParams.
                m_line2dIndex = 0

                '1 in_rawdem_raster 
                aLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", label, True, ApLayer.ApLayerType.INPUTLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                parameter0 = GetGPParameterFromApLayer("", aLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                aParams.Add(parameter0)
                m_rawDEMindex = 1

                ' out_line3d_features 2
                aLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3D", label, True, ApLayer.ApLayerType.INPUTLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                ' The output parameter reuses parameter1 and receives label as its first argument,
                ' unlike the two inputs.
                parameter1 = GetGPParameterFromApLayer(label, aLayer, "out_line3d_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                aParams.Add(parameter1)
                m_line3dIndex = 2

                Return aParams
            Catch ex As Exception
                Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on success and failure alike, forcing a collection and waiting for
                ' finalizers before the property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Builds the definitions only once; later calls reuse the cached array.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            If (updateValues) Then
                ' UpdateParameters runs before InternalValidate, so the messages reflect output
                ' properties already derived from the input. It also overwrites m_parameters with
                ' paramvalues.
                UpdateParameters(paramvalues, envMgr)
            End If

            ' InternalValidate returns one message per parameter, in parameter order; Execute
            ' relies on that order when it indexes messages.
            Dim aMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, aMessages)

            Return aMessages
        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Any exception becomes a fresh message set holding a single error with code 2 and the
            ' exception text.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' First pass. Here bError means "values were changed, validate again" rather than
            ' "fail".
            Dim aMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim bError As Boolean
            If (aMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                bError = True
            End If

            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'It is possible the primary parameters are not set or defined. In this case
            'we want to set them and re-validate.
            Dim label As String
            Dim aLayer As ApLayer
            Dim parameter As IGPParameter
            Dim aGPValue As IGPValue
            'input Line2D
            If (aMessages.GetMessage(0).IsError()) Then
                parameter = paramvalues.Element(m_line2dIndex)
                ' The unpacked value is discarded; the parameter is overwritten by PackGPValue
                ' below.
                m_gpUtilities.UnpackGPValue(parameter)
                aLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line2D", label, True, ApLayer.ApLayerType.INPUTLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                aGPValue = GPValueFromApLayer(label, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aGPValue, parameter)
                bError = True
            End If

            'input RawDEM
            If (aMessages.GetMessage(1).IsError()) Then
                parameter = paramvalues.Element(m_rawDEMindex)
                m_gpUtilities.UnpackGPValue(parameter)
                aLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", label, True, ApLayer.ApLayerType.INPUTLayer, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.None, ApLayer.ApHas.None, Nothing)
                aGPValue = GPValueFromApLayer(label, aLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(aGPValue, parameter)
                bError = True
            End If


            'only if we set new values on the parameters should we re-validate.
            If (bError) Then
                aMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            'Check input parameter messages 
            'now really make sure the parameters are valid
            bError = False
            If (aMessages.GetMessage(0).IsError()) Then
                message.AddError(2, "in_line2d_features not defined properly.")
                bError = True
            End If

            'Check input parameter messages 
            'now really make sure the parameters are valid
            If (aMessages.GetMessage(1).IsError()) Then
                message.AddError(2, "in_rawdem_raster not defined properly.")
                bError = True
            End If

            'Check output parameter messages
            If (aMessages.GetMessage(2).IsError()) Then
                message.AddError(2, "out_line3d_features not defined properly.")
                bError = True
            End If

            'if the input parameters are bad, let's get out of here.
            If (bError) Then
                ' Returning with errors already added to message leaves the tool failed without
                ' running the construction.
                Return
            End If

            'Perform the function here
            Dim spatialRef As ISpatialReference
            Dim in_Line2d As IGPValue
            Dim in_RawDem As IGPValue
            Dim out_Line3d As IGPValue
            Dim param As IGPParameter
            Dim sErrMsg As String

            param = paramvalues.Element(m_line2dIndex)
            in_Line2d = m_gpUtilities.UnpackGPValue(param)
            ' The input line dataset's spatial reference is handed to layer resolution below. The
            ' value must support IDEGeoDataset, or the cast throws and the Catch reports it.
            spatialRef = CType(in_Line2d, IDEGeoDataset).SpatialReference

            param = paramvalues.Element(m_rawDEMindex)
            in_RawDem = m_gpUtilities.UnpackGPValue(param)

            param = paramvalues.Element(m_line3dIndex)
            out_Line3d = m_gpUtilities.UnpackGPValue(param)
           
            ' apLayerGPVDict links each layer tag to its parameter value, while layerDefs carries
            ' the layer definitions and required fields. Both are keyed by the same TagName.
            Dim apLayerGPVDict As Hashtable = New Hashtable
            Dim layerDefs As ApLayers = New ApLayers
            'add inputs Line2d
            aLayer = layerDefs.Create("Line2D", True)
            Dim aFields As ApFields = aLayer.Fields
            ' Resolution requires a HYDROID field on the input lines.
            Dim aField As ApField = aFields.Create("HYDROID", ApField.ApFieldMustExist.MustExist)
            aFields.Add(aField, aField.TagName)
            layerDefs.Add(aLayer, aLayer.TagName)
            apLayerGPVDict.Add(aLayer.TagName, in_Line2d)

            'add inputs RawDem
            aLayer = layerDefs.Create("RawDEM", True)
            layerDefs.Add(aLayer, aLayer.TagName)
            apLayerGPVDict.Add(aLayer.TagName, in_RawDem)

            'add Line3D, the output 
            aLayer = layerDefs.Create("Line3D", False, ApLayer.ApLayerType.ITEMLayer, ApLayer.ApLayerCreation.Create)
            aFields = aLayer.Fields
            aField = aFields.Create("LINE2DID", ApField.ApFieldMustExist.RequireMustCreate)
            aFields.Add(aField, aField.TagName)
            layerDefs.Add(aLayer, aLayer.TagName)
            apLayerGPVDict.Add(aLayer.TagName, out_Line3d)

            ' Turns the definitions and values into concrete layers. Failure is signalled by a
            ' non-empty sErrMsg rather than by an exception, so both results are checked with
            ' sErrMsg <> "".
            Dim aLayers As ApLayers = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layerDefs, apLayerGPVDict, sErrMsg, spatialRef, "", False)
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Return
            End If

            ' Taken before the construction runs because its data path and name are needed
            ' afterwards to add the output to the map.
            Dim line3DLayer As ApLayer = aLayers.GetApLayerByTagName("Line3D")
            ' Works on the resolved layers and writes into the Line3D layer. It reports progress
            ' through message and failure through sErrMsg.
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.Construct3DLine(aLayers, ApConfig.AppDebugLevel, trackcancel, message, sErrMsg)
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Return
            End If

            'output AddLine3D
            If (m_gpUtilities.CanAddToMap() AndAlso m_geoProcessor.AddOutputsToMap) Then
                ' param still points at the output element set just before out_Line3d was
                ' unpacked, so the new feature layer value replaces the output parameter.
                out_Line3d = m_gpUtilities.CreateParameterValue(line3DLayer.FullDataPathFC, New GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(out_Line3d, param)
                m_gpUtilities.AddToMap(out_Line3d, line3DLayer.Name, False, Nothing)
                'apply symbology layer to the added output
                ApplySymbology(m_apProgMgr, line3DLayer)
                param.Value.SetAsText(line3DLayer.FullDataPathFC)
            End If
        Catch ex As Exception
            ' Any exception is reported as an error holding the full exception text, including its
            ' stack trace.
            message.AddError(2, ex.ToString())
        End Try
    End Sub

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    ''' <summary>
    ''' Leaves Messages unchanged, so Validate returns the internal validation messages as they are.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
          
            ' The cast and IsError read do not modify Messages; if the cast fails, the exception
            ' is only logged.
            Dim [error] As Boolean = CType(Messages, IGPMessage).IsError

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Called from Validate when updateValues is set. It stores the live values and refreshes the
    ''' output from the 2D line input.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            'Perform any param initialization after the call to UnpackGPValues.

            Dim param As IGPParameter = paramvalues.Element(m_line2dIndex)
            Dim in_Line2dName As IGPValue = m_gpUtilities.UnpackGPValue(param)
            ' An empty 2D line input leaves the output untouched. Once a line layer is chosen,
            ' UpdateOutputProperties derives the output value from it, and the result is packed
            ' back into the output element.
            If Not in_Line2dName.IsEmpty Then
                param = paramvalues.Element(m_line3dIndex)
                Dim out_Line3dName As IGPValue = m_gpUtilities.UnpackGPValue(param)
                UpdateOutputProperties(pEnvMgr, in_Line2dName, out_Line3dName)
                m_gpUtilities.PackGPValue(out_Line3dName, param)
            End If

        Catch ex As Exception
            Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function

    Function IsLicensed1() As Boolean

    End Function

    Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function

    ''' <summary>
    ''' None of these private getters is linked to the interface by Implements, so callers are
    ''' served by the public members above. Each getter returns its type's default value.
    ''' </summary>
    Private ReadOnly Property IGPFunction2_DialogCLSID() As UID
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_DisplayName() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_FullName() As IName
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpContext() As Integer
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_HelpFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_MetadataFile() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_Name() As String
        Get
        End Get
    End Property

    Private ReadOnly Property IGPFunction2_ParameterInfo() As IArray
        Get
        End Get
    End Property
End Class
