' Registers a geoprocessing tool that records where batch outputs go: raster and vector target
' locations derived from a DEM raster. ParameterInfo builds three parameters: a required DEM
' input, then two derived string outputs. It also attaches a configuration manager, either the one
' bound to the current map or a fresh one loaded from ArcHydroTools.xml. Validate and Execute both
' fall back to the configured default DEM layer when internal validation reports an error. Execute
' then opens or creates a workspace beside the raster, ensures a feature dataset and the unique ID
' tables exist, saves both locations in the configuration, and writes them to the output
' parameters.
Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports System.Collections
Imports ESRI.ArcGIS.DataSourcesRaster

<ComClass("82f0fe57-5f5b-43d1-88bf-3625513f612a", "33247074-eb9e-4730-806c-9411d8862728", "3553ceab-ac2e-4e1f-91c9-c678e2a8bdc3")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.SetBatchTargetLocations")> _
Public Class AHSetBatchTargetLocations
   Implements IGPFunction2

    ''' <summary>
    ''' Project name taken from the map element; it stays unset when the configuration comes from
    ''' the XML file instead of the map.
    ''' </summary>
    Dim m_ahProjName As String
    ''' <summary>
    ''' Configuration node name returned by LoadXml; it is later passed to every ApConfigGP lookup
    ''' and location setter.
    ''' </summary>
    Dim m_configNodeName As String
    ''' <summary>
    ''' Configuration manager set in ParameterInfo; Validate and Execute use it without re-creating
    ''' it, so ParameterInfo must run first.
    ''' </summary>
    Dim m_apProgMgr As ApProgworkMgr

   ''' <summary>
   ''' Local member variables 
   ''' </summary>
   ''' <remarks></remarks>
   Dim m_metaDataFile As String = "SetBatchTargetLocations_archydro.xml"
   Dim m_gpUtilities As IGPUtilities2
   Dim m_geoProcessor As IGeoProcessor
   Dim m_ahdName As String
   ''' <summary>
   ''' Held as a Long, but HelpContext returns it through an Integer property; the value fits in
   ''' that range.
   ''' </summary>
   Dim m_helpContextID As Long = 60010001
   Dim m_parameters As IArray

#Region "Constructor"

   Public Sub New()
      m_geoProcessor = New GeoProcessorClass
   End Sub

#End Region

#Region "Define function name, display name and full name"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Name = "SetBatchTargetLocations"
        End Get
    End Property
   Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
      Get
         DisplayName = "Set Batch Target Locations"
      End Get
   End Property
   Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
      Get
         Dim factory As IGPFunctionFactory = New AHGPFunctionFactory
         FullName = factory.GetFunctionName("SetBatchTargetLocations")
      End Get
   End Property

   Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
      Return Nothing
   End Function

#End Region

#Region "Help File"

   Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
      Get
         HelpContext = m_helpContextID
      End Get
   End Property

   Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
      Get
         Return "arc_hydro_toolbox.chm"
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
#End Region

   Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
      Get
         Return Nothing
      End Get
   End Property


