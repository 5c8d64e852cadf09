' Exposes a set of GeoHMS geoprocessing tools to ArcGIS as one COM-registered function factory
' with the alias "geohms". Registering the assembly adds the class to the ArcGIS geoprocessing
' function factory category, which lets the geoprocessing framework find it. The framework
' enumerates tools through GetFunctionNames, which builds each entry by calling GetFunctionName.
' It then asks GetFunction for an instance of the chosen tool. The name strings in GetFunction,
' GetFunctionName and GetFunctionNames must match each other exactly, or a listed tool cannot be
' created.
Imports System.Runtime.InteropServices

<ComClass("4ab6c721-c2f7-43e8-b22f-c6cd2cb6c2d0", "a3f7ed00-2594-4d20-bf20-e12e0d3768bd", "a84b0ca5-96f0-4356-8f1e-ca5d944ee958") _
, ProgId("ESRI.PRIREFEN.FendeTo.GPFunctionFactoryGeoHMS")> _
Public Class GPFunctionFactoryGeoHMS
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory

#Region "Component Category Registration"

    ''' <summary>
    ''' Runs when the assembly is registered for COM, for example through regasm. ComVisible(False)
    ''' keeps this helper off the COM interface of the class.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Counterpart of RegisterFunction that runs during COM unregistration, so the factory leaves
    ''' the ArcGIS category when the assembly is removed.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Adds the class's registry key to the geoprocessing function factory component category so
    ''' ArcGIS can discover the factory.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string become literal braces, so a GUID g produces the
        ' key HKEY_CLASSES_ROOT\CLSID\{g}.
        ESRI.ArcGIS.ADF.CATIDs.GPFunctionFactories.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    ''' <summary>
    ''' Removes the same key from the category and must build the identical path string used at
    ''' registration.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Uses the same brace-wrapped GUID format as registration, so the category entry written
        ' earlier is the one removed.
        ESRI.ArcGIS.ADF.CATIDs.GPFunctionFactories.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

#End Region

