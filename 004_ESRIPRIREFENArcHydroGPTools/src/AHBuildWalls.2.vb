' Builds a walled DEM by exposing an eight-parameter geoprocessing tool through IGPFunction and
' handing the real work to ArcHydroOp.BuildWalls. ParameterInfo defines the parameters, taking
' defaults from the Arc Hydro XML configuration and from layers found in the current map. Validate
' runs the framework's validation, reloads the DEM from configuration when the first message is an
' error, and derives output properties from the DEM. Execute unpacks the values, maps them to
' ApLayers by tag name and runs the operation. Afterwards it saves the numeric settings back to
' the configuration and adds the output raster to the map. The three methods share the progress
' manager, config node name, project name and cached parameter array, so ParameterInfo must run
' first to create m_gpUtilities, and Validate must run before Execute to fill m_parameters.
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ApFramework9
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports System.IO

''' <summary>
''' The ComClass attribute and the three GUID constants register this class with COM so the
''' geoprocessing framework can create it; changing any GUID changes the registered identity.
''' </summary>
<ComClass(AHBuildWalls.ClassId, AHBuildWalls.InterfaceId, AHBuildWalls.EventsId)> _
Public Class AHBuildWalls
    Implements IGPFunction
#Region "Variables"
    Public Const ClassId As String = "b4fab7e5-6fd0-4250-a613-7665f5567817"
    Public Const InterfaceId As String = "1694e047-3f46-4df6-b6d7-d694d7711dbf"
    Public Const EventsId As String = "0097a97a-a4ac-4fa7-b2e0-7b6fc4300a97"

    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute call it without a null check, so it
    ''' must exist before they run.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities
    Dim m_geoProcessor As IGeoProcessor
    ''' <summary>
    ''' Parameter definitions cached by Validate and passed as the schema to every InternalValidate
    ''' call, including the one in Execute.
    ''' </summary>
    Dim m_parameters As IArray

    Dim m_gpHydroEnvManager As IGPEnvironmentManager
    ''' <summary>
    ''' Resolved in ParameterInfo and again in Execute, either from the current map or from a
    ''' freshly loaded ArcHydroTools.xml.
    ''' </summary>
    Dim m_apProgMgr As ApProgWorkMgr
    Dim m_configNodeName As String
    Dim m_ahdName As String
    ''' <summary>
    ''' Set only when a progress manager was found in the map; otherwise it keeps its earlier value.
    ''' </summary>
    Dim m_ahProjName As String

#End Region

#Region "Constructor"

    Sub New()
        m_geoProcessor = New GeoProcessor
    End Sub
#End Region

