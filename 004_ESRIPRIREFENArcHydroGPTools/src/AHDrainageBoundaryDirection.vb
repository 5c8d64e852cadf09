Option Explicit On
Imports System
Imports System.Reflection
Imports System.Collections
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Geoprocessing tool that matches the four drainage inputs to the project configuration and runs
''' the drainage boundary direction operation. ParameterInfo must run before UpdateParameters or
''' Execute, because it is where the parameter indices get their values.
''' </summary>
Public Class AHDrainageBoundaryDirection
    Implements IGPFunction2

    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Private m_gpUtilities As IGPUtilities2
    Private m_parameters As IArray
    Private m_metaDataFile As String
    Private m_helpContextID As Long
    ' Add Variables for Ap framework
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ' Define parameter index
    Private m_drainageAreaIndex As Integer
    ''' <summary>
    ''' These indices are set only while ParameterInfo builds its array. They must match the order
    ''' of the Add calls there: 0 boundary, 1 connections, 2 links, 3 areas, 4 output.
    ''' UpdateParameters and Execute read parameters by these indices.
    ''' </summary>
    Private m_drainagBoundaryIndex As Integer
    Private m_drainConnIndex As Integer
    Private m_preferentialPathIndex As Integer
    Private m_outputIndex As Integer

    '<summary>
    ' Class constructor function 
    '</summary>
    '<remarks></remarks>
    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
        m_metaDataFile = "DrainageBoundaryDirection_archydro.xml"
        ' Held as Long but returned through an Integer property. 60080203 is below 2,147,483,647,
        ' so the narrowing conversion keeps the value.
        m_helpContextID = 60080203
    End Sub
    '<summary>
    ' This is internal function name to referecne with the tookbox
    '</summary>
    '<remarks></remarks>
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must equal the name passed to GetFunctionName in FullName, so the factory name and
            ' this name agree.
            Return "DrainageBoundaryDirection"
        End Get
    End Property
    '<summary>
    ' Display name for Tool Dialog box
    '</summary>
    '<remarks></remarks>
    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Drainage Boundary Direction"
        End Get
    End Property
    '<summary>
    ' Fullname of Python name
    '</summary>
    '<remarks></remarks>
    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryName As IGPFunctionFactory
            factoryName = New AHGPFunctionFactory
            Return CType(factoryName.GetFunctionName("DrainageBoundaryDirection"), ESRI.ArcGIS.esriSystem.IName)
        End Get
    End Property

    '<summary>
    ' GIS renderer
    '</summary>
    '<remarks></remarks>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function
    '<summary>
    ' Help context
    '</summary>
    '<remarks></remarks>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property
    '<summary>
    ' Help File
    '</summary>
    '<remarks></remarks>
    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    '<summary>
    ' Whether License works
    '</summary>
    '<remarks></remarks>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Always reports licensed; no license check is made for this tool.
        Return True
    End Function
    '<summary>
    ' Get Metadata
    '</summary>
    '<remarks></remarks>
    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    '<summary>
    '  Open GUI dialog
    '</summary>
    '<remarks></remarks>
    ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property
    '<summary>
    ' Create parameter info
    '</summary>
    '<remarks></remarks>
    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                ' Initialize AH configuration
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is only refreshed when the manager comes from the map.
                    ' After loading from the file it keeps whatever value it had before.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim pParams As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim pGPParam, pGPParam2 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                Dim ptype As String ' returned from Apconfig function calls
                pGPParam = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                pGPParam2 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                ' Define Drainage Boundary
                Dim pALayer As ApFramework.ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageBoundary", ptype, True, ApFramework.ApLayer.ApLayerType.APPLAYER, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, 0, 0, Nothing)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pALayer, "in_drainageboundary_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParams.Add(pGPParam)
                ' Each index is recorded right after its Add, so it equals that element's position
                ' in pParams.
                m_drainagBoundaryIndex = 0
                ' Define DrainConn
                pALayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainConn", ptype, True, ApFramework.ApLayer.ApLayerType.APPLAYER, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, 0, 0, Nothing)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pALayer, "in_drainconn_table", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParams.Add(pGPParam)
                m_drainConnIndex = 1
                ' Define Preferential Path
                pALayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "PreferentialLink", ptype, True, ApFramework.ApLayer.ApLayerType.APPLAYER, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, 0, 0, Nothing)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pALayer, "in_preferentiallink_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParams.Add(pGPParam)
                m_preferentialPathIndex = 2
                ' Define Drainage Area
                pALayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", ptype, True, ApFramework.ApLayer.ApLayerType.APPLAYER, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, 0, 0, Nothing)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pALayer, "in_drainage_area_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParams.Add(pGPParam)
                m_drainageAreaIndex = 3
                ' out_featureclass as output
                pGPParam2 = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                pParams.Add(pGPParam2)
                m_outputIndex = 4
                Return pParams
            Catch ex As Exception
                ' On failure the error is logged and the property yields Nothing instead of a
                ' parameter array.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on both the return and the error path, so that COM objects created here
                ' through interop are finalized before the property returns.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
    '<summary>
    ' Before the tool is executed, this performs basic validation of the
    ' parameters. This method is typically used to invoke each parameter's ipGPParamter.Validate
    ' method to perform basic parameter validation. In some cases, it is necessary
    ' to perform more complex validation on a set of input to Messages the tool will
    ' correctly execute.
    '</summary>
    '<remarks></remarks>
    Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                      ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' ParameterInfo runs here on the first validation, which also sets the indices used by
            ' UpdateParameters just below.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim pGPMessages As IGPMessages
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pGPMessages)
            Return pGPMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim pErrMessages As IGPMessages = New GPMessagesClass
            pErrMessages.AddError(2, ex.ToString)
            Return pErrMessages
        End Try
    End Function
    '<summary>
    ' This can be used, for example, to add or modify parameters in the ParameterInfo
    ' array, provide default values, etc.This is called whenever any tool argument is changed.
    ' This method is used to modify the values or properties of parameters. When the tool dialog box is open, the method is invoked when one of the parameters is modified.
    '</summary>
    '<remarks></remarks>
    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Keeping the latest values means Execute validates against what the dialog last held,
            ' not the bare parameter definitions.
            m_parameters = paramvalues
            Dim pInDFParam As IGPParameter = paramvalues.Element(m_drainagBoundaryIndex)
            Dim pOutDFParam As IGPParameter = paramvalues.Element(m_outputIndex)
            ' The derived output follows the drainage boundary input at index 0, not any of the
            ' other inputs.
            ApConfigGP.UpdateOutputDETableWithInput(pInDFParam, pOutDFParam)
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    '<summary>
    ' After the Validate method is invoked on each parameter, this method is called
    ' to perform additional tool validation. While all parameters have been checked, 
    ' they have been checked separately. This method is typically used to invoke
    ' each parameter's Validate method to check parameter values against one another.
    '</summary>
    '<remarks></remarks>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Nothing is added when validation already reported errors; otherwise the messages
            ' pass through unchanged.
            If Messages.IsError Then Return
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub
    '<summary>
    ' This method contains the main processing code for this geoprocessing tool
    '</summary>
    '<remarks></remarks>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
        ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim errMessage As String

            Dim pGPMessages As IGPMessages
            ' Uses the m_parameters left by Validate or UpdateParameters; Execute does not rebuild
            ' it.
            pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim iSeverity As Integer
            iSeverity = pGPMessages.MaxSeverity

            ' Initialize AH configuration
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim pDebugLevel As Integer
            pDebugLevel = ApConfigBasic.ProgDebugLevel

            ' get parameters and assign values for debugging
            Dim vaDrainArea As IGPValue
            Dim pGPParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            pGPParam = paramvalues.Element(m_drainageAreaIndex)
            vaDrainArea = m_gpUtilities.UnpackGPValue(pGPParam)
            Dim vaDrainBoundary As IGPValue
            Dim pGPParam1 As ESRI.ArcGIS.Geoprocessing.IGPParameter
            pGPParam1 = paramvalues.Element(m_drainagBoundaryIndex)
            vaDrainBoundary = m_gpUtilities.UnpackGPValue(pGPParam1)
            Dim vaDrainConn As IGPValue
            Dim pGPParam2 As ESRI.ArcGIS.Geoprocessing.IGPParameter
            pGPParam2 = paramvalues.Element(m_drainConnIndex)
            vaDrainConn = m_gpUtilities.UnpackGPValue(pGPParam2)
            Dim vaPreferentialLink As IGPValue
            Dim pGPParam3 As ESRI.ArcGIS.Geoprocessing.IGPParameter
            pGPParam3 = paramvalues.Element(m_preferentialPathIndex)
            vaPreferentialLink = m_gpUtilities.UnpackGPValue(pGPParam3)

            ' Now we have all GIS information. need to match them with the required data in the AH Framework.
            Dim pGPValues As New System.Collections.Hashtable
            Dim pALayers As New ApFramework.ApLayers
            ' create ApLayer in ApLayers and assign data based on configuration file in UID or GDB WKS or UIDWKS etc
            Dim pApLayer As ApFramework.ApLayer = pALayers.Create("DrainageArea", True)
            Dim pApFields As ApFields = pApLayer.Fields
            ' The DrainageArea should have a HydroID field to link with DrainageBoundary. Linkincludes HydroID1 and HydroID2.
            Dim pApField As ApFramework.ApField = pApFields.Create("HYDROID", ApFramework.ApField.ApFieldMustExist.True)
            pApFields.Add(pApField, pApField.TagName)
            ' Now ApLayer has all information we need. Add it to the Alayersb
            pALayers.Add(pApLayer, pApLayer.TagName)
            pGPValues.Add(pApLayer.TagName, vaDrainArea)

            pApLayer = pALayers.Create("DrainageBoundary", True)
            pApFields = pApLayer.Fields
            ' The DrainageBoundary should have a HydroID field.
            pApField = pApFields.Create("HYDROID", ApFramework.ApField.ApFieldMustExist.True)
            pApFields.Add(pApField, pApField.TagName)
            ' Now ApLayer has all information we need. Add it to the Alayersb
            pALayers.Add(pApLayer, pApLayer.TagName)
            pGPValues.Add(pApLayer.TagName, vaDrainBoundary)

            pApLayer = pALayers.Create("DrainConn", True)
            pApFields = pApLayer.Fields
            ' The DrainageConn should Featuresp, Two directions by design.  
            pApField = pApFields.Create("FEATUREID", ApFramework.ApField.ApFieldMustExist.True)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FEATUREID1", ApFramework.ApField.ApFieldMustExist.True)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FEATUREID2", ApFramework.ApField.ApFieldMustExist.True)
            pApFields.Add(pApField, pApField.TagName)
            ' Now ApLayer has all information we need. Add it to the Alayersb
            pALayers.Add(pApLayer, pApLayer.TagName)
            pGPValues.Add(pApLayer.TagName, vaDrainConn)

            pApLayer = pALayers.Create("PreferentialLink", True)
            ' No need to define fields if the Gpvalues exist
            pALayers.Add(pApLayer, pApLayer.TagName)
            pGPValues.Add(pApLayer.TagName, vaPreferentialLink)

            Dim pFeatLyrs As ApFramework.ApLayers
            ' The layers returned here, not pALayers, carry the data the operation works on. If
            ' matching fails, the tool returns before the operation runs.
            pFeatLyrs = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pALayers, pGPValues, errMessage, Nothing, "", False)
            ' errMessage starts as Nothing, and VB compares Nothing as equal to "", so a call that
            ' never sets it counts as success.
            If errMessage <> "" Then
                message.AddError(2, errMessage)
                Return
            End If
            ' Get parameters from GUI and assign them to Arguments
            ApHydro.ArcHydroOp.DrainageBoundaryDirection(pFeatLyrs, ApFramework.ApConfigBasic.ProgDebugLevel, trackcancel, message, errMessage)
            If errMessage <> "" Then
                message.AddError(2, errMessage)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' The error is also added to the tool messages, so the run reports failure instead of
            ' only logging it.
            message.AddError(2, ex.ToString)
        End Try
    End Sub

End Class
