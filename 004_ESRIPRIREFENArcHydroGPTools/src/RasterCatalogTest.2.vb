' Defines a COM-visible geoprocessing tool that takes an input and an output raster series, builds
' their parameter definitions from the Arc Hydro XML configuration, and checks both against that
' configuration when run. ParameterInfo finds or loads the shared program manager and
' configuration node name. Validate caches ParameterInfo's array in a shared field, and Execute
' validates against that cached array, so Execute depends on Validate having run first. Execute
' describes both layers with StartDate and EndDate string fields, maps each layer tag to its
' unpacked value, and reports any resolution text as an error. All state except the project name
' and help id is Shared, so every instance in a process uses one manager and one parameter list.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ApFramework9
Imports ApReturnCodes
Imports ApReturnCodes.ApReturnCode


Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.Hsg
Imports ESRI.PRIREFEN.ApHydro.Free

Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun

Imports System.IO

<ComClass("26710e19-f7b2-4696-8537-d3311aeb6ca1", "7bdd3cae-db81-4c4f-a729-144c16810550", "b941b0d3-171c-4419-bbc6-ba15ced1df32"), _
 ProgId("ESRI.PRIREFEN.ArcHydroGPTools.RasterCatalogTest")> _
Public Class RasterCatalogTest
    Implements IGPFunction

    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate and Execute use it to validate and unpack
    ''' parameter values.
    ''' </summary>
    Private Shared m_GPUtilities As IGPUtilities
    ''' <summary>
    ''' Either the manager already attached to the current map or a fresh one loaded from the XML
    ''' file; it is passed to every ApConfigGPNoAHD lookup.
    ''' </summary>
    Private Shared m_apProgMgr As ApProgWorkMgr
    ''' <summary>
    ''' Set only by LoadXml when no manager is found in the map; otherwise it keeps its earlier
    ''' value, which may be Nothing on first use.
    ''' </summary>
    Private Shared m_configNodeName As String
    ''' <summary>
    ''' Filled only when a manager comes from the map; with a freshly loaded manager it stays
    ''' Nothing for the config lookups.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Stored as Long but narrowed with CInt in HelpContext; this value fits in an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60020002
    ''' <summary>
    ''' Filled once by the first Validate call and then reused, so later calls do not re-read the
    ''' configuration.
    ''' </summary>
    Private Shared m_Parameters As IArray
    Private m_GeoProcessor As IGeoProcessor = New GeoProcessor
    Private Shared m_ahdName As String

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "RasterCatalogTest"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "RasterCatalogTest"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                If m_GPUtilities Is Nothing Then m_GPUtilities = New GPUtilities

                ' The map's own manager is tried first; only when it is missing is the XML file
                ' loaded from the application path.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is the map's element name in the current document and
                    ' scopes the layer lookups below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pParameters As IArray = New Array
                Dim pApLayer As ApLayer
                Dim pParameterDefault As String
                'Workspace in
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RasterSeries1", pParameterDefault, True)
                ' The input parameter gets an empty default, while the output parameter below is
                ' given pParameterDefault.
                Dim inputWS As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, _
                                                                            "in_rasterseries", _
                                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                ' Adding order fixes the indexes: input at 0 and output at 1, which Execute reads
                ' with Element(0) and Element(1).
                pParameters.Add(inputWS)

                'Workspace out
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RasterSeries2", pParameterDefault, True)
                Dim outputWS As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer(pParameterDefault, pApLayer, _
                                                                            "out_rasterseries", _
                                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                                            ESRI.ArcGIS.Geoprocessing.esriGPParameterType.esriGPParameterTypeRequired)
                pParameters.Add(outputWS)


                Return pParameters

            Catch ex As Exception
                ' Any error while building the parameters gives Nothing, and the exception is
                ' dropped.
                Return Nothing
            Finally
                ' Runs on both success and failure, forcing a collection and waiting for
                ' finalizers after each read of the property.
                GC.Collect()
                GC.WaitForPendingFinalizers()

            End Try


        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            If m_Parameters Is Nothing Then
                m_Parameters = Me.ParameterInfo
            End If
            ' Returns the host's messages for the current values; any exception above makes
            ' Validate return Nothing instead.
            Dim gpMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, True, envMgr)

            Return gpMessages
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute

        Try

            ' Validation is repeated here without updating values; any message at error severity
            ' stops Execute with error code 2.
            Dim gpMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, False, False, envMgr)
            Dim bValidateFailed As Boolean
            If (gpMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                bValidateFailed = True
            End If
            If bValidateFailed Then
                message.AddError(2, "Parameter validation failed")
                Exit Sub
            End If

            Dim pGPParam As IGPParameter

            Dim pInGPwks As IGPValue
            pGPParam = paramvalues.Element(0)
            pInGPwks = m_GPUtilities.UnpackGPValue(pGPParam)

            ' Keys are layer tag names and values are the unpacked GP values, so the config lookup
            ' can pair each described layer with its input.
            Dim hshInputParameter As Hashtable = New Hashtable

            '' Parameters of creating an input reference table object
            Dim pOutApLayers_In As ApLayers
            Dim pApLayer_In As ApLayer
            Dim pApFields_In As ApFields

            Dim pApField_In As ApField

            pOutApLayers_In = New ApLayers
            ' Describes the input series as layer RasterSeries1 with two string fields, StartDate
            ' and EndDate.
            pApLayer_In = pOutApLayers_In.Create("RasterSeries1", True)
            pApFields_In = pApLayer_In.Fields


            pApField_In = pApFields_In.Create("StartDate", fieldtype:=esriFieldType.esriFieldTypeString)
            pApFields_In.Add(pApField_In, pApField_In.TagName)

            pApField_In = pApFields_In.Create("EndDate", fieldtype:=esriFieldType.esriFieldTypeString)
            pApFields_In.Add(pApField_In, pApField_In.TagName)

            pOutApLayers_In.Add(pApLayer_In, pApLayer_In.TagName)
            ' The tag is added once per layer; reusing a tag would make Hashtable.Add throw, which
            ' the Catch reports as an error.
            hshInputParameter.Add(pApLayer_In.TagName, pInGPwks)

            Dim pOutRastWrksp As IGPValue
            pGPParam = paramvalues.Element(1)
            pOutRastWrksp = m_GPUtilities.UnpackGPValue(pGPParam)

            Dim pApLayer_Out As ApLayer

            Dim pApFields_Out As ApFields
            Dim pApField_Out As ApField

            ' The output layer goes into the same collection as the input, so a single lookup
            ' resolves both.
            pApLayer_Out = pOutApLayers_In.Create("RasterSeries2", False)
            pApFields_Out = pApLayer_Out.Fields


            ' Unlike the input fields, the output fields are created with ApFieldMustExist.Exist.
            pApField_Out = pApFields_Out.Create("StartDate", fieldtype:=esriFieldType.esriFieldTypeString, seedmustexist:=ApFieldMustExist.Exist)
            pApFields_Out.Add(pApField_Out, pApField_Out.TagName)

            pApField_Out = pApFields_Out.Create("EndDate", fieldtype:=esriFieldType.esriFieldTypeString, seedmustexist:=ApFieldMustExist.Exist)
            pApFields_Out.Add(pApField_Out, pApField_Out.TagName)

            pOutApLayers_In.Add(pApLayer_Out, pApLayer_Out.TagName)
            hshInputParameter.Add(pApLayer_Out.TagName, pOutRastWrksp)

            '############### Connect to the parent RasterSeries Workspace

            Dim pOutApLayers As ApLayers
            Dim pApLayer_Temp As ApLayer

            Dim strResults As String

            ' Resolves every layer in the collection against the configuration using the values in
            ' the hashtable; strResults carries back any problem text.
            pOutApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                            pOutApLayers_In, hshInputParameter, strResults, Nothing)

            pApLayer_Temp = pOutApLayers.GetApLayerByTagName("RasterSeries2")
            Dim pFeatureLayer As IFeatureLayer = pApLayer_Temp.pLayer
            Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass

            ' A non-empty result becomes error code 2; an empty result ends Execute without adding
            ' any message.
            If strResults <> "" Then
                message.AddError(2, strResults)
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception is reported as its full text with code 2 instead of reaching the host.
            message.AddError(2, ex.ToString)
            Exit Sub
        Finally

        End Try


    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The name is looked up through the tool factory with the same string that Name
            ' returns.
            Dim facFac As IGPFunctionFactory = New AHGPFunctionFactory
            Return DirectCast(facFac.GetFunctionName("RasterCatalogTest"), IName)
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

    ''' <summary>
    ''' Always reports the tool as licensed, whatever the environment.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    ''' <summary>
    ''' The getter has no body, so it returns Nothing.
    ''' </summary>
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get

        End Get

    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get

    End Property

End Class
