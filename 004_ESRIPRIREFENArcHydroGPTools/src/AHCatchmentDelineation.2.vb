' Builds a catchment grid from a flow-direction raster and a stream-link raster by running the
' Spatial Analyst Watershed tool through a GeoProcessor. ParameterInfo defines three parameters in
' a fixed order: flow direction, link raster, output catchment. Their defaults come from the Arc
' Hydro XML configuration, read through a program manager taken from the open map or loaded from
' the application folder. Validate and Execute both run the standard internal validation, put the
' configured default layer into the first or second parameter when that one fails, and validate
' again. ParameterInfo sets m_apProgMgr, m_configNodeName and m_ahProjName, which Validate and
' Execute later reuse. Execute validates against m_parameters, which only Validate fills, so
' Validate must run before Execute.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.ApHydro
Imports System.Runtime.InteropServices
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ApFramework9




''' <summary>
''' ComClass takes the class, interface and event GUIDs under which this tool is registered with
''' COM, so changing any of them or the ProgId gives the tool a new COM identity.
''' </summary>
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHCatchmentDelineation"), _
 ComClass("ba2ba17c-6b54-49f4-bd37-6f2cf452593c", "977ccbed-9f97-449f-9f1e-dcaee204bead", "9cea3346-eaca-41a5-9287-a03bf877b0e7")> _
