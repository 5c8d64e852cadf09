' Exposes a fixed set of eighteen geoprocessing tools to ArcGIS as one function factory, which is
' added to the GP function factory component category when the assembly is COM-registered. Each
' tool is identified by a string key. GetFunction turns a key into a new tool object,
' GetFunctionName turns the same key into a name object carrying category, labels and a factory
' link, and GetFunctionNames builds the full list by calling GetFunctionName for each key in a
' fixed order. The three members share no state, so what ties them together is that their key
' strings match exactly. Lookups that fail or throw give Nothing instead of raising;
' GetFunctionNames also shows a message box.
Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog



''' <summary>
''' The first GUID is the class ID that registration later reads back through registerType.GUID, and
''' the ProgId string here must equal the value that CLSID returns.
''' </summary>
<ComClass("4ab6c721-c2f7-43e8-b22f-c6cd2cb6c2d0", "a3f7ed00-2594-4d20-bf20-e12e0d3768bd", "a84b0ca5-96f0-4356-8f1e-ca5d944ee958"), ProgId("ESRI.PRIREFEN.FendeTo.GPFunctionFactoryGeoHMS")>
Public Class GPFunctionFactoryGeoHMS
    Implements IGPFunctionFactory
#Region "Component Category Registration"

    ''' <summary>
    ''' Runs during COM registration of this type; ComVisible(False) keeps the helper off the COM
    ''' interface while the registration hook still runs.
    ''' </summary>
    <ComRegisterFunction()> <ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Mirrors RegisterFunction so that unregistering the assembly also removes the category entry.
    ''' </summary>
    <ComVisible(False)> <ComUnregisterFunction()> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal braces in String.Format, so the class GUID
        ' 4ab6c721-c2f7-43e8-b22f-c6cd2cb6c2d0 gives
        ' HKEY_CLASSES_ROOT\CLSID\{4ab6c721-c2f7-43e8-b22f-c6cd2cb6c2d0}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Placing the class in the GP function factories category is how ArcGIS finds this factory
        ' and lists its tools.
        ESRI.ArcGIS.ADF.CATIDs.GPFunctionFactories.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds exactly the same key as registration, otherwise the category entry would not be
        ' found and removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.GPFunctionFactories.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Maps a tool key to a new tool instance, so no two callers ever share a tool object. The keys
    ''' are the Name strings set in GetFunctionName, so renaming a tool means changing this case,
    ''' that case and the list in GetFunctionNames together.
    ''' </summary>
    Public Function GetFunction(ByVal Name As String) As IGPFunction Implements _
        IGPFunctionFactory.GetFunction
        Try
            Select Case Name
                Case "RiverLength"
                    Return New GPRiverLength
                Case "RiverSlope"
                    Return New GPRiverSlope
                Case "BasinSlope"
                    Return New GPBasinSlope
                Case "LongestFlowpath"
                    Return New GPLongestFlowPath
                Case "BasinCentroid"
                    Return New GPBasinCentroid
                Case "CentroidElevation"
                    Return New GPCentroidElevation
                Case "CentroidalLongestFlowpath"
                    Return New GPCentroidalLongestFlowPath
                Case "SelectHMSProcesses"
                    Return New GPSelectHMSProcesses
                Case "RiverAutoName"
                    Return New GPRiverAutoName
                Case "BasinAutoName"
                    Return New GPBasinAutoName
                Case "SubbasinParametersFromRaster"
                    Return New GPSubbasinParametersFromRaster
                Case "SubbasinParametersFromFeatures"
                    Return New GPSubbasinParametersFromFeatures
                Case "GenerateCNGrid"
                    Return New GPGenerateCNGrid
                Case "GenerateDSSfromASCIIGrid"
                    Return New GPGenerateDSSFromASCIIGrid
                Case "GageThiessenPolygon"
                    Return New GPGageThiessenPolygon
                Case "AddLatitudeLongitude"
                    Return New GPAddLatLong
                Case "GenerateASCIIGrid"
                    Return New GPGenerateAsciiGrid
                Case "FeatureToRaster"
                    Return New GPFeatureToRaster
                ' An unknown key falls through to here. A Nothing key compares as an empty string
                ' in VB and lands here too.
                Case Else
                    Return Nothing
            End Select
        Catch ex As Exception
            ' A tool constructor that throws is reported the same way as an unknown key: the
            ' caller gets Nothing and the exception is dropped.
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Builds the descriptive name object for one tool key, or returns Nothing for a key it does
    ''' not know.
    ''' </summary>
    Public Function GetFunctionName(ByVal Name As String) As IGPName Implements _
        IGPFunctionFactory.GetFunctionName

        Try
            ' A new factory is attached to each name instead of Me. The class keeps no instance
            ' state, so any instance resolves keys identically.
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoHMS()

            ' One name object is created up front. The matching case points gpName at it through
            ' the IGPName interface and fills it in with the With block.
            Dim functionName As IGPFunctionName = New GPFunctionNameClass()
            Dim gpName As IGPName = Nothing
            Select Case Name
                Case "RiverLength"
                    gpName = functionName
                    ' Name must equal the key GetFunction matches. DisplayName is the label users
                    ' see. Category files the tool under one of three groups: Basin
                    ' Characteristics, Hydrologic Parameters or Utility.
                    With gpName
                        .Name = "RiverLength"
                        .Category = "Basin Characteristics"
                        .Description = "GeoHMS River Length function"
                        .DisplayName = "River Length"
                        .Factory = factory
                    End With
                Case "RiverSlope"
                    gpName = functionName
                    With gpName
                        .Name = "RiverSlope"
                        .Category = "Basin Characteristics"
                        .Description = "GeoHMS River Slope function"
                        .DisplayName = "River Slope"
                        .Factory = factory
                    End With
                Case "BasinSlope"
                    gpName = functionName
                    With gpName
                        .Name = "BasinSlope"
                        .Category = "Basin Characteristics"
                        .Description = "GeoHMS Basin Slope function"
                        .DisplayName = "Basin Slope"
                        .Factory = factory
                    End With
                Case "LongestFlowpath"
                    gpName = functionName
                    With gpName
                        .Name = "LongestFlowpath"
                        .Category = "Basin Characteristics"
                        .Description = "GeoHMS Basin Slope function"
                        .DisplayName = "Longest Flowpath"
                        .Factory = factory
                    End With
                Case "BasinCentroid"
                    gpName = functionName
                    With gpName
                        .Name = "BasinCentroid"
                        .Category = "Basin Characteristics"
                        .Description = "GeoHMS Basin Centriod function"
                        .DisplayName = "Basin Centroid"
                        .Factory = factory
                    End With
                Case "CentroidElevation"
                    gpName = functionName
                    With gpName
                        .Name = "CentroidElevation"
                        .Category = "Basin Characteristics"
                        .Description = "GeoHMS Centroid Elevation function"
                        .DisplayName = "Centroid Elevation"
                        .Factory = factory
                    End With
                Case "CentroidalLongestFlowpath"
                    gpName = functionName
                    With gpName
                        .Name = "CentroidalLongestFlowpath"
                        .Category = "Basin Characteristics"
                        .Description = "GeoHMS Centroid Longest Flow Path function"
                        .DisplayName = "Centroidal Longest Flowpath"
                        .Factory = factory
                    End With
                Case "SelectHMSProcesses"
                    gpName = functionName
                    With gpName
                        .Name = "SelectHMSProcesses"
                        .Category = "Hydrologic Parameters"
                        .Description = "GeoHMS Select HMS Processes function"
                        .DisplayName = "Select HMS Processes"
                        .Factory = factory
                    End With
                Case "RiverAutoName"
                    gpName = functionName
                    With gpName
                        .Name = "RiverAutoName"
                        .Category = "Hydrologic Parameters"
                        .Description = "GeoHMS River Auto Name function"
                        .DisplayName = "River Auto Name"
                        .Factory = factory
                    End With
                Case "BasinAutoName"
                    gpName = functionName
                    With gpName
                        .Name = "BasinAutoName"
                        .Category = "Hydrologic Parameters"
                        .Description = "GeoHMS Basin Auto Name function"
                        .DisplayName = "Basin Auto Name"
                        .Factory = factory
                    End With
                Case "SubbasinParametersFromRaster"
                    gpName = functionName
                    With gpName
                        .Name = "SubbasinParametersFromRaster"
                        .Category = "Hydrologic Parameters"
                        .Description = "GeoHMS Subbasin Parameter from Raster function"
                        .DisplayName = "Subbasin Parameters From Raster"
                        .Factory = factory
                    End With
                Case "SubbasinParametersFromFeatures"
                    gpName = functionName
                    With gpName
                        .Name = "SubbasinParametersFromFeatures"
                        .Category = "Hydrologic Parameters"
                        .Description = "GeoHMS Subbasin Parameter from Features function"
                        .DisplayName = "Subbasin Parameters From Features"
                        .Factory = factory
                    End With
                Case "GenerateCNGrid"
                    gpName = functionName
                    With gpName
                        .Name = "GenerateCNGrid"
                        .Category = "Utility"
                        .Description = "GeoHMS Generate CN Grid function"
                        .DisplayName = "Generate CN Grid"
                        .Factory = factory
                    End With
                Case "GageThiessenPolygon"
                    gpName = functionName
                    With gpName
                        .Name = "GageThiessenPolygon"
                        .Category = "Utility"
                        .Description = "GeoHMS Thiessen Polygon function"
                        .DisplayName = "GageThiessen Polygon"
                        .Factory = factory
                    End With
                Case "AddLatitudeLongitude"
                    gpName = functionName
                    With gpName
                        .Name = "AddLatitudeLongitude"
                        .Category = "Utility"
                        .Description = "GeoHMS Add Latitude Longtitude function"
                        .DisplayName = "Add Latitude Longitude"
                        .Factory = factory
                    End With
                Case "GenerateDSSfromASCIIGrid"
                    gpName = functionName
                    With gpName
                        .Name = "GenerateDSSfromASCIIGrid"
                        .Category = "Utility"
                        .Description = "GeoHMS ASCII Grid to DSS function"
                        .DisplayName = "Generate DSS from ASCII Grid"
                        .Factory = factory
                    End With
                Case "GenerateASCIIGrid"
                    gpName = functionName
                    With gpName
                        .Name = "GenerateASCIIGrid"
                        .Category = "Utility"
                        .Description = "GeoHMS Generate ASCII Grid function"
                        .DisplayName = "Generate ASCII Grid"
                        .Factory = factory
                    End With
                Case "FeatureToRaster"
                    gpName = functionName
                    With gpName
                        .Name = "FeatureToRaster"
                        .Category = "Utility"
                        .Description = "GeoHMS Feature To Raster function"
                        .DisplayName = "Feature To Raster"
                        .Factory = factory
                    End With
                Case Else
                    ' An unknown key leaves gpName as Nothing, so Nothing is returned. Clearing
                    ' functionName only drops the unused name object.
                    functionName = Nothing
            End Select

            Return gpName
        Catch ex As Exception
            ' A failure while filling in the name object is also reported as Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists every tool by asking GetFunctionName for each key, and the order of the Add calls is
    ''' the order of enumeration. A new tool needs a line here as well as cases in GetFunctionName
    ''' and GetFunction. Without all three, it is either listed but cannot be created, or exists but
    ''' is never listed.
    ''' </summary>
    Public Function GetFunctionNames() As IEnumGPName Implements _
        IGPFunctionFactory.GetFunctionNames
        Try
            ' EnumGPNameClass implements both IArray, used here for Add, and IEnumGPName, the
            ' returned type, so one object acts as both builder and result.
            Dim gpNames As IArray = New EnumGPNameClass
            ' A key that GetFunctionName does not recognise would put Nothing into the list
            ' instead of being skipped.
            gpNames.Add(GetFunctionName("RiverLength"))
            gpNames.Add(GetFunctionName("RiverSlope"))
            gpNames.Add(GetFunctionName("BasinSlope"))
            gpNames.Add(GetFunctionName("LongestFlowpath"))
            gpNames.Add(GetFunctionName("BasinCentroid"))
            gpNames.Add(GetFunctionName("CentroidElevation"))
            gpNames.Add(GetFunctionName("CentroidalLongestFlowpath"))
            gpNames.Add(GetFunctionName("SelectHMSProcesses"))
            gpNames.Add(GetFunctionName("RiverAutoName"))
            gpNames.Add(GetFunctionName("BasinAutoName"))
            gpNames.Add(GetFunctionName("SubbasinParametersFromRaster"))
            gpNames.Add(GetFunctionName("SubbasinParametersFromFeatures"))
            gpNames.Add(GetFunctionName("GenerateCNGrid"))
            gpNames.Add(GetFunctionName("GenerateDSSfromASCIIGrid"))
            gpNames.Add(GetFunctionName("GageThiessenPolygon"))
            gpNames.Add(GetFunctionName("AddLatitudeLongitude"))
            gpNames.Add(GetFunctionName("GenerateASCIIGrid"))
            gpNames.Add(GetFunctionName("FeatureToRaster"))
            Return gpNames

        Catch ex As Exception
            ' The error is shown to the user. Because no Return is reached after the Catch, the
            ' function then yields Nothing.
            MsgBox(("GetFunctionNames: " + ex.ToString))
        End Try
    End Function

    Public ReadOnly Property Name() As String Implements _
        IGPFunctionFactory.Name
        Get
            ' Factory-level name, separate from the per-tool names and display names.
            Return "GeoHMS Tools"
        End Get
    End Property

    Public ReadOnly Property CLSID() As UID Implements _
        IGPFunctionFactory.CLSID
        Get
            ' An exception here is swallowed by the empty Catch, and the getter then returns
            ' Nothing.
            Try
                Dim classUid As UID = New UID
                ' The UID is given the ProgId string rather than the GUID. UID accepts either
                ' form, and this string has to match the ProgId attribute on the class.
                classUid.Value = "ESRI.PRIREFEN.FendeTo.GPFunctionFactoryGeoHMS"
                Return classUid
            Catch ex As Exception
            End Try
        End Get
    End Property

    Public Function GetFunctionEnvironments() _
        As ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment Implements _
        ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionEnvironments
        ' This function is not being used.  Environment settings should be automatically inferred.
        Return Nothing
    End Function

    Public ReadOnly Property [Alias]() As String Implements _
    IGPFunctionFactory.Alias
        Get
            ' Short alias that qualifies this factory's tool names, separate from the display Name
            ' above.
            Return "geohms"
        End Get
    End Property
End Class
