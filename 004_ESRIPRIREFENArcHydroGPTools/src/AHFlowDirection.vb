' Runs the Arc Hydro flow direction step as a geoprocessing tool. It defines a required input DEM
' raster, a required output flow direction raster and an optional wall feature input, validates
' them, and passes them to ArcHydroOp.FlowDirection. ParameterInfo builds placeholder parameters
' while m_iInitTool is nonzero. The first UpdateParameters call sets it to 0, rebuilds the
' parameters from the Arc Hydro configuration and copies their defaults into empty user values.
' Validate must run before Execute, because it creates m_parameters and the index fields that
' Execute reads. Execute resolves the values into an ApLayers collection keyed by tag name, runs
' the operation and, when allowed, adds the output raster to the map with configured symbology.
Imports System.Linq
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.PRIREFEN.GISXDE
Imports System.Runtime.InteropServices

''' <summary>
''' Summary description for AHFlowDirection.
''' </summary>
<Guid("a1621f8b-05bc-43e4-a760-4e0e12c74e47")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHFlowDirection")> _
Public Class AHFlowDirection
    Implements IGPFunction2

    ''' <summary>
    ''' COM identity constants; ClassId repeats the Guid attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "a1621f8b-05bc-43e4-a760-4e0e12c74e47"
    Public Const InterfaceId As String = "41a7b0e7-a179-4afe-a144-1a4434f1b7e6"
    Public Const EventsId As String = "329901e6-485b-4bca-9a40-d5b0d7902e5f"

    ''' <summary>
    ''' Returned as is by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "FlowDirection_archydro.xml"
    Private m_helpContextID As Long = 60030010

    ''' <summary>
    ''' Created only in ParameterInfo, so ParameterInfo must run before any member here that unpacks
    ''' or validates values; Validate ensures this.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Set by Validate from ParameterInfo, then replaced by UpdateParameters with the caller's
    ''' value array; Execute passes it to InternalValidate as the parameter definitions.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Either the manager attached to the open map or one loaded from ArcHydroTools.xml in the
    ''' application path; Execute reloads it on each run, and ParameterInfo does so in configured
    ''' mode.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; it is passed back to GetProgMgrInMap and to the configured
    ''' layer lookups.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Project element name of the active map, set only when a manager is found in the map; layer
    ''' lookups receive it.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Used only to save and restore the Mask environment and to read the add-outputs-to-map
    ''' setting.
    ''' </summary>
    Private m_geoProcessor As New GeoProcessor
    ''' <summary>
    ''' Positions of the three parameters, set by ParameterInfo to 0, 1 and 2; until it runs, all
    ''' three are 0.
    ''' </summary>
    Private m_hydroDEMIndex As Integer
    Private m_flowDirIndex As Integer
    Private m_ExtWallIndex As Integer
    ''' <summary>
    ''' Nonzero means parameters are built without reading configuration; it stays -9999 until the
    ''' first UpdateParameters sets it to 0, after which ParameterInfo reads the configured layers
    ''' on each call.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Placeholder array kept while m_iInitTool is nonzero, so repeated ParameterInfo calls in that
    ''' state return the same array.
    ''' </summary>
    Private m_parametersInit As IArray

#Region "IGPFunction2 Members"
    Public ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Nothing means no custom dialog class.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Flow Direction"
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim strTargetEnvelop As String
        Dim savedMask As String
        Dim workFC As IFeatureClass
        Dim workDS As IDataset
        Dim gpGPMessages As IGPMessages
        Dim hasError As Boolean
        Dim strError As String



        Try
            ' Saved before anything else so the Finally block can restore it; Finally also runs on
            ' each Exit Sub inside this Try.
            savedMask = m_geoProcessor.GetEnvironmentValue("Mask")

            '1. check if all paramters have valid value
            RasterHelper.CheckSpatialAnalystLicense(strError)
            ' The license check reports through strError; a nonempty message stops the run before
            ' any parameter is read.
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            ' Validation without updating values; an error here only marks that a second pass is
            ' needed once defaults are filled in.
            gpGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            If gpGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                hasError = True
            End If

            '2. change application path to the one when arcmap is running, 
            ' 'in case the last arc hydro session is different from currect one
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' With no manager attached to the map, the configuration file is loaded from the
            ' application path and m_ahProjName keeps its earlier value; otherwise the project
            ' name comes from the active map.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim gpHydroDEM As IGPParameter
            Dim apHydroDEMLayer As ApLayer
            Dim gpVHydroDEM As IGPValue

            ' Message positions follow the parameter order set in ParameterInfo: 0 is the DEM, 1
            ' the output and 2 the wall features. Only the two inputs, when empty, get a configured
            ' default; an invalid value is reported below as it is.
            If gpGPMessages.GetMessage(0).IsError() AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(0), IGPParameter)).IsEmpty Then
                ' The DEM parameter gets the value of the configured HydroDEM layer, built from
                ' the looked-up ApLayer and strTargetEnvelop.
                gpHydroDEM = paramvalues.Element(0)
                m_gpUtilities.UnpackGPValue(gpHydroDEM)
                apHydroDEMLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", strTargetEnvelop, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                gpVHydroDEM = ApConfigGP.GPValueFromApLayer(strTargetEnvelop, apHydroDEMLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpVHydroDEM, gpHydroDEM)
                ' Forces revalidation so the filled-in default is checked.
                hasError = True
            End If

            Dim gpExtWall As IGPParameter
            Dim apSubWall As ApLayer
            Dim gpVSubWall As IGPValue

            ' Same fallback for the optional wall input, taken from the configured ExtWallPoly
            ' layer.
            If gpGPMessages.GetMessage(2).IsError() AndAlso m_gpUtilities.UnpackGPValue(CType(paramvalues.Element(2), IGPParameter)).IsEmpty Then
                gpExtWall = paramvalues.Element(2)
                m_gpUtilities.UnpackGPValue(gpExtWall)
                apSubWall = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", strTargetEnvelop, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                gpVSubWall = ApConfigGP.GPValueFromApLayer(strTargetEnvelop, apSubWall, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpVSubWall, gpExtWall)
                hasError = True
            End If

            If hasError = True Then
                ' A second validation pass, so only errors that the configured defaults did not
                ' cure are reported.
                gpGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            End If

            ' Cleared so that from here hasError means a parameter is still invalid.
            hasError = False
            ' All three checks run before leaving, so each invalid parameter gets its own message.
            If gpGPMessages.GetMessage(0).IsError Then  'DEMGrid
                message.AddError(2, "Input_Hydro_DEM_Raster not defined properly.")
                hasError = True
            End If

            If gpGPMessages.GetMessage(1).IsError Then  'FlowDirGrid
                message.AddError(2, "Output_Flow_Direction_Raster not defined properly.")
                hasError = True
            End If

            If gpGPMessages.GetMessage(2).IsError Then  'ExtWallPoly
                message.AddError(2, "Input_External_Wall_Features not defined properly.")
                hasError = True
            End If

            If hasError = True Then
                Exit Sub
            End If

            Dim gpHydroDEMParam, gpFlowDirParam, gpExtWalllParam As IGPParameter
            Dim hydroDEMValue, flowdirValue, extWallValue As IGPValue
            Dim curLayer As ApLayer
            Dim apLayers As ApLayers


            ' The index fields come from ParameterInfo; with their values 0, 1 and 2 they match
            ' the message positions checked above.
            gpHydroDEMParam = paramvalues.Element(m_hydroDEMIndex)
            hydroDEMValue = m_gpUtilities.UnpackGPValue(gpHydroDEMParam)

            gpFlowDirParam = paramvalues.Element(m_flowDirIndex)
            flowdirValue = m_gpUtilities.UnpackGPValue(gpFlowDirParam)

            gpExtWalllParam = paramvalues.Element(m_ExtWallIndex)
            extWallValue = m_gpUtilities.UnpackGPValue(gpExtWalllParam)

            ' Maps each tag name to its GP value; GetApLayersByGPValueCollection pairs it with the
            ' layer of the same tag and returns the resolved collection, which replaces apLayers.
            Dim ht As New Hashtable


            apLayers = New ApLayers

            ' Both inputs are created with True, while the output is created with False as a
            ' raster layer in create mode.
            curLayer = apLayers.Create("HydroDEM", True)
            apLayers.Add(curLayer, curLayer.TagName)
            ht.Add(curLayer.TagName, hydroDEMValue)

            curLayer = apLayers.Create("FlowDirGrid", False, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApLayerCreate)
            apLayers.Add(curLayer, curLayer.TagName)
            ht.Add(curLayer.TagName, flowdirValue)

            curLayer = apLayers.Create("ExtWallPoly", True)
            apLayers.Add(curLayer, curLayer.TagName)
            ht.Add(curLayer.TagName, extWallValue)

            apLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, apLayers, ht, strError, Nothing, "", False)
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            ' The operation works on the resolved collection and reports failure in strError,
            ' which ends the run with that message.
            ArcHydroOp.FlowDirection(apLayers, trackcancel, message, strError)
            If strError <> "" Then
                message.AddError(2, strError)
                Exit Sub
            End If

            ' The resolved output layer supplies the path and display name used below.
            curLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            ' Adding happens only when the session allows it and the AddOutputsToMap setting is
            ' on; otherwise the output parameter is left as the user set it.
            If m_gpUtilities.CanAddToMap Then
                If m_geoProcessor.AddOutputsToMap() Then
                    ' The output value is rebuilt as a raster layer value from the resolved
                    ' layer's full path and packed into the output parameter before the layer is
                    ' added.
                    flowdirValue = m_gpUtilities.CreateParameterValue(curLayer.FullDataPathFC, New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(flowdirValue, gpFlowDirParam)
                    m_gpUtilities.AddToMap(flowdirValue, curLayer.Name, False, Nothing)

                    ' Symbology comes from the configuration of the resolved layer.
                    ApConfigGP.ApplySymbology(m_apProgMgr, curLayer)

                    gpFlowDirParam.Value.SetAsText(curLayer.FullDataPathFC)


                End If
            End If

        Catch ex As Exception
            ' Any exception becomes an error message with its full text instead of leaving the
            ' tool.
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every exit, restoring the Mask saved at the start.
            m_geoProcessor.SetEnvironmentValue("Mask", savedMask)
            If Not workDS Is Nothing Then
                workDS.CanDelete()
            End If
        End Try

        If Not workFC Is Nothing Then
            Marshal.ReleaseComObject(workFC)
            workFC = Nothing

        End If


    End Sub

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No custom renderer is supplied for any parameter.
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

    Public Function IsLicensed1() As Boolean

    End Function

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' Always True; the Spatial Analyst license is checked at the start of Execute instead.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' FullName looks up the function factory by this same name.
            Return "FlowDirection"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Gets this tool's name object from the toolbox function factory, using the name that
            ' Name returns.
            Dim aoFactory As IGPFunctionFactory = New AHGPFunctionFactory()
            Return aoFactory.GetFunctionName("FlowDirection")
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim apLayerName As String
            Try

                ' Both variables are reused across the three parameters; each Add stores the
                ' current object before the variable is reassigned.
                Dim userInputPolygonGP As IGPParameterEdit3 = New GPParameterClass()
                Dim userInputFCGP As IGPParameterEdit3 = New GPParameterClass()
                Dim curLayer As ApLayer
                ' Create an array of parameters
                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()

                ' Created here because ParameterInfo runs before Validate or UpdateParameters use
                ' m_gpUtilities.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass()
                End If
                ' In configured mode the manager is reloaded as in Execute; in placeholder mode a
                ' cached array ends the call early, before any parameter objects are built.
                If m_iInitTool = 0 Then
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                ElseIf m_parametersInit IsNot Nothing Then
                    Return m_parametersInit
                End If


                'first parameter, input hydrodem
                If m_iInitTool = 0 Then
                    ' Configured mode looks up the layer defined for the tag; otherwise a bare
                    ' raster layer carrying only the tag and type is used.
                    curLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroDEM", apLayerName, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                Else
                    curLayer = New ApLayer
                    curLayer.TagName = "HydroDEM"
                    curLayer.LayerType = ApLayer.ApLayerType.ApRasterLayer
                End If
                ' Required input; m_iInitTool is passed along so the helper is told which mode
                ' produced the layer.
                userInputPolygonGP = ApConfigGP.GetGPParameterFromApLayer("", curLayer, "Input_Hydro_DEM_Raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)

                parameters.Add(userInputPolygonGP)
                m_hydroDEMIndex = 0


                ' 2nd parameter
                If m_iInitTool = 0 Then
                    curLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", apLayerName, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                Else
                    curLayer = New ApLayer
                    curLayer.TagName = "FlowDirGrid"
                    curLayer.LayerType = ApLayer.ApLayerType.ApRasterLayer
                End If
                ' Only the output parameter receives apLayerName, the variable handed to the
                ' configured lookups; both inputs get an empty string.
                userInputFCGP = ApConfigGP.GetGPParameterFromApLayer(apLayerName, curLayer, "Output_Flow_Direction_Raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, m_iInitTool)
                parameters.Add(userInputFCGP)
                m_flowDirIndex = 1


                ' 3rd parameter
                If m_iInitTool = 0 Then
                    curLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ExtWallPoly", apLayerName, True, ApLayer.ApLayerType.ApUndefined, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                Else
                    curLayer = New ApLayer
                    curLayer.TagName = "ExtWallPoly"
                    curLayer.LayerType = ApLayer.ApLayerType.ApFeatureLayer
                End If
                ' Optional, so the tool can run without wall features.
                userInputPolygonGP = ApConfigGP.GetGPParameterFromApLayer("", curLayer, "Input_External_Wall_Polygon_Feature_Class", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, m_iInitTool)
                'setup default value
                userInputPolygonGP.Value = Nothing

                ' Clearing the value above leaves the wall input empty even when a configured
                ' layer was found; Execute fills it from configuration only when validation flags
                ' it and it is empty.
                parameters.Add(userInputPolygonGP)
                m_ExtWallIndex = 2


                ' Only the placeholder array is cached; configured arrays are rebuilt on every
                ' call.
                If m_iInitTool <> 0 Then
                    m_parametersInit = parameters
                End If

                Return parameters
            Catch ex As Exception
                ' Errors are logged, and the property then returns Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on every exit, including the early return of the cached array, forcing a
                ' full collection and waiting for pending finalizers.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages

    End Function
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        'as default, tool always carry values from the map as default
        Try
            ' Built once here; UpdateParameters may later replace it.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            ' Values change only when the framework asks for updates, and the update runs before
            ' InternalValidate so the checks see the filled-in defaults.
            If updateValues Then
                Me.UpdateParameters(paramvalues, envMgr)
            End If

            'check if the input values have been set
            Dim validateMsg As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' UpdateMessages receives the messages, which are then returned to the caller.
            Me.UpdateMessages(paramvalues, envMgr, validateMsg)

            Return validateMsg
        Catch ex As Exception
            ' Exceptions are logged and also returned as a single error message instead of
            ' propagating.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessages
            errMessages.AddError(2, ex.ToString)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Dim gpParam As IGPParameter
        Dim gpValue, gpValue2 As IGPValue
        Try
            ' First call only: switches to configured mode and rebuilds the parameters from the
            ' map's or the file's configuration.
            If m_iInitTool <> 0 Then
                m_iInitTool = 0
                Me.m_parameters = Me.ParameterInfo
                If Me.m_parameters IsNot Nothing Then
                    ' Copies defaults in parameter order and stops at the first parameter the user
                    ' already filled. For example, if the DEM is empty, the output is set and the
                    ' wall is empty, the DEM gets its configured default, the loop stops at the
                    ' output, and the wall stays empty.
                    For i As Integer = 0 To m_parameters.Count - 1

                        Dim targetParam = CType(paramvalues.Element(i), IGPParameter3)
                        Dim targetValue = m_gpUtilities.UnpackGPValue(targetParam)
                        If targetValue.GetAsText() <> "" Then
                            Exit For
                        End If
                        gpParam = m_parameters.Element(i)
                        gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                        ' The default is copied as text, via GetAsText and SetAsText.
                        targetValue.SetAsText(gpValue.GetAsText())
                        m_gpUtilities.PackGPValue(targetValue, targetParam)
                    Next
                End If

            End If


            ' From here the field holds the caller's value array instead of the definitions built
            ' by ParameterInfo.
            m_parameters = paramvalues


            ' setup input hydroDEM output flow direction cell size
            ' and processing extent
            gpParam = paramvalues.Element(m_hydroDEMIndex)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' Output properties are updated only once a DEM value exists, and the updated output
            ' value is packed back into its parameter.
            If Not gpValue.IsEmpty Then
                Dim gpParam1 As IGPParameter
                gpParam1 = paramvalues.Element(m_flowDirIndex)
                gpValue2 = m_gpUtilities.UnpackGPValue(gpParam1)
                ApConfigGP.UpdateOutputProperties(pEnvMgr, gpValue, gpValue2)
                m_gpUtilities.PackGPValue(gpValue2, gpParam1)

            End If


        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateMessages1(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages)

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try

            ' Messages are left as InternalValidate produced them; the Try only keeps an exception
            ' from escaping into Validate.
            If Messages.IsError = True Then

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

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

#End Region

End Class