Public Class AHCatchmentDelineation
    Implements IGPFunction

    ''' <summary>
    ''' MetadataFile returns this value unchanged.
    ''' </summary>
    Private m_metaDataFile As String = "CatchmentGridDelineation_archydro.xml"
    ''' <summary>
    ''' HelpContext returns this Long as an Integer, and 60030004 lies within Integer range.
    ''' </summary>
    Private m_helpContextID As Long = 60030004

    ''' <summary>
    ''' Either the value LoadXml returns or the value passed into GetProgMgrInMap. Every GetApLayer
    ''' lookup in this class uses it as the configuration key.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Set in ParameterInfo and again in Execute. Validate relies on whatever value ParameterInfo
    ''' left here.
    ''' </summary>
    Private m_apProgMgr As ApProgWorkMgr
    Private m_gpUtilities As GPUtilities = New GPUtilities


    ''' <summary>
    ''' Set only when a program manager is found in the map, so after a fallback to the XML file it
    ''' keeps its earlier value, which is Nothing on a fresh instance.
    ''' </summary>
    Private m_ahProjName As String


    ''' <summary>
    ''' The parameter definitions from ParameterInfo, cached on the first Validate call. If
    ''' ParameterInfo failed, the cached value is Nothing.
    ''' </summary>
    Private m_parameters As IArray

    ''' <summary>
    ''' Runs Watershed_sa in Execute. Its OverwriteOutput setting decides whether an existing output
    ''' is deleted first.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor


    ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' FullName passes this same string to the function factory, so both must change
            ' together.
            Return "CatchmentGridDelineation"
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Catchment Grid Delineation"
        End Get
    End Property

    ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            Dim aFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return aFunctionFactory.GetFunctionName("CatchmentGridDelineation")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer

        ' Nothing here means the geoprocessing framework draws outputs with its default renderer.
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

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed

        ' The tool reports itself as licensed without checking anything.
        Return True

    End Function

    ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        Get
            'Return Nothing to use the standard dialog.
            Return Nothing
        End Get
    End Property

    ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            ' The getter rebuilds the parameter array and reloads the configuration each time it
            ' is read. It does not cache.
            Try

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' The program manager is looked up in the current map first. Only when none is
                ' found is one created and loaded from ArcHydroTools.xml in the application path.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    ' The project name is the map's element name, and it scopes the GetApLayer
                    ' lookups that follow.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                Dim paramArr As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim param As IGPParameterEdit
                Dim param2 As IGPParameterEdit


                Dim strTagname As String
                Dim applayer As ApLayer


                'in_flow_direction_raster
                applayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strTagname, True)
                ' The input parameters get an empty tag name. Their default value comes from the
                ' layer configured under "FlowDirGrid".
                param = ApConfigGPNoAHD.GetGPParameterFromApLayer("", applayer, "in_flow_direction_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(param)

                'in_link_raster
                applayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LinkGrid", strTagname, True)
                param = ApConfigGPNoAHD.GetGPParameterFromApLayer("", applayer, "in_link_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(param)


                'out_catchment_raster
                applayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CatchmentGrid", strTagname, True)
                ' Only the output parameter receives strTagname, as it stands after the preceding
                ' "CatchmentGrid" lookup.
                param2 = ApConfigGPNoAHD.GetGPParameterFromApLayer(strTagname, applayer, "out_catchment_raster", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArr.Add(param2)

                ' The order of Add calls fixes the indices 0, 1 and 2 that Validate and Execute
                ' use with paramvalues.Element and GetMessage.
                ParameterInfo = paramArr

            Catch ex As Exception
                ' Any exception makes the getter return Nothing, and Validate would then cache
                ' that Nothing in m_parameters.
                ParameterInfo = Nothing

            Finally
                ' A full collection and a wait for finalizers run on every read of this property,
                ' whether it succeeded or failed.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property



    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate

        If m_parameters Is Nothing Then
            m_parameters = ParameterInfo
        End If

        If m_gpUtilities Is Nothing Then
            m_gpUtilities = New GPUtilities
        End If

        ' Retrieve the more severe of errors/warnings

        Dim errorCode As IGPMessages
        ' The returned messages are read by parameter index, so message n refers to paramvalues
        ' element n.
        errorCode = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        ' Handle default case initialization
        Dim bChanged As Boolean
        Dim message0 As IGPMessage
        message0 = errorCode.GetMessage(0)
        ' When the flow-direction value fails validation, for example because it is empty, the
        ' parameter is overwritten with the layer configured under "FlowDirGrid".
        If message0.IsError Then
            Dim param0 As IGPParameter
            Dim value0 As IGPValue
            param0 = paramvalues.Element(0)
            value0 = m_gpUtilities.UnpackGPValue(param0)


            Dim strTagname As String
            Dim applayer As ApLayer
            Dim origValue As IGPValue
            applayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strTagname, True)
            origValue = ApConfigGPNoAHD.GPValueFromApLayer(strTagname, applayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            ' This packs the default into the caller's parameter, so the dialog shows the replaced
            ' value.
            m_gpUtilities.PackGPValue(origValue, param0)

            bChanged = True
        End If

        Dim message1 As IGPMessage
        message1 = errorCode.GetMessage(1)
        ' The link raster gets the same fallback as the flow-direction raster, using the
        ' "LinkGrid" configuration entry.
        If message1.IsError Then
            Dim param1 As IGPParameter
            Dim value1 As IGPValue
            param1 = paramvalues.Element(1)
            value1 = m_gpUtilities.UnpackGPValue(param1)

            Dim strTagname As String
            Dim applayer As ApLayer
            Dim origValue As IGPValue
            applayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LinkGrid", strTagname, True)
            origValue = ApConfigGPNoAHD.GPValueFromApLayer(strTagname, applayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(origValue, param1)


            bChanged = True
        End If

        ' Validation runs again so the returned messages describe the substituted defaults rather
        ' than the original errors.
        If bChanged Then
            errorCode = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If

        'the following code is added due to extra dependencies of the 3rd step of catchment delineation
        If errorCode.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then

            Dim pInputParam As IGPParameter = paramvalues.Element(1)
            Dim pInputValue As IGPValue = m_gpUtilities.UnpackGPValue(pInputParam)
            If Not (pInputValue.IsEmpty) Then
                Dim pCatPrePram As IGPParameter = paramvalues.Element(2)
                Dim pCatPreValue As IGPValue = m_gpUtilities.UnpackGPValue(pCatPrePram)

                ' The output value is adjusted from the link raster and the environment, then
                ' packed back so the change is seen outside this method.
                ApConfigGPNoAHD.UpdateOutputProperties(envMgr, pInputValue, pCatPreValue)
                m_gpUtilities.PackGPValue(pCatPreValue, pCatPrePram)
            End If
        End If

        Return errorCode

    End Function


    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                    ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                    ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                    ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
                    Implements IGPFunction.Execute
        Try


            Dim checkErrorCode As IGPMessages
            ' Unlike in Validate, updateValues is False here, and m_parameters must already be set
            ' by an earlier Validate call.
            checkErrorCode = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            Dim applayer As ApLayer
            Dim bError As Boolean
            ' At this point bError only means "validate again". It is reset later.
            If checkErrorCode.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bError = True
            End If

            Dim message0 As IGPMessage
            message0 = checkErrorCode.GetMessage(0)
            ' This repeats Validate's default substitution, because Execute can receive values
            ' that were never passed through Validate.
            If message0.IsError Then
                Dim param0 As IGPParameter
                Dim value0 As IGPValue
                param0 = paramvalues.Element(0)
                value0 = m_gpUtilities.UnpackGPValue(param0)

                Dim strTagname As String
                Dim origValue As IGPValue
                applayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "FlowDirGrid", strTagname, True)
                origValue = ApConfigGPNoAHD.GPValueFromApLayer(strTagname, applayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(origValue, param0)

                bError = True
            End If

            Dim message1 As IGPMessage
            message1 = checkErrorCode.GetMessage(1)
            If message1.IsError Then
                Dim param1 As IGPParameter
                Dim value1 As IGPValue
                param1 = paramvalues.Element(1)
                value1 = m_gpUtilities.UnpackGPValue(param1)

                Dim strTagname As String
                Dim origValue As IGPValue
                applayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LinkGrid", strTagname, True)
                origValue = ApConfigGPNoAHD.GPValueFromApLayer(strTagname, applayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(origValue, param1)

                bError = True
            End If


            If bError Then
                'problem with default values
                checkErrorCode = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            End If


            ' From here on, bError means a parameter is still invalid after defaults were applied.
            ' Each failing index adds its own error message.
            bError = False
            message0 = checkErrorCode.GetMessage(0)
            If message0.IsError Then
                message.AddError(2, "in_flow_direction_raster not defined properly.")
                bError = True
            End If

            message0 = checkErrorCode.GetMessage(1)
            If message0.IsError Then
                message.AddError(2, "in_link_raster not defined properly.")
                bError = True
            End If

            message0 = checkErrorCode.GetMessage(2)
            If message0.IsError Then
                message.AddError(2, "out_catchment_raster not defined properly.")
                bError = True
            End If


            ' Returns before any layer is resolved or any output is deleted.
            If bError Then
                Return
            End If


            Dim infldirparam As IGPParameter
            Dim infldirValue As IGPValue
            infldirparam = paramvalues.Element(0)
            infldirValue = m_gpUtilities.UnpackGPValue(infldirparam)

            Dim inlinkparam As IGPParameter
            Dim inlinkValue As IGPValue
            inlinkparam = paramvalues.Element(1)
            inlinkValue = m_gpUtilities.UnpackGPValue(inlinkparam)


            Dim outparam As IGPParameter
            Dim outValue As IGPValue
            outparam = paramvalues.Element(2)
            outValue = m_gpUtilities.UnpackGPValue(outparam)


            ' The program manager is resolved again in the same way as in ParameterInfo, so the
            ' configuration state matches the map at run time.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' hsValue maps each layer's tag name to the value the user chose.
            ' GetApLayersByGPValueCollection pairs the two through these tags.
            Dim hsValue As New Hashtable
            Dim applayers As ApLayers = New ApLayers
            Dim srLocation As String

            applayer = applayers.Create("FlowDirGrid", True)
            applayers.Add(applayer, applayer.TagName)
            hsValue.Add(applayer.TagName, infldirValue)
            ' The tag here is "StreamLink", not the "LinkGrid" key used for defaults.
            ' GetApLayerByTagName below must use this same tag.
            applayer = applayers.Create("StreamLink", True)
            applayers.Add(applayer, applayer.TagName)
            hsValue.Add(applayer.TagName, inlinkValue)
            applayer = applayers.Create("CatchmentGrid", False, ApLayerType.Grid, ApLayerCreation.PassToGP)
            applayers.Add(applayer, applayer.TagName)
            hsValue.Add(applayer.TagName, outValue)

            ' srLocation returns error text. Any non-empty value stops the tool and is reported as
            ' its error.
            Dim appNewLayers As ApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, applayers, hsValue, srLocation, Nothing)
            If srLocation <> "" Then
                message.AddError(2, srLocation)
                Return
            End If


            Dim catchApplayer As ApLayer = appNewLayers.GetApLayerByTagName("FlowDirGrid")
            ' pLayer is cast to IRasterLayer. If the layer is not a raster layer, the cast throws
            ' and the Catch block reports it.
            Dim tempRlayer As IRasterLayer = catchApplayer.pLayer
            Dim indataset As IGeoDataset = tempRlayer.Raster


            Dim linkApplayer As ApLayer = appNewLayers.GetApLayerByTagName("StreamLink")
            Dim templinkRlayer As IRasterLayer = linkApplayer.pLayer
            Dim linkDataset As IGeoDataset = templinkRlayer.Raster

            Dim pSplayer As ApLayer = appNewLayers.GetApLayerByTagName("CatchmentGrid")
            Dim strPathError As String
            Dim sOutputCatchment As String = ApConfigGPNoAHD.GetApLayerFullPath(pSplayer, strPathError)
            Dim bOverwrite As Boolean
            bOverwrite = m_geoProcessor.OverwriteOutput
            ' An existing output is deleted only when overwrite is enabled. Otherwise Watershed_sa
            ' receives the existing path as it is.
            If bOverwrite AndAlso m_gpUtilities.Exists(outValue) Then
                m_gpUtilities.Delete(outValue)
            End If

            ' Arguments follow Watershed_sa order: flow direction, pour-point data, output raster,
            ' pour-point field. The link raster acts as the pour points, so each link zone yields
            ' one catchment. The empty string leaves the optional pour-point field at its default.
            Dim cmdArgs As IVariantArray = New VarArray
            cmdArgs.Add(infldirValue.GetAsText)
            cmdArgs.Add(inlinkValue.GetAsText)
            cmdArgs.Add(sOutputCatchment)
            cmdArgs.Add("")
            m_geoProcessor.Execute("Watershed_sa", cmdArgs, trackcancel)
            ' The resolved output path is written back to the output parameter, so callers see
            ' where the grid was actually written.
            outparam.Value.SetAsText(sOutputCatchment)


        Catch ex As Exception

            ' Any failure in resolving layers or running the tool is reported as a single error
            ' containing the full exception text, with code 2 like the other errors here.
            message.AddError(2, ex.ToString)

        Finally

        End Try


    End Sub


End Class
