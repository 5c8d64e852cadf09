' Publishes ten geoprocessing tools to ArcGIS through a COM-registered function factory. When the
' assembly is registered or unregistered, the class's CLSID key is added to or removed from the
' geoprocessing function factory category so the framework can find it. GetFunctionNames builds
' the tool list by calling GetFunctionName once per tool. Each resulting name object carries a new
' factory instance, through which the framework later calls GetFunction with the same string to
' create the tool. The tool name strings are the only link among these three methods, so they must
' match exactly in all of them.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

<Guid("79087d38-db3c-4d9a-afe7-a7f892ecd714")>
<ProgId("ESRI.PRIREFEN.GeoCEAP.GPFunctionFactoryGeoCEAP")>
<ComClass("79087d38-db3c-4d9a-afe7-a7f892ecd714", "aa88f27b-e15b-43d3-9e4c-65030e5cca8b", "6b6910b1-4a89-488c-a56a-cd73f3312421")>
Public Class GPFunctionFactoryGeoCEAP
    Implements IGPFunctionFactory
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration of the assembly; ComVisible(False) keeps this helper off the
    ''' class's COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Type.GUID formats without braces, so the doubled braces in the format string add literal
        ' ones, giving a key of the form HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registration in this category is what makes the factory's tools visible to the
        ' geoprocessing framework.
        GPFunctionFactories.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Mirrors the registration step with the same key, so the category entry is removed when
        ' the assembly is unregistered.
        GPFunctionFactories.Unregister(regKey)
    End Sub

#End Region


    Public ReadOnly Property [Alias] As String Implements IGPFunctionFactory.Alias
        Get
            ' The short alias that geoprocessing attaches to this factory's tool names, kept
            ' lowercase and without spaces.
            Return "geoceap"
        End Get
    End Property


    'Editing the UID is not required. UID Value needs to remain the same as an instance of a
    'class is persisted with the UID and used when the instance is returned to the system.
    Public ReadOnly Property CLSID As UID Implements IGPFunctionFactory.CLSID
        Get
            ' Stays Nothing when setting the UID value fails, so the property then returns Nothing
            ' rather than raising an error.
            Dim pCLSID As UID = Nothing
            Dim pUID As UID = New UID()
            Try
                ' UID.Value accepts a ProgID string, which must match the ProgId attribute on the
                ' class for the lookup to resolve.
                pUID.Value = "ESRI.PRIREFEN.GeoCEAP.GPFunctionFactoryGeoCEAP"
                pCLSID = pUID
            Catch ex As Exception
                'Nothing
            End Try
            Return pCLSID

        End Get
    End Property

    Function GetFunction(ByVal Name As String) As IGPFunction Implements IGPFunctionFactory.GetFunction
        Try

            ' String Select Case compares case-sensitively under the default Option Compare
            ' Binary, so "generatereach" would fall to Case Else.
            Select Case Name
                Case "GenerateReach"
                    Return New GPGenerateReach()
                Case "ReachInletOutletArea"
                    Return New GPReachInletOutletArea()
                Case "StructureManagement"
                    Return New GPStructureManagement()
                Case "ReservoirPondChar"
                    Return New GPReservoirPondCharacterization()
                Case "SHRUExpansion"
                    Return New GPSHRUExpansion()
                Case "PctAreaReduction"
                    Return New GPPctAreaReduction()
                Case "MaxAreaReduction"
                    Return New GPMaxAreaReduction()
                Case "LookupReduction"
                    Return New GPLookupReduction()
                Case "ConsolidateRows"
                    Return New GPConsolidateRows()
                Case "HydricSoilExclusion"
                    Return New GPHydricSoilExclusion()
                ' Unknown names yield Nothing, and the catch below also turns a failing tool
                ' constructor into Nothing.
                Case Else
                    Return Nothing
            End Select

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Function GetFunctionName(ByVal Name As String) As IGPName Implements IGPFunctionFactory.GetFunctionName
        Try
            ' Each name object gets its own new factory, which the framework uses later to turn
            ' the name back into a tool via GetFunction.
            Dim pGPFnFtyExample As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP()
            ' pFn and pGpName refer to the same GPFunctionName object; the IGPName view is used
            ' only to set the common properties.
            Dim pFn As IGPFunctionName = New GPFunctionName
            Dim pGpName As IGPName = Nothing
            Select Case Name
                Case "GenerateReach"
                    pGpName = pFn
                    pGpName.Name = "GenerateReach"
                    ' Every tool shares this category, which groups them together when the tools
                    ' are listed.
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "Generate Reach"
                    pGpName.Factory = pGPFnFtyExample
                Case "ReachInletOutletArea"
                    pGpName = pFn
                    pGpName.Name = "ReachInletOutletArea"
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "Reach Inlet/Outlet Area"
                    pGpName.Factory = pGPFnFtyExample
                Case "StructureManagement"
                    pGpName = pFn
                    pGpName.Name = "StructureManagement"
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "Structure Management"
                    pGpName.Factory = pGPFnFtyExample
                Case "ReservoirPondChar"
                    pGpName = pFn
                    pGpName.Name = "ReservoirPondChar"
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "Reservoir/Pond Characterization"
                    pGpName.Factory = pGPFnFtyExample
                Case "SHRUExpansion"
                    pGpName = pFn
                    pGpName.Name = "SHRUExpansion"
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "SHRU Expansion"
                    pGpName.Factory = pGPFnFtyExample
                Case "PctAreaReduction"
                    pGpName = pFn
                    pGpName.Name = "PctAreaReduction"
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "Percentage Area Reduction"
                    pGpName.Factory = pGPFnFtyExample
                Case "MaxAreaReduction"
                    pGpName = pFn
                    pGpName.Name = "MaxAreaReduction"
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "Maximum Area Reduction"
                    pGpName.Factory = pGPFnFtyExample
                Case "LookupReduction"
                    pGpName = pFn
                    pGpName.Name = "LookupReduction"
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "Lookup Reduction"
                    pGpName.Factory = pGPFnFtyExample
                Case "ConsolidateRows"
                    pGpName = pFn
                    pGpName.Name = "ConsolidateRows"
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "Consolidate Rows"
                    pGpName.Factory = pGPFnFtyExample
                Case "HydricSoilExclusion"
                    pGpName = pFn
                    pGpName.Name = "HydricSoilExclusion"
                    pGpName.Category = "GeoCEAP"
                    pGpName.DisplayName = "Hydric Soil Exclusion"
                    pGpName.Factory = pGPFnFtyExample
                Case Else
                    ' pGpName is still Nothing here, so an unrecognised name returns Nothing.
                    pFn = Nothing
            End Select
            Return pGpName

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Function GetFunctionNames() As IEnumGPName Implements IGPFunctionFactory.GetFunctionNames
        Try
            ' The EnumGPName object is filled through its IArray interface and then returned as
            ' the IEnumGPName the interface requires.
            Dim pArrayGPNames As IArray = New EnumGPName()
            ' The order of these Add calls is the order in which the tools are enumerated.
            pArrayGPNames.Add(GetFunctionName("GenerateReach"))
            pArrayGPNames.Add(GetFunctionName("ReachInletOutletArea"))
            pArrayGPNames.Add(GetFunctionName("StructureManagement"))
            pArrayGPNames.Add(GetFunctionName("ReservoirPondChar"))
            pArrayGPNames.Add(GetFunctionName("SHRUExpansion"))
            pArrayGPNames.Add(GetFunctionName("PctAreaReduction"))
            pArrayGPNames.Add(GetFunctionName("MaxAreaReduction"))
            pArrayGPNames.Add(GetFunctionName("LookupReduction"))
            pArrayGPNames.Add(GetFunctionName("ConsolidateRows"))
            pArrayGPNames.Add(GetFunctionName("HydricSoilExclusion"))

            Return pArrayGPNames
        Catch ex As Exception
            ' Any failure is shown to the user in a message box, and execution then falls through
            ' to return Nothing below.
            MsgBox("GetFunctionNames: " & ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike Alias, this is a readable display name for the factory itself rather than a tag on
    ''' individual tool names.
    ''' </summary>
    Public ReadOnly Property Name As String Implements IGPFunctionFactory.Name
        Get
            Return "GeoCEAP Tools" 'This name should be unique and used to identify your custom functions 
            'when browsing for functions in ArcCatalog.
        End Get
    End Property

    'No need for custom environments.
    Function GetFunctionEnvironments() As IEnumGPEnvironment Implements IGPFunctionFactory.GetFunctionEnvironments
        ' Returning Nothing adds no factory-specific environment settings to these tools.
        Return Nothing
    End Function

End Class