#Region "Define parameters"

   ''' <summary>
   ''' Positions of the three parameters in the array that ParameterInfo builds, set to 0, 1 and 2
   ''' in that order; Execute reads its outputs by these indices.
   ''' </summary>
   Private m_demIndex As Integer
   Private m_rasterLocationIndex As Integer
   Private m_vectorLocationIndex As Integer
   Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
      Get
         Try
            If m_gpUtilities Is Nothing Then
               m_gpUtilities = New GPUtilitiesClass
            End If
            ' Prefers the manager already tied to the active map; only when none exists is
            ' ArcHydroTools.xml loaded from the application path.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'Initialize the array of parameters
            Dim parameters As IArray = New ArrayClass
            Dim in_dem As IGPParameterEdit3 = New GPParameter
            Dim pApLayer As ApLayer
            Dim gpName As String
            ' Looks up the layer registered under the "DEM" tag so the input parameter can start
            ' with the configured default layer.
            pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", gpName, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
            in_dem = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
            parameters.Add(in_dem)
            m_demIndex = 0

            Dim gpStr As IGPParameterEdit
            ' Both location outputs are derived strings, so the dialog never asks for them;
            ' Execute fills them after it runs.
            gpStr = ApConfigGP.GetGPParameterString(Nothing, "rasterlocation", "Raster Location", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
            parameters.Add(gpStr)
            m_rasterLocationIndex = 1

            gpStr = ApConfigGP.GetGPParameterString(Nothing, "vectorlocation", "Vector Location", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
            parameters.Add(gpStr)
            m_vectorLocationIndex = 2

            'Set the global variable to the return value and return the parameters
            m_parameters = parameters
            ParameterInfo = parameters

        Catch ex As Exception
            ' Any failure while building parameters is logged and yields Nothing in place of a
            ' partial array.
            ApConfig.Write2Log(ex.ToString)
            ParameterInfo = Nothing
        Finally
            ' Runs on both the success and the failure path, forcing a full collection and waiting
            ' for finalizers each time the getter is read.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try

    End Get
   End Property


   Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate


      ' Builds the parameter definitions on demand when the framework validates before
      ' ParameterInfo has been read.
      If m_parameters Is Nothing Then
         m_parameters = Me.ParameterInfo()
      End If

      If m_gpUtilities Is Nothing Then
         m_gpUtilities = New GPUtilitiesClass
      End If

      'Get the messges created by internal validation
      Dim validateMessages As IGPMessages
      validateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

      ' Only the first message is inspected. If it is an error, the DEM parameter is overwritten
      ' with the configured DEM layer and validation runs again, and that second result is what
      ' gets returned.
      If (validateMessages.GetMessage(0).IsError) Then

         Dim gpValue As IGPValue
         Dim gpParam As IGPParameter

         gpParam = paramvalues.Element(0)
         m_gpUtilities.UnpackGPValue(gpParam)
         Dim pApLayer As ApLayer
         Dim gpName As String
         ' gpName goes in uninitialized and is then handed to GPValueFromApLayer to build the
         ' replacement value.
         pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", gpName, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
         gpValue = ApConfigGP.GPValueFromApLayer(gpName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
         m_gpUtilities.PackGPValue(gpValue, gpParam)
         Validate = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

      Else
         Validate = validateMessages
      End If

   End Function

   Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
    Try
      ' Validation here neither updates values nor checks value fields, unlike Validate, which
      ' passes True for the latter.
      Dim validateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
      Dim gpParam As IGPParameter
      Dim gpValue As IGPValue
      Dim hasError As Boolean

      ' Any error-severity message marks the run for re-validation, even when the first message
      ' itself is not an error.
      If (validateMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
         hasError = True
      End If

        'if the initialization fails, use the default value of input layers
        If validateMessages.GetMessage(0).isError Then
            gpParam = paramvalues.Element(0)
            m_gpUtilities.UnpackGPValue(gpParam)
            Dim pApLayer As ApLayer
            Dim gpName As String
            pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", gpName, True, ApLayer.ApLayerType.Unknown, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.Unknown, ApLayer.ApHas.Unknown, Nothing)
            gpValue = ApConfigGP.GPValueFromApLayer(gpName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
            m_gpUtilities.PackGPValue(gpValue, gpParam)
            hasError = True
        End If

      If hasError = True Then
         validateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
      End If

      ' The flag is reset, so from here only the first message of the latest validation decides
      ' whether Execute stops.
      hasError = False
      'check the errors
      If validateMessages.GetMessage(0).isError Then
         message.AddError(2, "in_dem_raster not defined properly.")
         hasError = True
      End If

      If hasError Then
         Return
      End If

      gpParam = paramvalues.Element(0)
      Dim gpDEM As IGPValue = m_gpUtilities.UnpackGPValue(gpParam)


      'get ApLayer from the input geodatabase feature
        Dim pApHashtable As Hashtable = New Hashtable
        ' Builds a one-entry collection and a hashtable keyed by the same tag name, linking the
        ' "DEM" ApLayer to the user's GP value so GetApLayersByGPValueCollection can resolve the
        ' actual layer.
        Dim pApLayerCollection As ApLayers = New ApLayers

        Dim apDEMLayer As ApLayer = pApLayerCollection.Create("DEM", True)
        pApLayerCollection.Add(apDEMLayer, apDEMLayer.TagName)
        pApHashtable.Add(apDEMLayer.TagName, gpDEM)

        Dim errStr As String
        Dim targetLayers As ApLayers
        targetLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayerCollection, pApHashtable, errStr, Nothing, "", False)

        ' A non-empty error string from the resolver aborts the run with that text as the tool's
        ' error.
        If errStr <> "" Then
            message.AddError(2, errStr)
            Return
        End If

        Dim dem As ApLayer = targetLayers.GetApLayerByTagName("DEM")
        'Get the coordinate system of the dataset
        Dim demDS As IGeoDataset = DirectCast(dem.pLayer, IRasterLayer).Raster

        Dim rasterPath As String
        ApConfigGP.GetApLayerFullPath(dem, rasterPath)

        Dim rasterFilePath As String = rasterPath
        ' Only the final path segment is used. For example, a raster folder of C:\data\basin gives
        ' the workspace name "basin", so the file geodatabase branch opens or creates basin.gdb
        ' inside C:\data\basin.
        Dim rstDirInfo As DirectoryInfo = New DirectoryInfo(rasterFilePath)
        ' Default feature dataset name, replaced by the map name when a map-bound configuration
        ' manager exists; any exception while reading it restores "Layers".
        Dim featureDSName As String = "Layers"
        Try
            If ApConfigGP.ApProgMgrInMap IsNot Nothing Then
                featureDSName = ApConfigGP.ApProgMgrInMap.pMap.Name
            End If
        Catch ex As Exception
            featureDSName = "Layers"
        End Try


        Dim vectorPath As String = rasterFilePath
        Dim mdbName As String = rstDirInfo.Name


        Dim pWS As IWorkspace
        Dim newWS As Boolean

        ' A location type of 0 selects a personal geodatabase named after the raster folder; any
        ' other value selects a file geodatabase in the same folder.
        If CDbl(CStr(m_apProgMgr.GetLocationType("HydroConfig", 0))) = 0 Then
            'This the a FileDB with the name folder_name.mdb from the raster directory
            pWS = m_apProgMgr.pUtils.CreateMDBWorkSpace(mdbName, newWS, vectorPath)
        Else
            pWS = m_apProgMgr.pUtils.Try2OpenOrCreateFileGDB(vectorPath, mdbName & ".gdb", 0, newWS, Nothing, True)
        End If


        If Not (pWS Is Nothing) Then
            Dim pFeatureWorkspace As IFeatureWorkspace = pWS

            'see if the feature dataset already exists, else create it
            Dim pFDataset As IFeatureDataset
            Try
                ' Opening an absent feature dataset throws; the exception is swallowed so that the
                ' Nothing check below creates the dataset instead.
                pFDataset = pFeatureWorkspace.OpenFeatureDataset(featureDSName)
            Catch ex As Exception
            End Try

            If pFDataset Is Nothing Then
                ' New feature datasets take the DEM's spatial reference, which keeps later vector
                ' outputs in the raster's coordinate system.
                pFDataset = m_apProgMgr.pUtils.CreateDataset(featureDSName, pWS, demDS.SpatialReference)
            End If

            ''Create the two unique ID tables if they dont exist
            m_apProgMgr.CreateUniqueIdTables(pWS, ApFramework.ApConfigWork.C_HYDROIDTABLENAME, ApFramework.ApConfigWork.C_LAYERKEYTABLENAME, _
                                  "LAYERKEY", "HYDROID", "LAYERNAME", "")

        End If

        If pWS Is Nothing Then
            message.AddError(2, "Unable to open or create the target workspace.")
            Return
        End If

        'set the Betch target locations, pathname is the connection string to the database
        Dim pathName As String = pWS.PathName
        ' Persists the targets in the configuration under the same feature dataset name. The
        ' vector target is the workspace path, and the raster target is the DEM's folder.
        m_apProgMgr.SetVectorLocation(m_configNodeName, pathName, featureDSName)
        m_apProgMgr.SetRasterLocation(m_configNodeName, rasterFilePath, featureDSName)

        'Get raster location
        gpParam = paramvalues.Element(m_rasterLocationIndex) 'Rasterlocation
        ' Writes into the value objects held by the derived output parameters, so the tool reports
        ' both paths after it finishes.
        gpValue = gpParam.Value
        gpValue.SetAsText(rasterFilePath)

        'Get Vector Location
        gpParam = paramvalues.Element(m_vectorLocationIndex) 'vectorlocaton
        gpValue = gpParam.Value
        gpValue.SetAsText(pathName)

    Catch ex As Exception
        ' Any unexpected exception becomes a tool error carrying the full exception text, not a
        ' crash of the geoprocessing host.
        message.AddError(2, ex.ToString)

    End Try

End Sub

    ''' <summary>
    ''' This and the other members ending in 1 implement no interface. They return Nothing or the
    ''' type's default: False for IsLicensed1, 0 for HelpContext1, and Nothing for the rest.
    ''' </summary>
    Public ReadOnly Property DialogCLSID1() As UID
        Get
            Dim TmpAssignedCLSID As ESRI.ArcGIS.esriSystem.UID
            TmpAssignedCLSID = Nothing
            DialogCLSID1 = TmpAssignedCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Dim TmpAssignedDisplayName As String
            TmpAssignedDisplayName = Nothing
            DisplayName1 = TmpAssignedDisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Dim TmpAssignedFullName As ESRI.ArcGIS.esriSystem.IName
            TmpAssignedFullName = Nothing
            FullName1 = TmpAssignedFullName
        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Dim TmpAssignedReturnValue As Object
        TmpAssignedReturnValue = Nothing
        GetRenderer1 = TmpAssignedReturnValue
    End Function

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Dim TmpAssignedHelpContext As Integer
            TmpAssignedHelpContext = Nothing
            HelpContext1 = TmpAssignedHelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Dim TmpAssignedHelpFile As String
            TmpAssignedHelpFile = Nothing
            HelpFile1 = TmpAssignedHelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Dim TmpAssignedIsLicensed As Boolean
        TmpAssignedIsLicensed = Nothing
        IsLicensed1 = TmpAssignedIsLicensed
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Dim TmpAssignedMetadataFile As String
            TmpAssignedMetadataFile = Nothing
            MetadataFile1 = TmpAssignedMetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Dim TmpAssignedName As String
            TmpAssignedName = Nothing
            Name1 = TmpAssignedName
        End Get
    End Property

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Dim TmpAssignedParameterInfo As ESRI.ArcGIS.esriSystem.IArray
            TmpAssignedParameterInfo = Nothing
            ParameterInfo1 = TmpAssignedParameterInfo
        End Get
    End Property

    ''' <summary>
    ''' The IGPFunction2 hooks are left empty, so validation messages and parameter values are
    ''' adjusted through Validate alone.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages

    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

    End Sub

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Dim TmpAssignedValidate As IGPMessages
        TmpAssignedValidate = Nothing
        Validate1 = TmpAssignedValidate
    End Function
#End Region
End Class