#Region "Members of ESRI.ArcGIS.Geoprocessing.IGPFunction"
    Private m_metaDataFile As String = "BuildWalls_archydro.xml"
    Private m_helpContextID As Long = 60030023
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Name = "BuildWalls"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            DisplayName = "Build Walls"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim TempName As IName
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory()
            ' The factory resolves the function by Name, so Name must match the name the factory
            ' knows.
            TempName = factory.GetFunctionName(Name)
            FullName = TempName
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' Returning Nothing leaves every parameter with the framework's default rendering.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        IsLicensed = True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            ' Nothing means the standard geoprocessing dialog is used.
            DialogCLSID = Nothing
        End Get
    End Property
    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Try
                ' Created once and reused by Validate and Execute.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' Prefers the manager attached to the current map, whose map name gives the
                ' project name. Without one, it loads ArcHydroTools.xml from the application path
                ' and takes the config node name that LoadXml returns.
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr()
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"

                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim aParameterInfo As IArray
                aParameterInfo = New ESRI.ArcGIS.esriSystem.Array

                'Set Param 1
                Dim aParamDEM As IGPParameterEdit3
                Dim apLayerDEM As ApLayer
                Dim aDEMName As String
                ' The DEM layer is looked up by its configuration tag, but the parameter gets an
                ' empty default path, unlike the output raster below.
                apLayerDEM = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", aDEMName, True)
                aParamDEM = GetGPParameterFromApLayer("", apLayerDEM, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                aParameterInfo.Add(aParamDEM)


                'Set Param 2
                Dim aParamWallHeight As IGPParameterEdit3
                ' The last used wall height saved by Execute is read back here. A value that is
                ' not numeric, including an empty one, falls back to 500, so a stored "25" gives
                ' 25 and a stored "abc" gives 500.
                Dim aWallHeight As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "BuildWalls", "WallHeight")
                aWallHeight = IIf(IsNumeric(aWallHeight), aWallHeight, 500)
                aParamWallHeight = GetGPParameterDouble(aWallHeight, 1, "innerwall_height", "Inner Wall Height (DEM Z-Unit)", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, -999)
                aParameterInfo.Add(aParamWallHeight)

                'Set Param 3

                Dim aParamWallBufferNumCells As IGPParameterEdit3
                Dim aWallBufferNumCells As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "BuildWalls", "WallBufferNumCells")
                ' The wall buffer cell count falls back to 0 when the saved value is not numeric.
                aWallBufferNumCells = IIf(IsNumeric(aWallBufferNumCells), aWallBufferNumCells, 0)
                aParamWallBufferNumCells = GetGPParameterLong(aWallBufferNumCells, 0, "innerwall_buffer", "Inner Wall Buffer (Number of Cells)", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                aParameterInfo.Add(aParamWallBufferNumCells)


                'Set Param 4
                Dim aBreachLineBufferNumCells As String = m_apProgMgr.GetFunctionParam(m_configNodeName, "BuildWalls", "BreachLineBufferNumCells")
                ' The breachline buffer cell count falls back to 0 in the same way.
                aBreachLineBufferNumCells = IIf(IsNumeric(aBreachLineBufferNumCells), aBreachLineBufferNumCells, 0)
                Dim aParamBreachLineBufferNumCells As IGPParameterEdit3
                aParamBreachLineBufferNumCells = GetGPParameterLong(aBreachLineBufferNumCells, 0, "breachline_buffer", "Breachline Buffer (Number of Cells)", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                aParameterInfo.Add(aParamBreachLineBufferNumCells)


                'Set Param 5

                Dim aParamWalledDEM As IGPParameterEdit3
                Dim aWalledDEMPath As String
                Dim apLayerOutDEM As ApLayer
                ' The configured WalledDEM path is used as the output's default value, so the user
                ' starts with a suggested output location.
                apLayerOutDEM = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "WalledDEM", aWalledDEMPath, True)
                aParamWalledDEM = GetGPParameterFromApLayer(aWalledDEMPath, apLayerOutDEM, "out_walleddem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                aParameterInfo.Add(aParamWalledDEM)

                'Set Param 6

                'Now setup the ExternalWall (feature) Layer

                Dim apLayerEWallPoly As ApLayer
                Dim aEWallName As String
                apLayerEWallPoly = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", aEWallName, True)
                Dim aParamEWallPolygon As IGPParameterEdit3
                aParamEWallPolygon = GetGPParameterFromApLayer("", apLayerEWallPoly, "in_external_wall_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' The three optional feature inputs are cleared after creation, so they start
                ' empty even when a matching layer was found.
                aParamEWallPolygon.Value = Nothing
                aParameterInfo.Add(aParamEWallPolygon)
                'Set Param 7


                Dim apLayerInternalWallLine As ApLayer
                Dim aIWallName As String
                apLayerInternalWallLine = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntWallFeature", aIWallName, True)
                Dim aParamIWallLine As IGPParameterEdit3
                aParamIWallLine = GetGPParameterFromApLayer("", apLayerInternalWallLine, "in_internal_wall_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                aParamIWallLine.Value = Nothing
                aParameterInfo.Add(aParamIWallLine)

                Dim apLayerBreachLine As ApLayer
                Dim aBreachLineName As String
                apLayerBreachLine = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BreachLine", aBreachLineName, True)
                Dim aParamBreachLine As IGPParameterEdit3
                aParamBreachLine = GetGPParameterFromApLayer("", apLayerBreachLine, "in_breachline_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                aParamBreachLine.Value = Nothing
                aParameterInfo.Add(aParamBreachLine)

                ' The index order built here (0 DEM, 1 wall height, 2 wall buffer, 3 breachline
                ' buffer, 4 walled DEM, 5 external walls, 6 internal walls, 7 breachlines) is the
                ' order Validate and Execute read by Element index.
                ParameterInfo = aParameterInfo
            Catch ex As Exception
                ' Any failure while building parameters returns Nothing instead of a partial list.
                ParameterInfo = Nothing
            Finally
                ' Forcing a collection and waiting for finalizers on every call releases the COM
                ' wrappers created above right away.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' The definitions are built only on the first validation and reused afterwards,
            ' including by Execute.
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            ' firstly use the base class validation
            Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Dim needAdditionalUpdate As Boolean = False
            ' Only the first message is checked. If it is an error, the DEM parameter at index 0
            ' is replaced with the DEM from configuration, and a second validation refreshes the
            ' output's schema and dependencies.
            Dim message As IGPMessage = validateMsgs.GetMessage(0)
            If message.IsError Then
                Dim paramIn As IGPParameter = paramvalues.Element(0)
                Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(paramIn)
                Dim apLayerDEM As ApLayer
                Dim aDEMName As String
                apLayerDEM = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", aDEMName, True)
                gpValue = GPValueFromApLayer(aDEMName, apLayerDEM, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, paramIn)
                needAdditionalUpdate = True
            End If

            ' update output parameter properties, like schema, env variable dependency
            If needAdditionalUpdate Then validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' Based on the input parameters from the user, set the values of the output parameters to reasonable default value.
            ' Only set the defaults if the inputs have meaningful values and if the output values don't already have defaults.
            If (validateMsgs.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError) Then
                ' Output defaults are filled only when validation has no error and the DEM at
                ' index 0 has a value. The walled DEM at index 4 then takes its properties from
                ' that DEM.
                Dim paramIn As IGPParameter = paramvalues.Element(0)
                Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(paramIn)
                If (Not gpValue.IsEmpty) Then
                    Dim paramOut As IGPParameter = paramvalues.Element(4)
                    Dim GPValueOut As IGPValue = m_gpUtilities.UnpackGPValue(paramOut)
                    UpdateOutputProperties(envMgr, gpValue, GPValueOut)
                    m_gpUtilities.PackGPValue(GPValueOut, paramOut)
                End If
            End If

            'Tests passed - send back updated messages
            Validate = validateMsgs
        Catch ex As Exception
            ' Any exception during validation is returned as an error message.
            Dim errMsgs As IGPMessages = New GPMessages
            ' Exceptions become a single error message with code 2 instead of escaping to the
            ' framework.
            errMsgs.AddError(2, ex.ToString())
            Validate = errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' Validates again without updating values, against the definitions Validate cached.
            Dim validateMsgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim success As Boolean = False
            ' Despite its name, success here only marks that a second validation is needed. It is
            ' set when the first pass reaches error severity or when its first message is an
            ' error.
            If validateMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                success = True
            End If
            Dim message1 As IGPMessage = validateMsgs.GetMessage(0)
            ' Same recovery as in Validate: a failing first message causes the DEM to be reloaded
            ' from configuration into index 0.
            If message1.IsError Then
                Dim paramIn As IGPParameter = paramvalues.Element(0)
                Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(paramIn)
                Dim apLayerInDEM As ApLayer
                Dim aDEMName As String
                apLayerInDEM = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", aDEMName, True)
                gpValue = GPValueFromApLayer(aDEMName, apLayerInDEM, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, paramIn)
                success = True
            End If

            ' update output parameter properties, like schema, env variable dependency
            If success Then validateMsgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' If errors remain after the second validation, nothing runs and no layers or settings
            ' change.
            If (validateMsgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then Exit Sub

            Dim paramvar As IGPParameter
            ' Values are unpacked by the fixed indexes that ParameterInfo defined; reordering
            ' parameters there requires matching changes here and in Validate.
            paramvar = paramvalues.Element(0)
            'Get DEM
            Dim DEMValue As IGPValue
            DEMValue = m_gpUtilities.UnpackGPValue(paramvar)
            paramvar = paramvalues.Element(1)
            Dim WallHeightValue As IGPValue
            WallHeightValue = m_gpUtilities.UnpackGPValue(paramvar)
            paramvar = paramvalues.Element(2)
            Dim WallBufferValue As IGPValue
            WallBufferValue = m_gpUtilities.UnpackGPValue(paramvar)

            paramvar = paramvalues.Element(3)
            Dim DEMBreachValue As IGPValue
            DEMBreachValue = m_gpUtilities.UnpackGPValue(paramvar)


            'Get WalledDEM
            Dim WalledDEMValue As IGPValue
            Dim paramOutRasterCatchment As IGPParameter = paramvalues.Element(4)
            WalledDEMValue = m_gpUtilities.UnpackGPValue(paramOutRasterCatchment)

            paramvar = paramvalues.Element(5)
            Dim ExtWallValue As IGPValue
            ExtWallValue = m_gpUtilities.UnpackGPValue(paramvar)

            'Get InternalWalls
            paramvar = paramvalues.Element(6)
            Dim IWallValue As IGPValue
            IWallValue = m_gpUtilities.UnpackGPValue(paramvar)

            'Get BreachLine
            paramvar = paramvalues.Element(7)
            Dim BreachLineValue As IGPValue
            BreachLineValue = m_gpUtilities.UnpackGPValue(paramvar)

            ' The manager is resolved again as in ParameterInfo, so the config node and project
            ' name used below match the map at run time.
            m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            'If we find we do not have m_apProgMgr, we try to get it again
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr()
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"

                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim iProgDebug As Integer
            iProgDebug = m_apProgMgr.iProgDebug
            Dim aMessage As String

            ' Each ApLayer tag maps to the GP value the user supplied, and
            ' GetApLayersByGPValueCollection turns these pairs into concrete layers. Tags must be
            ' unique because Hashtable.Add throws on a duplicate key.
            Dim pHashTable As New Hashtable

            Dim pApLayers As New ApLayers
            Dim apLayerDEM As ApLayer
            apLayerDEM = pApLayers.Create("DEM")
            pApLayers.Add(apLayerDEM, apLayerDEM.TagName)
            pHashTable.Add(apLayerDEM.TagName, DEMValue)

            Dim apLayerExtWallPoly As ApLayer
            apLayerExtWallPoly = pApLayers.Create("ExtWallPoly")
            pApLayers.Add(apLayerExtWallPoly, apLayerExtWallPoly.TagName)
            pHashTable.Add(apLayerExtWallPoly.TagName, ExtWallValue)

            Dim apLayerInternalWall As ApLayer
            apLayerInternalWall = pApLayers.Create("IntWallFeature")
            pApLayers.Add(apLayerInternalWall, apLayerInternalWall.TagName)
            pHashTable.Add(apLayerInternalWall.TagName, IWallValue)

            Dim apLayerBreachLine As ApLayer
            apLayerBreachLine = pApLayers.Create("BreachLine")
            pApLayers.Add(apLayerBreachLine, apLayerBreachLine.TagName)
            pHashTable.Add(apLayerBreachLine.TagName, BreachLineValue)

            Dim apLayerWalledDEM As ApLayer
            ' The walled DEM is the only output, and it is the only layer created with the extra
            ' False argument.
            apLayerWalledDEM = pApLayers.Create("WalledDEM", False)
            pApLayers.Add(apLayerWalledDEM, apLayerWalledDEM.TagName)
            pHashTable.Add(apLayerWalledDEM.TagName, WalledDEMValue)


            Dim apLayersOutDEM As ApLayers
            ' A non-empty aMessage means the layers could not be resolved. It is reported as an
            ' error and BuildWalls is not called.
            apLayersOutDEM = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pHashTable, aMessage, Nothing)

            If Not aMessage = "" Then
                message.AddError(2, aMessage)
                Exit Sub
            End If

            '  Call main module with processed input..
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.BuildWalls(apLayersOutDEM, CDbl(WallHeightValue.GetAsText), CDbl(WallBufferValue.GetAsText), CDbl(DEMBreachValue.GetAsText), trackcancel, message, aMessage)
            If Not aMessage = "" Then
                message.AddError(2, aMessage)
                Exit Sub
            End If
            ' The settings are saved only after a successful run, so the next ParameterInfo offers
            ' them as defaults. For example, a run with height 25 makes 25 the next default.
            m_apProgMgr.SetFunctionParam(m_configNodeName, "BuildWalls", "WallHeight", WallHeightValue.GetAsText)
            m_apProgMgr.SetFunctionParam(m_configNodeName, "BuildWalls", "WallBufferNumCells", WallBufferValue.GetAsText)
            m_apProgMgr.SetFunctionParam(m_configNodeName, "BuildWalls", "BreachLineBufferNumCells", DEMBreachValue.GetAsText)
            ' The result is added to the map only when the framework allows it and an output was
            ' given. The full path of the resolved WalledDEM layer becomes a raster layer value,
            ' which is packed into parameter 4 and added under the layer's name.
            If m_gpUtilities.CanAddToMap AndAlso Not WalledDEMValue.IsEmpty Then
                Dim apLayerCatchment As ApLayer
                Dim outRasterFgdName As String
                Dim strFullPath As String
                apLayerCatchment = apLayersOutDEM.GetApLayerByTagName("WalledDEM")
                strFullPath = GetApLayerFullPath(apLayerCatchment, outRasterFgdName)
                WalledDEMValue = m_gpUtilities.CreateParameterValue(strFullPath, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(WalledDEMValue, paramOutRasterCatchment)
                m_gpUtilities.AddToMap(WalledDEMValue, apLayerCatchment.Name)
                paramOutRasterCatchment.Value.SetAsText(strFullPath)


            End If

        Catch ex As Exception
            ' Any unexpected exception is reported as an error with code 2, the same code used for
            ' resolution and operation failures above.
            message.AddError(2, ex.ToString())
        Finally
        End Try

    End Sub

#End Region
End Class
