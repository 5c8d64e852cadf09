' Exposes a set of geoprocessing tools to the ArcGIS framework by implementing IGPFunctionFactory.
' COM registration hooks add the class to the geoprocessing function factory category so the
' framework can find it. At run time GetFunctionNames lists every tool by calling GetFunctionName
' once per tool name, and each resulting name object points back to a new factory. The framework
' then calls GetFunction with that same string to create a new tool instance. The tool name
' strings therefore have to match exactly across GetFunction, GetFunctionName and
' GetFunctionNames. GetFunctionEnvironments adds two settings, a document file and a project name,
' and before it does so it copies a template document into the temp folder.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog


'the ArcHydro GP function factory is implemented as a class that
' implements the IGPFunctionFactory interface
<Guid("e5ffa26b-1cba-4d5e-bec4-356358c99e3b"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory")> _
Public Class AHGPFunctionFactory
    Implements IGPFunctionFactory

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM interop. ComVisible(False) keeps this helper
    ''' out of the class's COM surface, and the real work is passed on to the category registration
    ''' helper.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Counterpart of RegisterFunction, run when the assembly is unregistered, so the category
    ''' entry does not outlive the class.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are escapes in String.Format, so a GUID value g becomes
        ' HKEY_CLASSES_ROOT\CLSID\{g}, the registry key of this COM class. Type.GUID comes from
        ' the Guid attribute on the class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Places the class key in the geoprocessing function factories component category, which
        ' is how the geoprocessing framework discovers this factory.
        GPFunctionFactories.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' The key is built exactly as in registration, so Unregister removes the same entry that
        ' Register added.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Removes the category entry; the CLSID key itself is left to the normal COM
        ' unregistration.
        GPFunctionFactories.Unregister(regKey)

    End Sub
#End Region

    ''' <summary>
    ''' A public parameterless constructor lets COM create the class by CLSID or ProgId, and
    ''' GetFunctionName also uses it. The class has no fields, so every instance behaves the same.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Alias the framework uses to qualify tool names from this factory in scripts, for example
    ''' FillSinks_archydro.
    ''' </summary>
    Public ReadOnly Property [Alias]() As String Implements IGPFunctionFactory.Alias
        Get
            Return "archydro"

        End Get
    End Property

    ''' <summary>
    ''' Builds a new UID on each read and identifies the factory by its ProgId string rather than by
    ''' the GUID text. A UID value accepts either form.
    ''' </summary>
    Public ReadOnly Property CLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunctionFactory.CLSID
        Get
            Try
                Dim newUid As UID
                ' UIDClass is the creatable COM class behind the UID interface. Because a new one
                ' is made on every read, callers never share one mutable UID.
                newUid = New UIDClass
                ' This string has to equal the ProgId attribute on the class, or the framework
                ' cannot resolve the factory from this UID.
                newUid.Value = "ESRI.PRIREFEN.ArcHydroGPTools.AHGPFunctionFactory"
                ' Inside a VB Get, assigning to the property name sets the return value. If the
                ' UID setup throws, the empty Catch leaves the result as Nothing.
                CLSID = newUid
            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Creates the tool object for a tool name that the framework got from GetFunctionNames. Each
    ''' matching case returns a new instance, so separate tool runs share no object. The string must
    ''' equal the Name set in GetFunctionName, and tool names do not always match class names, so
    ''' renaming a tool means changing all three methods together.
    ''' </summary>
    Public Function GetFunction(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPFunction Implements IGPFunctionFactory.GetFunction
        Try
            Select Case Name
                Case "CreateArcHydroConfig"
                    ' Setup tools come first and return objects that handle the configuration and
                    ' target locations.
                    Return New CreateArcHydroConfiguration

                Case "OpenArcHydroConfig"
                    Return New OpenArcHydroConfiguration

                Case "CreateTargetLocations"
                    Return New CreateArcHydroLocations

                ' From here on the names refer to raster terrain-processing tools; the string on
                ' the left is the public tool name and the class on the right implements it.
                Case "DEMReconditioning"
                    Return New AHDEMReconditioning

                Case "FillSinks"
                    Return New AHFillSinks

                Case "FlowDirection"
                    Return New AHFlowDirection

                ' "FlowDirWithSinks" is the short form of the name, and GetFunctionName uses the
                ' same short string.
                Case "FlowDirWithSinks"
                    Return New AHFDWithSinks

                Case "AssignStreamSlope"
                    Return New AHAssignStreamSlope

                Case "BurnStreamSlope"
                    Return New AHBurnStreamSlope

                Case "SinkPrescreen"
                    Return New AHSinkPrescreen

                Case "SinkEvaluation"
                    Return New AHSinkEval

                Case "SinkSelection"
                    Return New AHSinkSelection

                Case "FlowAccumulation"
                    Return New AHFlowAccumulation

                Case "StreamDefinition"
                    Return New AHStreamDefinition

                Case "StreamSegmentation"
                    Return New AHStreamSegmentation

                Case "DrainageLineProcessing"
                    Return New AHDrainageLineProcessing

                Case "CatchmentGridDelineation"
                    Return New AHCatchmentDelineation

                Case "CatchmentPolyProcessing"
                    Return New AHCatchmentPolyProcessing

                ' A tool name may be reused across workflows, but only this one string maps to
                ' AHAdjointCatchment.
                Case "AdjointCatchment"
                    Return New AHAdjointCatchment

                Case "LevelDEM"
                    Return New AHLevelDEM

                Case "DrainageLineFromStream"
                    Return New AHDrainageLineFromStream

                Case "StreamSegmentationFromDrainageLine"
                    Return New AHStreamSegFromDrainageLine

                Case "CombineStreamLinkAndSinkLink"
                    Return New AHCombineStreamLinkAndSinkLink

                Case "DrainagePointProcessing"
                    Return New AHDrainagePointProcessing

                ' The public tool name here differs from the class name, so searching by class
                ' will not find this string.
                Case "BatchDendriticTerrainPrepro"
                    Return New AHGlobalBatchProcessing

                Case "FlowDirectionWithStreams"
                    Return New AHFlowDirectionWithStreams

                Case "BuildWalls"
                    Return New AHBuildWalls

                Case "AssignHydroID"
                    Return New AHAssignHydroID

                ' "FindNextDownstreamLine" creates AHNextDownID; the name and class differ.
                Case "FindNextDownstreamLine"
                    Return New AHNextDownID

                Case "GenerateFNodeTNode"
                    Return New AHGenerateFNodeTNode

                Case "CreateThiessenPolygons"
                    Return New AHThiessenPolygon

                Case "IntersectAreas"
                    Return New AHIntersect

                ' "WeightedAverage" creates AHTransferValue; search by the tool name string when
                ' tracing this tool.
                Case "WeightedAverage"
                    Return New AHTransferValue

                Case "CreateGreenAmptParamRasters"
                    Return New AHGreenAmptParamRasters

                Case "ComputeGreenAmptParameters"
                    Return New AHComputeGreenAmptParams

                Case "ComputeGreenAmptExcessRain"
                    Return New AHGreenAmptCalculation

                Case "ExportToICPRGAParams"
                    Return New AHExportToICPRGASubbasin

                ' "ExportToICPRGARainfallExcess" creates AHExportToICPRSCS; the name and class
                ' differ.
                Case "ExportToICPRGARainfallExcess"
                    Return New AHExportToICPRSCS

                Case "AccumulateIncrementalTimeSeries"
                    ' "AccumulateIncrementalTimeSeries" creates AHAccumulateSCurve; the name and
                    ' class differ.
                    Return New AHAccumulateSCurve

                ' An unknown name returns Nothing instead of throwing, so the framework sees it as
                ' a tool this factory does not provide.
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            ' An exception while constructing a tool is swallowed, and the caller gets Nothing
            ' just as for an unknown name.
            GetFunction = Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Supplies the environment settings that this factory's tools can read. It has the side effect
    ''' of seeding a default document file in the user's temp folder before that file's path is used
    ''' as the default value.
    ''' </summary>
    Public Function GetFunctionEnvironments() As ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment Implements IGPFunctionFactory.GetFunctionEnvironments
        Try
            Dim enumEnv As IEnumGPEnvironment
            Dim envMgr As IGPEnvironment
            Dim envName As String
            Dim arrayEnvs As IArray
            Dim gpUtility As IGPUtilities
            Dim GpworkspaceDomain As IGPWorkspaceDomain
            Dim ahdocumentfileinfo As System.IO.FileInfo
            Dim UserAhdocumentFileInfo As System.IO.FileInfo
            Dim ahdFileDomain As IGPFileDomain

            ' EnumGPEnvironmentClass implements both IArray and IEnumGPEnvironment. The same
            ' object is filled through IArray here and later returned as the enumerator.
            arrayEnvs = New EnumGPEnvironmentClass


            GpworkspaceDomain = New GPWorkspaceDomain
            With GpworkspaceDomain
                .AddType(esriWorkspaceType.esriFileSystemWorkspace)
            End With

            ' GetTempPath returns a folder path that ends with a directory separator. Appending
            ' "Untitled.ahd" directly therefore gives a full file path, for example C:\Temp\ gives
            ' C:\Temp\Untitled.ahd. Despite its name, envName holds this folder.
            envName = System.IO.Path.GetTempPath()
            gpUtility = New GPUtilitiesClass
            ' The template file name is appended straight to ApConfig.appPath, so that path has to
            ' end with a separator for the file to be found.
            ahdocumentfileinfo = New System.IO.FileInfo(ApConfig.appPath + "ArcHydroTools.xml")

            ' Copying happens only when the template exists. If it is missing, the environment
            ' still defaults to the temp path even though no file is there.
            If (ahdocumentfileinfo.Exists) Then
                UserAhdocumentFileInfo = New System.IO.FileInfo(envName + "Untitled.ahd")
                ' The copy is skipped when Untitled.ahd already exists, so a document the user has
                ' already changed is not replaced. FileInfo.CopyTo without the overwrite flag
                ' would throw on an existing file and empty the whole result through the Catch.
                If (UserAhdocumentFileInfo.Exists = False) Then
                    ahdocumentfileinfo.CopyTo(envName + "Untitled.ahd")
                End If
            End If

            ' The file domain limits the ahdocument setting to files with the ahd or xml extension
            ' when it is browsed or validated.
            ahdFileDomain = CType(New GPFileDomainClass, IGPFileDomain)
            ahdFileDomain.AddType("ahd")
            ahdFileDomain.AddType("xml")

            ' First environment: the document path, grouped under the "Arc Hydro Settings"
            ' category in the environment dialog and read by tools under the name "ahdocument".
            envMgr = New GPEnvironmentClass
            With envMgr
                .Category = "Arc Hydro Settings"
                .Name = "ahdocument"
                .DisplayName = "Arc Hydro Document"
                ' DataType has to be set before Value, because the next line calls CreateValue on
                ' this same DataType. With the order reversed, DataType would still be Nothing
                ' there.
                .DataType = New DEFileTypeClass
                ' CreateValue turns the temp path string into a file value of the declared type,
                ' so the default shown is the seeded Untitled.ahd.
                .Value = envMgr.DataType.CreateValue(envName + "Untitled.ahd")
                ' DisplayOrder 1 lists the document first within its category.
                .DisplayOrder = 1
                .Domain = ahdFileDomain
            End With

            ' Adds the finished document setting to the array before envMgr is pointed at a new
            ' object.
            arrayEnvs.Add(envMgr)

            ' A new GPEnvironmentClass is needed here. Reusing the old object would overwrite the
            ' document setting that was already added to the array.
            envMgr = New GPEnvironmentClass
            With envMgr
                .Category = "Arc Hydro Settings"
                .Name = "ahprojectname"
                .DisplayName = "Project Name"
                ' A plain string environment, with no domain, so any text is accepted as the
                ' project name.
                .DataType = New GPStringType
                ' Defaults the project name to "Layers" through the same CreateValue path, so the
                ' value matches the string data type.
                .Value = envMgr.DataType.CreateValue("Layers")
                ' DisplayOrder 2 places the project name after the document setting.
                .DisplayOrder = 2
            End With

            arrayEnvs.Add(envMgr)

            ' This needs no conversion because the array object already implements
            ' IEnumGPEnvironment.
            enumEnv = arrayEnvs

            Return enumEnv
        Catch ex As Exception
            ' Any failure, such as an IO error from the copy, returns Nothing for the whole
            ' environment list rather than a partial one.
            GetFunctionEnvironments = Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Builds the metadata object the framework shows for one tool: its name, toolset category,
    ''' description, display label and owning factory. The framework later passes the Name back to
    ''' GetFunction, so each Case string here must also be a Case there.
    ''' </summary>
    Public Function GetFunctionName(ByVal Name As String) As ESRI.ArcGIS.Geodatabase.IGPName Implements IGPFunctionFactory.GetFunctionName
        Try
            Dim pFF As IGPFunctionFactory
            Dim pFunctionName As IGPFunctionName

            ' Each name object gets its own new factory instead of Me. Since the class keeps no
            ' state, any instance resolves names in the same way.
            pFF = New AHGPFunctionFactory
            ' GPFunctionName is created before the Select, and only a matched case hands it to the
            ' caller by assigning it to the function's return value.
            pFunctionName = New GPFunctionName

            Select Case Name
                Case "CreateArcHydroConfig"
                    ' The return variable and pFunctionName now point to the same object, so the
                    ' With block below fills in the value that is returned.
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        ' Name is the key the framework uses to call GetFunction, and it must
                        ' match that method's Case string exactly.
                        .Name = "CreateArcHydroConfig"
                        ' Category decides which toolset the tool appears under. Equal strings
                        ' across cases group tools together, so one typo would create a separate
                        ' toolset.
                        .Category = "Arc Hydro Setup"
                        .Description = "Arc Hydro New Arc Hydro Configuration function"
                        ' DisplayName is the label users see; it can differ freely from Name
                        ' without affecting lookup.
                        .DisplayName = "Create Arc Hydro Configuration"
                        ' Factory links the name object back to a factory, which is how opening
                        ' the tool ends up in GetFunction.
                        .Factory = pFF
                    End With

                Case "OpenArcHydroConfig"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "OpenArcHydroConfig"
                        .Category = "Arc Hydro Setup"
                        .Description = "Arc Hydro Open Arc Hydro Configuration function"
                        .DisplayName = "Open Arc Hydro Configuration"
                        .Factory = pFF
                    End With

                Case "CreateTargetLocations"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "CreateTargetLocations"
                        .Category = "Arc Hydro Setup"
                        .Description = "Arc Hydro Create Arc Hydro Locations"
                        .DisplayName = "Create Target Locations"
                        .Factory = pFF
                    End With

                ' Cases from here share the "Terrain Preprocessing" category and differ only in
                ' their name, description and label strings.
                Case "DEMReconditioning"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "DEMReconditioning"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DEM Reconditioning function"
                        .DisplayName = "DEM Reconditioning"
                        .Factory = pFF
                    End With

                Case "FillSinks"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "FillSinks"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Fill Sinks function"
                        .DisplayName = "Fill Sinks"
                        .Factory = pFF
                    End With

                Case "FlowDirection"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "FlowDirection"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Direction function"
                        .DisplayName = "Flow Direction"
                        .Factory = pFF
                    End With

                Case "FlowDirWithSinks"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "FlowDirWithSinks"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Direction with Sinks function"
                        .DisplayName = "Flow Direction with Sinks"
                        .Factory = pFF
                    End With

                Case "AssignStreamSlope"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "AssignStreamSlope"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Assign Stream Slope function"
                        .DisplayName = "Assign Stream Slope"
                        .Factory = pFF
                    End With

                Case "BurnStreamSlope"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "BurnStreamSlope"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Burn Stream Slope function"
                        .DisplayName = "Burn Stream Slope"
                        .Factory = pFF
                    End With

                Case "SinkPrescreen"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "SinkPrescreen"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Sink Prescreen function"
                        .DisplayName = "Sink Prescreening"
                        .Factory = pFF
                    End With

                Case "SinkEvaluation"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "SinkEvaluation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Sink Evaluation function"
                        .DisplayName = "Sink Evaluation"
                        .Factory = pFF
                    End With

                Case "SinkSelection"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "SinkSelection"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Sink Selection function"
                        .DisplayName = "Sink Selection"
                        .Factory = pFF
                    End With

                Case "FlowAccumulation"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "FlowAccumulation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Accumulation function"
                        .DisplayName = "Flow Accumulation"
                        .Factory = pFF
                    End With

                Case "StreamDefinition"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "StreamDefinition"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Stream Definition function"
                        .DisplayName = "Stream Definition"
                        .Factory = pFF
                    End With

                Case "StreamSegmentation"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "StreamSegmentation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Stream Segmentation function"
                        .DisplayName = "Stream Segmentation"
                        .Factory = pFF
                    End With
                ' As in the other cases, all five properties must be set for the tool to show and
                ' resolve correctly.
                Case "DrainageLineProcessing"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "DrainageLineProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Drainage Line Processing function"
                        .DisplayName = "Drainage Line Processing"
                        .Factory = pFF
                    End With

                Case "CatchmentGridDelineation"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "CatchmentGridDelineation"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Catchment Grid Delineation function"
                        .DisplayName = "Catchment Grid Delineation"
                        .Factory = pFF
                    End With

                Case "CatchmentPolyProcessing"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "CatchmentPolyProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Catchment Polygon Processing function"
                        .DisplayName = "Catchment Polygon Processing"
                        .Factory = pFF
                    End With

                Case "AdjointCatchment"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "AdjointCatchment"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Adjoint Catchment Processing function"
                        .DisplayName = "Adjoint Catchment Processing"
                        .Factory = pFF
                    End With

                Case "LevelDEM"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "LevelDEM"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Level DEM function"
                        .DisplayName = "Level DEM"
                        .Factory = pFF
                    End With

                Case "DrainageLineFromStream"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "DrainageLineFromStream"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DrainageLine from Stream function"
                        .DisplayName = "Drainage Line from Stream"
                        .Factory = pFF
                    End With

                Case "StreamSegmentationFromDrainageLine"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "StreamSegmentationFromDrainageLine"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro StreamLink from DrainageLine function"
                        .DisplayName = "Stream Segmentation from Drainage Line"
                        .Factory = pFF
                    End With

                Case "CombineStreamLinkAndSinkLink"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "CombineStreamLinkAndSinkLink"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Combine StreamLink and SinkLink function"
                        .DisplayName = "Combine Stream Link and Sink Link"
                        .Factory = pFF
                    End With

                Case "DrainagePointProcessing"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "DrainagePointProcessing"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro DrainagePoint processing function"
                        .DisplayName = "Drainage Point Processing"
                        .Factory = pFF
                    End With

                Case "FlowDirectionWithStreams"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "FlowDirectionWithStreams"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Flow Direction with Stream function"
                        .DisplayName = "Flow Direction with Streams"
                        .Factory = pFF
                    End With

                Case "BuildWalls"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "BuildWalls"
                        .Category = "Terrain Preprocessing"
                        .Description = "Arc Hydro Build Walls function"
                        .DisplayName = "Build Walls"
                        .Factory = pFF
                    End With

                ' This batch tool is the only one in the "Terrain Preprocessing Workflows"
                ' category, so it appears in a toolset of its own.
                Case "BatchDendriticTerrainPrepro"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "BatchDendriticTerrainPrepro"
                        .Category = "Terrain Preprocessing Workflows"
                        .Description = "Arc Hydro Global batch terrain preprocessing function"
                        .DisplayName = "Batch Dendritic Terrain Preprocessing"
                        .Factory = pFF
                    End With

                ' "Attribute Tools" groups the HydroID and line-topology tools.
                Case "AssignHydroID"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "AssignHydroID"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Assign HydroID function"
                        .DisplayName = "Assign HydroID"
                        .Factory = pFF
                    End With

                Case "FindNextDownstreamLine"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "FindNextDownstreamLine"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Find Next Downstream Line function"
                        .DisplayName = "Find Next Downstream Line"
                        .Factory = pFF
                    End With

                Case "GenerateFNodeTNode"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "GenerateFNodeTNode"
                        .Category = "Attribute Tools"
                        .Description = "Arc Hydro Generate FromNode ToNode function"
                        .DisplayName = "Generate From/To Node for Lines"
                        .Factory = pFF
                    End With

                ' "Utility" groups the Thiessen polygon, intersect and weighted average tools.
                Case "CreateThiessenPolygons"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "CreateThiessenPolygons"
                        .Category = "Utility"
                        .Description = "Arc Hydro Create Thiessen Polygons function"
                        .DisplayName = "Create Thiessen Polygons"
                        .Factory = pFF
                    End With

                Case "IntersectAreas"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "IntersectAreas"
                        .Category = "Utility"
                        .Description = "Arc Hydro Intersect Areas function"
                        .DisplayName = "Intersect Areas"
                        .Factory = pFF
                    End With

                Case "WeightedAverage"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "WeightedAverage"
                        .Category = "Utility"
                        .Description = "Arc Hydro Weighted Average  function"
                        .DisplayName = "Weighted Average"
                        .Factory = pFF
                    End With
                ' "H&H Modeling" groups the Green and Ampt and export tools that follow.
                Case "CreateGreenAmptParamRasters"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "CreateGreenAmptParamRasters"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Green and Ampt Parameter Rasters function"
                        .DisplayName = "Create Green and Ampt Parameter Rasters"
                        .Factory = pFF
                    End With

                Case "ComputeGreenAmptParameters"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "ComputeGreenAmptParameters"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Green and Ampt Parameters function"
                        .DisplayName = "Compute Green and Ampt Parameters"
                        .Factory = pFF
                    End With

                Case "ComputeGreenAmptExcessRain"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "ComputeGreenAmptExcessRain"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Green and Ampt Calculation function"
                        .DisplayName = "Compute Green and Ampt Excess Rainfall"
                        .Factory = pFF
                    End With

                Case "ExportToICPRGAParams"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "ExportToICPRGAParams"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Export to ICPR GA Subbasin Info function"
                        .DisplayName = "Export to ICPR Green and Ampt Parameters"
                        .Factory = pFF
                    End With

                Case "ExportToICPRGARainfallExcess"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "ExportToICPRGARainfallExcess"
                        .Category = "H&H Modeling"
                        ' The Description and DisplayName here differ from each other; only Name
                        ' matters for lookup.
                        .Description = "Arc Hydro Export to ICPR Impervious SCS function"
                        .DisplayName = "Export to ICPR Green and Ampt Rainfall Excess"
                        .Factory = pFF
                    End With

                Case "AccumulateIncrementalTimeSeries"
                    GetFunctionName = pFunctionName
                    With GetFunctionName
                        .Name = "AccumulateIncrementalTimeSeries"
                        .Category = "H&H Modeling"
                        .Description = "Arc Hydro Accumulate Incremental Time Series function"
                        .DisplayName = "Accumulate Incremental TimeSeries"
                        .Factory = pFF
                    End With


                ' Here the return value was never assigned, so the function returns Nothing.
                ' Clearing pFunctionName only drops the local reference to the unused object.
                Case Else
                    'in case of unknown name - no description - the ahgp.xml should not include
                    'an entry for this GP function
                    pFunctionName = Nothing
            End Select

        Catch ex As Exception
            ' Exceptions while filling in the name object return Nothing for that tool.
            GetFunctionName = Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Lists every tool the factory exposes, in the order the tools are added. Each entry comes
    ''' from GetFunctionName, so a string added here must have a matching case there, or Nothing is
    ''' added in its place.
    ''' </summary>
    Public Function GetFunctionNames() As ESRI.ArcGIS.Geodatabase.IEnumGPName Implements IGPFunctionFactory.GetFunctionNames

        Try
            Dim nameArray As IArray

            ' EnumGPNameClass implements both IArray and IEnumGPName, so it is filled as an array
            ' and returned as the enumerator.
            nameArray = New EnumGPNameClass


            'setup tools
            nameArray.Add(GetFunctionName("CreateArcHydroConfig"))
            ' Where a tool appears comes from its Category, not from its position here; this order
            ' only sets the enumeration sequence.
            nameArray.Add(GetFunctionName("OpenArcHydroConfig"))
            nameArray.Add(GetFunctionName("CreateTargetLocations"))

            'terrain preprocessing
            nameArray.Add(GetFunctionName("DEMReconditioning"))
            nameArray.Add(GetFunctionName("FillSinks"))
            nameArray.Add(GetFunctionName("FlowDirection"))
            nameArray.Add(GetFunctionName("FlowDirWithSinks"))
            nameArray.Add(GetFunctionName("AssignStreamSlope"))
            nameArray.Add(GetFunctionName("BurnStreamSlope"))
            nameArray.Add(GetFunctionName("SinkPrescreen"))
            nameArray.Add(GetFunctionName("SinkEvaluation"))
            nameArray.Add(GetFunctionName("SinkSelection"))

            ' LevelDEM is listed with the sink tools, although its category string is the same as
            ' theirs in any case.
            nameArray.Add(GetFunctionName("LevelDEM"))

            'vector stream def
            nameArray.Add(GetFunctionName("DrainageLineFromStream"))
            ' The vector stream definition tools follow; each string matches a GetFunctionName
            ' case.
            nameArray.Add(GetFunctionName("StreamSegmentationFromDrainageLine"))
            nameArray.Add(GetFunctionName("CombineStreamLinkAndSinkLink"))
            nameArray.Add(GetFunctionName("DrainagePointProcessing"))

            'global terrain batch processing
            nameArray.Add(GetFunctionName("BatchDendriticTerrainPrepro"))

            'raster stream def
            nameArray.Add(GetFunctionName("FlowAccumulation"))
            ' StreamDefinition is added after FlowAccumulation here, while FillSinks through
            ' SinkSelection come earlier; none of this affects how the tools resolve.
            nameArray.Add(GetFunctionName("StreamDefinition"))

            nameArray.Add(GetFunctionName("StreamSegmentation"))

            'vector stream seg
            nameArray.Add(GetFunctionName("DrainageLineProcessing"))

            'watershed delineation
            nameArray.Add(GetFunctionName("CatchmentGridDelineation"))
            ' The catchment tools are listed together, and all of them use the "Terrain
            ' Preprocessing" category.
            nameArray.Add(GetFunctionName("CatchmentPolyProcessing"))
            nameArray.Add(GetFunctionName("AdjointCatchment"))

            nameArray.Add(GetFunctionName("FlowDirectionWithStreams"))
            ' BuildWalls and FlowDirectionWithStreams are listed here although their metadata is
            ' also terrain preprocessing.
            nameArray.Add(GetFunctionName("BuildWalls"))

            nameArray.Add(GetFunctionName("AssignHydroID"))
            nameArray.Add(GetFunctionName("FindNextDownstreamLine"))
            ' The three attribute tools end this group before the utility tools.
            nameArray.Add(GetFunctionName("GenerateFNodeTNode"))

            'utilities
            nameArray.Add(GetFunctionName("CreateThiessenPolygons"))
            nameArray.Add(GetFunctionName("IntersectAreas"))
            ' These three strings resolve to the "Utility" category in GetFunctionName.
            nameArray.Add(GetFunctionName("WeightedAverage"))

            nameArray.Add(GetFunctionName("CreateGreenAmptParamRasters"))
            nameArray.Add(GetFunctionName("ComputeGreenAmptParameters"))
            nameArray.Add(GetFunctionName("ComputeGreenAmptExcessRain"))
            nameArray.Add(GetFunctionName("ExportToICPRGAParams"))
            nameArray.Add(GetFunctionName("ExportToICPRGARainfallExcess"))
            ' The last tool added; a new tool must be added here as well as in the other two
            ' methods to be visible.
            nameArray.Add(GetFunctionName("AccumulateIncrementalTimeSeries"))

            ' Returns the filled array through its IEnumGPName interface.
            GetFunctionNames = nameArray

        Catch ex As Exception
            ' Unlike the other methods, a failure here is shown to the user in a message box
            ' before the function returns Nothing.
            MsgBox("GetFunctionNames: " + ex.ToString)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Display name of the whole factory, shown as the toolbox that holds these tools.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunctionFactory.Name
        Get
            Return "Arc Hydro Tools"

        End Get
    End Property


End Class
