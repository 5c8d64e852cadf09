' Prepares the data store for a geoprocessing tool that starts from a DEM raster. It creates or
' opens a geodatabase beside the raster, ensures a "Layers" feature dataset and the unique-ID
' tables exist, and saves the chosen DEM back to the configuration document. It then runs the
' "CreateArcHydroConfig_archydro" tool and reports two derived output paths. ParameterInfo reads
' the environment, loads the configuration into m_apProgMgr and sets the name fields, and Validate
' and Execute reuse that state to find the default DEM. Validate fills m_parameters lazily, but
' Execute uses m_parameters without checking it, so Execute relies on Validate having run first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9


<ComClass("82f0fe57-5f5b-43d1-88bf-3625513f612a", "33247074-eb9e-4730-806c-9411d8862728", "3553ceab-ac2e-4e1f-91c9-c678e2a8bdc3"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.CreateArcHydroLocations")> _
Public Class CreateArcHydroLocations
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction
    ''' <summary>
    ''' Returned as-is by MetadataFile.
    ''' </summary>
    Dim m_metaDataFile As String = "CreateTargetLocations_archydro.xml"
    ''' <summary>
    ''' Held as a Long but narrowed with CInt in HelpContext; 60010003 is within Integer range, so
    ''' the conversion does not overflow.
    ''' </summary>
    Dim m_helpContextID As Long = 60010003
    ''' <summary>
    ''' Both helpers are created with the object; m_geoProcessor is used only to read environment
    ''' values in ParameterInfo.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    Dim m_geoProcessor As IGeoProcessor2 = New GeoProcessorClass
    ''' <summary>
    ''' Cached parameter definitions from ParameterInfo, filled on the first Validate call.
    ''' </summary>
    Dim m_parameters As IArray
    ''' <summary>
    ''' Path of the configuration document, replaced in ParameterInfo by the file name that
    ''' CheckAndCreateAHD returns.
    ''' </summary>
    Dim m_ahdName As String
    Dim m_ahProjName As String
    Dim m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Node name returned by LoadXml; every later DEM lookup and the save in Execute are keyed on
    ''' it.
    ''' </summary>
    Dim m_configNodeName As String

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must match the name passed to the factory in FullName so the tool resolves to
            ' itself.
            Return "CreateTargetLocations"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Create Target Locations"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim fact As IGPFunctionFactory = New AHGPFunctionFactory
            Return fact.GetFunctionName("CreateTargetLocations")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Both values come from geoprocessing environment settings, so the defaults
                ' offered depend on the current environment.
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' create new ahd if necessary, this function will return the FileName of the ahd config file
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApProgWorkMgr
                ' Loads the document into the manager that Validate and Execute query later, and
                ' keeps the returned node name.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim parameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                'in_dem_raster
                Dim param0 As IGPParameterEdit
                Dim strConfigNodePath As String
                Dim pAplayer As ApLayer
                ' Looks up the "DEM" layer for the current project so parameter 0 starts with the
                ' configured raster as its default.
                pAplayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strConfigNodePath)
                param0 = ApConfigGP.GetGPParameterFromApLayer("", pAplayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' add to list of parameters
                parameters.Add(param0)

                'rasterlocation
                Dim param As IGPParameterEdit
                ' The two derived string outputs must stay at positions 1 and 2, because Execute
                ' writes their values by index.
                param = ApConfigGP.GetGPParameterString(Nothing, "rasterlocation", "Raster Location", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                ' add to list of parameters
                parameters.Add(param)
                'vectorlocation
                param = ApConfigGP.GetGPParameterString(Nothing, "vectorlocation", "Vector Location", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                ' add to list of parameters
                parameters.Add(param)
                Return parameters
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
                Return Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        If (m_parameters Is Nothing) Then
            m_parameters = Me.ParameterInfo
        End If
        If (m_gpUtilities Is Nothing) Then
            m_gpUtilities = New GPUtilitiesClass
        End If
        Dim validateMsg As IGPMessages
        ' The messages line up with the parameters by index, so message 0 describes in_dem_raster.
        validateMsg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        'current param value
        Dim boolChanged As Boolean
        Dim pMsg As IGPMessage

        ' Only the DEM parameter is repaired. If it is invalid, its value is replaced with the
        ' configured default DEM.
        pMsg = validateMsg.GetMessage(0)
        If pMsg.IsError Then
            Dim pParam As IGPParameter
            Dim pGPValue As IGPValue
            Dim pGPValue2 As IGPValue
            pParam = paramvalues.Element(0)
            pGPValue2 = m_gpUtilities.UnpackGPValue(pParam)
            'if in_dem_raster invalid, get default
            Dim strConfigNodePath As String
            Dim pAplayer As ApLayer
            pAplayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strConfigNodePath)
            ' Builds the value from the configuration node path filled in by GetApLayer.
            pGPValue = ApConfigGP.GPValueFromApLayer(strConfigNodePath, pAplayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(pGPValue, pParam)
            boolChanged = True
        End If

        ' Validation runs again so the returned messages describe the substituted value, not the
        ' rejected one.
        If boolChanged Then
            validateMsg = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
        End If

        Return validateMsg
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            ' Runs with updateValues False, so this check does not rewrite the parameter values.
            Dim aMessage As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim boolChanged As Boolean
            ' An error on any parameter forces the second validation, even when message 0 is not
            ' an error.
            If aMessage.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                boolChanged = True
            End If

            Dim pMsg As IGPMessage = aMessage.GetMessage(0)
            If pMsg.IsError Then
                Dim pParam As IGPParameter
                Dim pGPValue As IGPValue
                Dim pGPValue2 As IGPValue
                pParam = paramvalues.Element(0)
                pGPValue2 = m_gpUtilities.UnpackGPValue(pParam)
                'if in_dem_raster invalid, get default
                Dim strConfigNodePath As String
                Dim pAplayer As ApLayer
                pAplayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strConfigNodePath)
                pGPValue = ApConfigGP.GPValueFromApLayer(strConfigNodePath, pAplayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                boolChanged = True
            End If

            If boolChanged Then
                aMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused with a new meaning: abort. An error is added for each of the
            ' first two messages before the tool stops.
            boolChanged = False
            pMsg = aMessage.GetMessage(0)
            If pMsg.IsError Then
                boolChanged = True
                message.AddError(2, "in_dem_raster not defined properly.")
            End If
            pMsg = aMessage.GetMessage(1)
            If pMsg.IsError Then
                boolChanged = True
                message.AddError(2, "in_hydrodem_raster not defined properly.")
            End If

            If boolChanged Then Exit Sub

            Dim MapInputParam As IGPParameter = paramvalues.Element(0)
            Dim inputValRaster As IGPValue = m_gpUtilities.UnpackGPValue(MapInputParam)
            Dim pDEMRaster As IRasterDataset
            ' Opens the dataset behind the DEM value and leaves pDEMRaster as Nothing if it
            ' cannot, which is caught just below.
            m_gpUtilities.DecodeRasterLayer(inputValRaster, pDEMRaster)
            If pDEMRaster Is Nothing Then
                message.AddError(2, "Could not open dem raster.")
                Exit Sub
            End If

            ' The same raster object is viewed through its geodataset and dataset interfaces to
            ' reach its spatial reference and workspace.
            Dim DEMGeoData As IGeoDataset = pDEMRaster
            Dim DEMDataset As IDataset = DEMGeoData
            Dim DEMWorkspace As IWorkspace = DEMDataset.Workspace
            Dim DEMLocation As String = DEMWorkspace.PathName
            Dim DEMDirInfo As New System.IO.DirectoryInfo(DEMLocation)
            Dim sFDSname As String = "Layers"
            Dim strWorkspace As String = DEMLocation
            ' The geodatabase is named after the raster's workspace folder. For example,
            ' C:\data\proj gives the name "proj", with the store created at C:\data\proj.
            Dim strFGDBName As String = DEMDirInfo.Name
            Dim strModelLoc As String = strWorkspace
            'check if HydroConfig is set to local path
            Dim iLocalPath As String = m_apProgMgr.GetLocationType("HydroConfig", 0)
            Dim bSucceed As Boolean
            Dim pWS As IWorkspace
            ' A location type of 0 selects a personal geodatabase; any other number selects a file
            ' geodatabase named proj.gdb. A non-numeric value makes CDbl throw, and the outer
            ' Catch reports it.
            If CDbl(iLocalPath) = 0 Then
                pWS = m_apProgMgr.pUtils.CreateMDBWorkSpace(strFGDBName, bSucceed, strWorkspace)
            Else
                pWS = m_apProgMgr.pUtils.Try2OpenOrCreateFileGDB(strWorkspace, strFGDBName & ".gdb", 0, bSucceed, Nothing, True)
            End If
            If Not pWS Is Nothing Then
                Dim pFWS As IFeatureWorkspace = pWS
                Dim pFDS As IFeatureDataset
                ' A missing feature dataset makes the open throw. The exception is ignored so the
                ' dataset can be created below with the DEM's spatial reference.
                Try
                    pFDS = pFWS.OpenFeatureDataset(sFDSname)
                Catch ex As Exception
                End Try
                If pFDS Is Nothing Then
                    pFDS = m_apProgMgr.pUtils.CreateDataset(sFDSname, pWS, DEMGeoData.SpatialReference)
                End If
                'add ID management tables
                m_apProgMgr.CreateUniqueIdTables(pWS, _
                            m_apProgMgr.GetAppConst(ApProgConstants.LookupKey), _
                            m_apProgMgr.GetAppConst(ApProgConstants.IdfMapUniqueID), _
                            "LAYERKEY", "HYDROID", _
                            "LAYERNAME", "", _
                            "IDNAME")
            Else
                message.AddError(2, "Could not create or open geodatabase.")
                Exit Sub
            End If

            ' Path of the feature dataset inside the geodatabase, for example
            ' C:\data\proj\proj.gdb\Layers. It is passed to the config tool and written to output
            ' 2.
            Dim vRasterFullFGDBName As String = pWS.PathName & "\" & sFDSname

            ' The chosen DEM is written back as the project's default and saved only when a
            ' configuration document is known.
            If Not (m_ahdName = "") Then
                'update ApLayer parameter
                ApConfigGP.UpdateApLayerNode(inputValRaster, m_apProgMgr, m_configNodeName, m_ahProjName, "DEM")
                m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
            End If
            ' The new configuration file goes beside the geodatabase, for example
            ' C:\data\proj\proj.ahd.
            Dim strAHDFile As String = strModelLoc & "\" & strFGDBName & ".ahd"
            ' The arguments are positional for the called tool, so the order of the Add calls
            ' matters.
            Dim pVarParameters As IVariantArray = New VarArrayClass
            pVarParameters.Add("ArcHydro") ' product
            pVarParameters.Add(DEMWorkspace.PathName) ' ws
            pVarParameters.Add(vRasterFullFGDBName) ' geo database name
            pVarParameters.Add(sFDSname) 'feature dataset name
            pVarParameters.Add(strAHDFile) ' config file
            Dim pGPResult As IGeoProcessorResult
            Dim apGPHD As IGeoProcessor = New GeoProcessorClass
            ' A separate GeoProcessor runs the tool. Its result is not inspected, so failures
            ' inside it are not added to this tool's messages.
            pGPResult = apGPHD.Execute("CreateArcHydroConfig_archydro", pVarParameters, Nothing)
            Dim feMapInputParam As IGPParameter
            feMapInputParam = paramvalues.Element(1)
            ' Derived outputs are set from values computed here: position 1 gets the DEM workspace
            ' and position 2 gets the feature dataset path.
            feMapInputParam.Value.SetAsText(DEMWorkspace.PathName)
            feMapInputParam = paramvalues.Element(2)
            feMapInputParam.Value.SetAsText(vRasterFullFGDBName)
        Catch ex As Exception
            ' Any exception, including a failed type conversion or COM call, becomes a single
            ' error message with the full exception text.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub
End Class
