' Implements a geoprocessing tool that builds a catchment raster from a flow direction raster and
' a link raster. ParameterInfo defines three parameters at fixed positions 0, 1 and 2. When
' m_iInitTool is 0 it takes their defaults from the project configuration loaded through the
' program manager; otherwise it uses bare grid layers and caches that array. Validate runs
' UpdateParameters, which switches the tool to configuration mode and fills empty values, and then
' the framework's internal validation. Execute fills missing inputs from the configuration,
' resolves all three values to configured layers, runs ArcHydroOp.CatchmentGridDelineation and can
' add the result to the map.
Imports System.Reflection
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils

''' <summary>
''' The geoprocessing framework calls these IGPFunction2 members on one instance, so state set in
''' ParameterInfo and UpdateParameters is read again in Validate and Execute.
''' </summary>
Public Class AHCatchmentDelineation
    Implements IGPFunction2
    'set the GUID
    Public Const ClassId As String = "ba2ba17c-6b54-49f4-bd37-6f2cf452593c"
    Public Const InterfaceId As String = "977ccbed-9f97-449f-9f1e-dcaee204bead"
    Public Const EventsId As String = "9cea3346-eaca-41a5-9287-a03bf877b0e7"

    Private m_metaDataFile As String = "CatchmentGridDelineation_archydro.xml"
    ''' <summary>
    ''' Declared Long but returned through the Integer HelpContext property; 60030004 fits within
    ''' the Integer range, so the narrowing conversion succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60030004
   
    ' Member variables 
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Starts as the parameter definitions from ParameterInfo; after the first UpdateParameters it
    ''' holds the caller's live value array, which InternalValidate then checks in Validate and
    ''' Execute.
    ''' </summary>
    Private m_parameters As IArray  ' in Toolbox Main Menu
    ''' <summary>
    ''' Program manager that holds the loaded configuration and the map; it is fetched again in
    ''' Execute.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Full path of the configuration XML; it is set only when no program manager was found in the
    ''' map.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Read only for its OverwriteOutput and AddOutputsToMap settings in Execute.
    ''' </summary>
    Private m_geoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Positions of the parameters inside the arrays; ParameterInfo sets them to 2, 0 and 1, and
    ''' UpdateParameters depends on that having happened first.
    ''' </summary>
    Private m_catIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_linkIndex As Integer
    ''' <summary>
    ''' -9999 selects the bare-layer path in ParameterInfo; UpdateParameters sets it to 0 on its
    ''' first call, and the value stays 0 afterwards.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache for the bare-layer parameter array, so that path builds it only once.
    ''' </summary>
    Private m_parametersInit As IArray ' in ArcMap Toolbox
#Region "Function members"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match the name that FullName passes to the function factory.
            Return "CatchmentGridDelineation"
        End Get
    End Property
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Catchment Grid Delineation"
        End Get
    End Property
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' The name object comes from the tool's own factory, looked up by the same string that
            ' Name returns.
            Dim nameObject As ESRI.ArcGIS.esriSystem.IName = _
            CType(New AHGPFunctionFactory, IGPFunctionFactory).GetFunctionName("CatchmentGridDelineation")
            Return nameObject
        End Get
    End Property
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No parameter gets a custom renderer.
        Return Nothing
    End Function
    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Reports licensed every time; the Spatial Analyst check happens inside Execute.
        Return True
    End Function
    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property
    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Nothing means no custom dialog class is supplied.
            Return Nothing
        End Get
    End Property
    ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Configuration mode: the program manager comes from the current map when one is
                ' there; otherwise the configuration XML is loaded from the application path, and
                ' LoadXml returns the node name used in later lookups.
                If m_iInitTool = 0 Then ' init from archydro toolbar
                    'Get the utility object
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilities
                    End If
                    'Get the program manager class 
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = String.Concat(ApConfig.AppPath, "ArcHydroTools.xml")
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' The project name is read from the map element so that layer lookups are
                        ' scoped to this map.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else ' init from arctooubox in ArcMap 
                    ' Bare-layer mode returns the cached array, but the Finally block below still
                    ' runs its forced collection.
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If


                ' The order of the Add calls fixes the indexes 0, 1 and 2 that Execute and
                ' UpdateParameters read by position.
                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                'Parameters:
                Dim inParameter As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim outParameter As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim strName As String
                Dim pLayer As ApLayer

                'Define input parameter 1 - input flow direction grid
                If m_iInitTool = 0 Then ' init from archydro toolbar
                    ' In configuration mode the layer definition comes from the project settings
                    ' for the tag; in the other branch a plain grid layer carrying only the tag is
                    ' built.
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strName)
                Else
                    pLayer = New ApLayer
                    pLayer.TagName = "FlowDirGrid"
                    pLayer.LayerType = ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.GRID_DT
                End If
                ' Inputs get an empty default name; only the output below receives strName.
                inParameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "Input_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(inParameter)
                m_flowDirIndex = 0

                'add link grid parameter 
                If m_iInitTool = 0 Then ' init from archydro toolbar
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LinkGrid", strName)
                Else
                    pLayer = New ApLayer
                    pLayer.TagName = "LinkGrid"
                    pLayer.LayerType = ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.GRID_DT
                End If
                inParameter = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "Input_Link_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(inParameter)
                m_linkIndex = 1

                'add catchment grid as the output 
                If m_iInitTool = 0 Then ' init from archydro toolbar
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", strName)
                Else
                    pLayer = New ApLayer
                    pLayer.TagName = "CatchmentGrid"
                    pLayer.LayerType = ESRI.PRIREFEN.ApFramework.ApLayer.ApLayerType.GRID_DT
                End If
                ' strName is the value left after the CatchmentGrid lookup; in the bare-layer
                ' branch no lookup runs, so it is still unassigned.
                outParameter = ApConfigGP.GetGPParameterFromApLayer(strName, pLayer, "Output_Catchment_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(outParameter)
                m_catIndex = 2

                ' Only the bare-layer array is cached; configuration mode rebuilds it on every
                ' call so it follows the current map's settings.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameters
                End If

                Return parameters
            Catch ex As Exception
                ' After an exception the getter ends without a Return and yields Nothing, so
                ' callers can receive Nothing.
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' A full collection and a wait for finalizers run on every call, whatever path the
                ' getter took.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Order: make sure definitions exist, optionally update the values, validate them against
    ''' m_parameters, then let UpdateMessages adjust the result.
    ''' </summary>
    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        'Called whenever some parameter has changed to determine whether the tool is in a valid state to run. 
        Try
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            If (updateValues = True) Then
                ' When this runs, m_parameters becomes paramvalues, so the InternalValidate call
                ' below compares the values array against itself.
                UpdateParameters(paramvalues, envMgr)
            End If

            If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilities
            'Call InternalValidate, which calls UpdateMessages and checks the schema. 
            ' If InternalValidate finds errors it adds them to the messages and the tool is invalid (won't run)
            Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMsgs)
            Return validateMsgs
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessages
            ' Any exception becomes a single error with code 2, so the tool reports itself as
            ' invalid instead of throwing.
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function
    ''' <summary>
    ''' Execute the actual geoprocessing operation
    ''' </summary>
    ''' <param name="paramValues"></param>
    ''' <param name="trackcancel"></param>
    ''' <param name="envMgr"></param>
    ''' <param name="message"></param>
    Public Sub Execute(ByVal paramValues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            'Local variables
            Dim errString As String
            Dim gpMsg As IGPMessages
            Dim needOutput As Boolean
            Dim pParam As IGPParameter
            Dim pGpValue As IGPValue
            Dim pGpValDir As IGPValue
            Dim pApLayer As ApLayer
            Dim strName As String
            'check a spatial analyst licence
            RasterHelper.CheckSpatialAnalystLicense(errString)
            If errString <> "" Then
                message.AddError(2, errString)
                Return
            End If

            gpMsg = m_gpUtilities.InternalValidate(m_parameters, paramValues, False, False, envMgr)

            ' needOutput here only marks that validation must run again before the final checks.
            If gpMsg.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' Errors cannot be fixed in Execute 
                needOutput = True
            End If
            ' The program manager is fetched again because ParameterInfo may have taken the
            ' bare-layer path and never loaded one.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = String.Concat(ApConfig.AppPath, "ArcHydroTools.xml")
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            ' The message indexes match the parameter positions; an invalid flow direction value
            ' is replaced with the layer configured under FlowDirGrid.
            If gpMsg.GetMessage(0).IsError Then
                ' flow direction grid is null
                pParam = paramValues.Element(0)
                m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strName)
                pGpValue = ApConfigGP.GPValueFromApLayer(strName, pApLayer)
                m_gpUtilities.PackGPValue(pGpValue, pParam)
                needOutput = True
            End If
            If gpMsg.GetMessage(1).IsError Then
                ' link grid is null
                pParam = paramValues.Element(1)
                m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LinkGrid", strName)
                pGpValue = ApConfigGP.GPValueFromApLayer(strName, pApLayer)
                m_gpUtilities.PackGPValue(pGpValue, pParam)
                needOutput = True
            End If
            ' Revalidation runs only if the first pass had an error or an input was replaced.
            If needOutput Then
                gpMsg = m_gpUtilities.InternalValidate(m_parameters, paramValues, False, False, envMgr)
            End If
            ' needOutput is reused from here on to mean "stop after reporting errors".
            needOutput = False
            If gpMsg.GetMessage(0).IsError() Then
                message.AddError(2, "Input_Flow_Direction_Raster not defined properly.")
                needOutput = True
            End If

            If gpMsg.GetMessage(1).IsError() Then
                message.AddError(2, "Input_Link_Raster not defined properly.")
                needOutput = True
            End If
            ' The output is never filled from the configuration, so an invalid output always ends
            ' the run.
            If gpMsg.GetMessage(2).IsError() Then
                message.AddError(2, "Output_Catchment_Raster not defined properly.")
                needOutput = True
            End If
            If needOutput Then
                Return
            End If

            pParam = paramValues.Element(0)
            pGpValDir = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramValues.Element(1)
            pGpValue = m_gpUtilities.UnpackGPValue(pParam)
            Dim pGPValue3 As IGPParameter
            Dim pGpValOut As IGPValue
            pGPValue3 = paramValues.Element(2)
            pGpValOut = m_gpUtilities.UnpackGPValue(pGPValue3)
            ' The hashtable links each layer tag to its parameter value, so
            ' GetApLayersByGPValueCollection can match the values to the configured layers.
            Dim htParamNames As New Hashtable
            Dim apLayers As New ApLayers
            ' Both inputs are created with the True flag, and the output with False.
            pApLayer = apLayers.Create("FlowDirGrid", True)
            apLayers.Add(pApLayer, pApLayer.TagName)
            htParamNames.Add(pApLayer.TagName, pGpValDir)
            pApLayer = apLayers.Create("LinkGrid", True)
            apLayers.Add(pApLayer, pApLayer.TagName)
            htParamNames.Add(pApLayer.TagName, pGpValue)
            ' The output is declared as a grid created as a copy of a raster.
            pApLayer = apLayers.Create("CatchmentGrid", False, ApLayer.ApLayerType.GRID_DT, ApLayer.ApLayerCreation.APL_CRE_COPY_OF_RASTER)
            apLayers.Add(pApLayer, pApLayer.TagName)
            htParamNames.Add(pApLayer.TagName, pGpValOut)
            Dim newApLayers As ApLayers
            ' A non-empty errString means the values could not be resolved to layers; nothing has
            ' been written yet.
            newApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, htParamNames, errString)
            If errString <> "" Then
                message.AddError(2, errString)
                Return
            End If
            ' An existing output is deleted only when overwrite is enabled; otherwise it is left
            ' in place for the operation to handle.
            If m_geoProcessor.OverwriteOutput AndAlso m_gpUtilities.Exists(pGpValOut) Then
                m_gpUtilities.Delete(pGpValOut)
            End If
            ' The delineation itself; its errors come back through errString and message.
            ArcHydroOp.CatchmentGridDelineation(newApLayers, trackcancel, message, errString)
            If errString <> "" Then
                message.AddError(2, errString)
                Return
            End If
            pApLayer = newApLayers.GetApLayerByTagName("CatchmentGrid")
            ' bug #551, add product to Arc Map
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then
                ' A raster layer value is built from the layer's full data path, which may differ
                ' from the path the user typed.
                pGpValOut = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New GPRasterLayerType, _
                                                               esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(pGpValOut, pGPValue3)
                m_gpUtilities.AddToMap(pGpValOut, pApLayer.Name, False, Nothing)
                ' The output parameter text is set to the path actually written, so later steps
                ' see the real location.
                pGPValue3.Value.SetAsText(pApLayer.FullDataPathFC)
            End If

        Catch ex As Exception
            ' Any unexpected exception is reported as an error with its full text, including the
            ' stack trace.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' These members have no Implements clause, so the framework does not reach the class through
    ''' them; each returns a fixed empty value.
    ''' </summary>
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get
            Return Nothing
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        ' incomplete definition 
    End Sub

    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Nothing
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        ' incomplete definition
        Return Nothing
    End Function

    Private ReadOnly Property HelpContext1() As Integer
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns False, while the implemented IsLicensed returns True.
    ''' </summary>
    Public Function IsLicensed1() As Boolean
        Return False
    End Function

    Private ReadOnly Property MetadataFile1() As String
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As IArray
        Get
            Return Nothing
        End Get
    End Property


#End Region
#Region "Messaging functions"
    ''' <summary>
    ''' Adds no messages of its own; with or without errors the incoming messages are left
    ''' unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If Messages.IsError Then Return
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on Validate when updateValues is True.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try

            Dim fromGpValue As IGPValue
            Dim pGpValue As IGPValue
            Dim pParam As IGPParameter
            Dim i As Integer
            ' On the first call the tool switches to configuration mode, rebuilds the definitions
            ' from the project settings and copies their defaults into empty values.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                m_parameters = ParameterInfo
                If Not m_parameters Is Nothing Then
                    ' Assumes paramvalues has at least as many elements as the definitions, which
                    ' is three.
                    For i = 0 To m_parameters.Count - 1
                        pParam = CType(paramvalues.Element(i), IGPParameter)
                        pGpValue = m_gpUtilities.UnpackGPValue(pParam)
                        ' Parameters that already have a value are skipped. Later empty
                        ' parameters still receive their defaults.
                        If pGpValue.GetAsText <> "" Then
                            Continue For
                        End If
                        pParam = CType(m_parameters.Element(i), IGPParameter)
                        fromGpValue = m_gpUtilities.UnpackGPValue(pParam)
                        pGpValue.SetAsText(fromGpValue.GetAsText)
                        m_gpUtilities.PackGPValue(pGpValue, paramvalues.Element(i))
                    Next
                End If

            End If

            ' From here on m_parameters is the caller's value array.
            m_parameters = paramvalues
            ' bug #523, #551, #533, 
            ' add output to Arc Map Arc Catalog 
            ' set data type definition
            pParam = CType(paramvalues.Element(m_linkIndex), IGPParameter)
            fromGpValue = m_gpUtilities.UnpackGPValue(pParam)
            If Not fromGpValue.IsEmpty Then
                Dim toGpParam As IGPParameter
                toGpParam = CType(paramvalues.Element(m_catIndex), IGPParameter)
                Dim toGPValue As IGPValue
                toGPValue = m_gpUtilities.UnpackGPValue(toGpParam)
                ' The output value is updated from the link value and the environment, then packed
                ' back so the change reaches the parameter.
                ApConfigGP.UpdateOutputProperties(pEnvMgr, fromGpValue, toGPValue)
                m_gpUtilities.PackGPValue(toGPValue, toGpParam)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Not an IGPFunction2 member; it always returns Nothing.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Nothing
    End Function
#End Region
    

  
End Class