#Region "GPFunctionFactory Members"

    ''' <summary>
    ''' The short prefix that identifies this toolbox's functions within the geoprocessing
    ''' framework.
    ''' </summary>
    Public ReadOnly Property [Alias]() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.[Alias]
        Get
            Return "geohms"
        End Get
    End Property

    ''' <summary>
    ''' Identifies the factory to ArcGIS by a UID whose value is the ProgId string, not the raw
    ''' GUID.
    ''' </summary>
    Public ReadOnly Property CLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.CLSID
        Get
            ' Any failure while building the UID is swallowed, and the property then returns
            ' Nothing.
            Try
                Dim pUID As ESRI.ArcGIS.esriSystem.UIDClass = New ESRI.ArcGIS.esriSystem.UIDClass
                ' The UID value must equal the ProgId declared on the class, or the framework
                ' cannot resolve the factory back to this component.
                CType(pUID, ESRI.ArcGIS.esriSystem.IUID).Value = "ESRI.PRIREFEN.FendeTo.GPFunctionFactoryGeoHMS"
                ' Assigning to the property name sets the value the getter returns.
                CLSID = pUID
            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps a tool name to a new instance of its tool class, so each call returns a fresh object.
    ''' </summary>
    Public Function GetFunction(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPFunction Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunction
        Try


            ' Matching follows Select Case string comparison under the project's Option Compare
            ' setting. A name with no matching Case leaves the Select without a Return, so the
            ' function returns Nothing.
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
            End Select

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the catalog entry for one tool: its internal name, its toolbox category, its
    ''' description, its display name and the factory that can create it.
    ''' </summary>
    Public Function GetFunctionName(ByVal Name As String) As ESRI.ArcGIS.Geodatabase.IGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionName
        Try


            ' Each entry's Factory points to a new instance of this class rather than to the
            ' current object, so entries do not keep the calling instance alive.
            Dim thisFact As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            ' A new function-name object is created on every call, so entries returned for
            ' different names are independent objects.
            Dim pFN As ESRI.ArcGIS.Geoprocessing.IGPFunctionName = New ESRI.ArcGIS.Geoprocessing.GPFunctionNameClass
            ' Starts as Nothing so that any name not handled below returns Nothing.
            Dim pName As ESRI.ArcGIS.Geodatabase.IGPName = Nothing

            ' Category values group the tools into three folders: "Basin Characteristics",
            ' "Hydrologic Parameters" and "Utility". Name must match the key used in GetFunction,
            ' because the framework passes it back there to create the tool.
            Select Case Name
                Case "RiverLength"
                    ' pName and pFN refer to the same object. Properties set through the IGPName
                    ' view are the ones the framework reads.
                    pName = pFN
                    pName.Name = "RiverLength"
                    pName.Category = "Basin Characteristics"
                    pName.Description = "GeoHMS River Length function"
                    pName.DisplayName = "River Length"
                    pName.Factory = thisFact
                Case "RiverSlope"
                    pName = pFN
                    pName.Name = "RiverSlope"
                    pName.Category = "Basin Characteristics"
                    pName.Description = "GeoHMS River Slope function"
                    pName.DisplayName = "River Slope"
                    pName.Factory = thisFact
                Case "BasinSlope"
                    pName = pFN
                    pName.Name = "BasinSlope"
                    pName.Category = "Basin Characteristics"
                    pName.Description = "GeoHMS Basin Slope function"
                    pName.DisplayName = "Basin Slope"
                    pName.Factory = thisFact
                Case "LongestFlowpath"
                    pName = pFN
                    pName.Name = "LongestFlowpath"
                    pName.Category = "Basin Characteristics"
                    pName.Description = "GeoHMS Longest Flowpath function"
                    pName.DisplayName = "Longest Flowpath"
                    pName.Factory = thisFact
                Case "BasinCentroid"
                    pName = pFN
                    pName.Name = "BasinCentroid"
                    pName.Category = "Basin Characteristics"
                    pName.Description = "GeoHMS Basin Centriod function"
                    pName.DisplayName = "Basin Centroid"
                    pName.Factory = thisFact
                Case "CentroidElevation"
                    pName = pFN
                    pName.Name = "CentroidElevation"
                    pName.Category = "Basin Characteristics"
                    pName.Description = "GeoHMS Centroid Elevation function"
                    pName.DisplayName = "Centroid Elevation"
                    pName.Factory = thisFact
                Case "CentroidalLongestFlowpath"
                    pName = pFN
                    pName.Name = "CentroidalLongestFlowpath"
                    pName.Category = "Basin Characteristics"
                    pName.Description = "GeoHMS Centroid Longest Flow Path function"
                    pName.DisplayName = "Centroidal Longest Flowpath"
                    pName.Factory = thisFact
                Case "SelectHMSProcesses"
                    pName = pFN
                    pName.Name = "SelectHMSProcesses"
                    pName.Category = "Hydrologic Parameters"
                    pName.Description = "GeoHMS Select HMS Processes function"
                    pName.DisplayName = "Select HMS Processes"
                    pName.Factory = thisFact
                Case "RiverAutoName"
                    pName = pFN
                    pName.Name = "RiverAutoName"
                    pName.Category = "Hydrologic Parameters"
                    pName.Description = "GeoHMS River Auto Name function"
                    pName.DisplayName = "River Auto Name"
                    pName.Factory = thisFact
                Case "BasinAutoName"
                    pName = pFN
                    pName.Name = "BasinAutoName"
                    pName.Category = "Hydrologic Parameters"
                    pName.Description = "GeoHMS Basin Auto Name function"
                    pName.DisplayName = "Basin Auto Name"
                    pName.Factory = thisFact
                Case "SubbasinParametersFromRaster"
                    pName = pFN
                    pName.Name = "SubbasinParametersFromRaster"
                    pName.Category = "Hydrologic Parameters"
                    pName.Description = "GeoHMS Subbasin Parameter from Raster function"
                    pName.DisplayName = "Subbasin Parameters From Raster"
                    pName.Factory = thisFact
                Case "SubbasinParametersFromFeatures"
                    pName = pFN
                    pName.Name = "SubbasinParametersFromFeatures"
                    pName.Category = "Hydrologic Parameters"
                    pName.Description = "GeoHMS Subbasin Parameter from Features function"
                    pName.DisplayName = "Subbasin Parameters From Features"
                    pName.Factory = thisFact
                Case "GenerateCNGrid"
                    pName = pFN
                    pName.Name = "GenerateCNGrid"
                    pName.Category = "Utility"
                    pName.Description = "GeoHMS Generate CN Grid function"
                    pName.DisplayName = "Generate CN Grid"
                    pName.Factory = thisFact
                Case "GageThiessenPolygon"
                    pName = pFN
                    pName.Name = "GageThiessenPolygon"
                    pName.Category = "Utility"
                    pName.Description = "GeoHMS Thiessen Polygon function"
                    pName.DisplayName = "GageThiessen Polygon"
                    pName.Factory = thisFact
                Case "AddLatitudeLongitude"
                    pName = pFN
                    pName.Name = "AddLatitudeLongitude"
                    pName.Category = "Utility"
                    pName.Description = "GeoHMS Add Latitude Longtitude function"
                    pName.DisplayName = "Add Latitude Longitude"
                    pName.Factory = thisFact
                Case "GenerateDSSfromASCIIGrid"
                    pName = pFN
                    pName.Name = "GenerateDSSfromASCIIGrid"
                    pName.Category = "Utility"
                    pName.Description = "GeoHMS ASCII Grid to DSS function"
                    pName.DisplayName = "Generate DSS from ASCII Grid"
                    pName.Factory = thisFact
                Case "GenerateASCIIGrid"
                    pName = pFN
                    pName.Name = "GenerateASCIIGrid"
                    pName.Category = "Utility"
                    pName.Description = "GeoHMS Generate ASCII Grid function"
                    pName.DisplayName = "Generate ASCII Grid"
                    pName.Factory = thisFact
                Case "FeatureToRaster"
                    pName = pFN
                    pName.Name = "FeatureToRaster"
                    pName.Category = "Utility"
                    pName.Description = "GeoHMS Feature To Raster function"
                    pName.DisplayName = "Feature To Raster"
                    pName.Factory = thisFact
                ' For an unknown name pName is never assigned, so the function returns Nothing.
                Case Else
                    pFN = Nothing
            End Select

            ' Returns the single object filled in by the matching Case.
            Return pName

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Supplies the tool list the framework shows, built by calling GetFunctionName once for each
    ''' of the 18 names handled in GetFunction.
    ''' </summary>
    Public Function GetFunctionNames() As ESRI.ArcGIS.Geodatabase.IEnumGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionNames
        Try
            ' The order of the Add calls below sets the order in which the tools are enumerated.
            Dim values As New ESRI.ArcGIS.Geoprocessing.EnumGPNameClass()
            ' If a name here were missing from GetFunctionName's cases, Nothing would be added to
            ' the enumeration.
            values.Add(GetFunctionName("RiverLength"))
            values.Add(GetFunctionName("RiverSlope"))
            values.Add(GetFunctionName("BasinSlope"))
            values.Add(GetFunctionName("LongestFlowpath"))
            values.Add(GetFunctionName("BasinCentroid"))
            values.Add(GetFunctionName("CentroidElevation"))
            values.Add(GetFunctionName("CentroidalLongestFlowpath"))
            values.Add(GetFunctionName("SelectHMSProcesses"))
            values.Add(GetFunctionName("RiverAutoName"))
            values.Add(GetFunctionName("BasinAutoName"))
            values.Add(GetFunctionName("SubbasinParametersFromRaster"))
            values.Add(GetFunctionName("SubbasinParametersFromFeatures"))
            values.Add(GetFunctionName("GenerateCNGrid"))
            values.Add(GetFunctionName("GenerateDSSfromASCIIGrid"))
            values.Add(GetFunctionName("GageThiessenPolygon"))
            values.Add(GetFunctionName("AddLatitudeLongitude"))
            values.Add(GetFunctionName("GenerateASCIIGrid"))
            values.Add(GetFunctionName("FeatureToRaster"))
            Return values
        Catch ex As Exception
            MsgBox("GetFunctionNames: " & ex.ToString())
        End Try
    End Function

    ''' <summary>
    ''' The human-readable title of the factory, distinct from the short alias "geohms".
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.Name
        Get
            Return "GeoHMS Tools"
        End Get
    End Property

    ''' <summary>
    ''' The body is empty, so the function returns Nothing and the factory supplies no extra
    ''' geoprocessing environments.
    ''' </summary>
    Public Function GetFunctionEnvironments() As ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionEnvironments

    End Function

#End Region

End Class
