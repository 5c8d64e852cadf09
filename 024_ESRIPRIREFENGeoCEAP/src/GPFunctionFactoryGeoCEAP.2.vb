Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices

''' <summary>
''' The three GUIDs are the COM class, interface and event ids. Registered tools and saved models
''' find the factory by them, so they must stay fixed.
''' </summary>
<ComClass("79087d38-db3c-4d9a-afe7-a7f892ecd714", "aa88f27b-e15b-43d3-9e4c-65030e5cca8b", "6b6910b1-4a89-488c-a56a-cd73f3312421"), _
ProgId("ESRI.PRIREFEN.GeoCEAP.GPFunctionFactoryGeoCEAP")>
Public Class GPFunctionFactoryGeoCEAP
    Implements IGPFunctionFactory

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, and adds the factory to the geoprocessing
    ''' function factory category.
    ''' </summary>
    <ComRegisterFunction()>
    <ComVisible(False)>
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()>
    <ComVisible(False)>
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces print as literal braces. For the class id above this gives
        ' HKEY_CLASSES_ROOT\CLSID\{79087d38-db3c-4d9a-afe7-a7f892ecd714}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        GPFunctionFactories.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Must build the same key string as registration so the same entry is removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        GPFunctionFactories.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "IGPFunctionFactory Interface Members"

    '------------------get the name of the GP function factory
    Public ReadOnly Property Name() As String Implements IGPFunctionFactory.Name
        Get
            Name = "GeoCEAP Tools"
        End Get
    End Property

    '----------------get the command name of the GP function factory
    Public ReadOnly Property [Alias]() As String Implements IGPFunctionFactory.Alias
        Get
            ' This is the toolbox alias that callers use to qualify the tool names.
            [Alias] = "geoceap"
        End Get
    End Property

    '------------------get the UID name of the GP function factory
    Public ReadOnly Property CLSID() As UID Implements IGPFunctionFactory.CLSID
        Get
            Dim clsUID As UID
            clsUID = New UID
            Try
                ' The value is the ProgId string, which must match the ProgId attribute on the
                ' class. If the assignment throws, the error is swallowed and the property returns
                ' Nothing.
                clsUID.Value = "ESRI.PRIREFEN.GeoCEAP.GPFunctionFactoryGeoCEAP"
                CLSID = clsUID
            Catch ex As Exception
            End Try
        End Get
    End Property

    'Accepts the name of a GP function and returns the corresponding IGPFunction to help dispatch to the concrete function.  
    'Note: If the Name passed is not recognized as one of the functions implemented then the function should return Nothing.
    Public Function GetFunction(ByVal Name As String) As IGPFunction Implements IGPFunctionFactory.GetFunction
        Try

            Dim retFunc As IGPFunction
            ' Select Case compares names case-sensitively by default. Each string here must match
            ' exactly the string used in GetFunctionName and GetFunctionNames.
            Select Case Name
                Case "GenerateReach"
                    retFunc = New GPGenerateReach
                Case "ReachInletOutletArea"
                    retFunc = New GPReachInletOutletArea
                Case "StructureManagement"
                    retFunc = New GPStructureManagement
                Case "ReservoirPondChar"
                    retFunc = New GPReservoirPondCharacterization
                Case "SHRUExpansion"
                    retFunc = New GPSHRUExpansion
                Case "PctAreaReduction"
                    retFunc = New GPPctAreaReduction
                Case "MaxAreaReduction"
                    retFunc = New GPMaxAreaReduction
                Case "LookupReduction"
                    retFunc = New GPLookupReduction
                Case "ConsolidateRows"
                    retFunc = New GPConsolidateRows
                Case "HydricSoilExclusion"
                    retFunc = New GPHydricSoilExclusion
                Case Else
                    retFunc = Nothing
            End Select
            ' An unknown name gives Nothing, as does a tool constructor that throws.
            GetFunction = retFunc

        Catch ex As Exception
            GetFunction = Nothing
        Finally

        End Try
    End Function

    'Accepts the name of a GP function and returns the corresponding iGPName to help reconstruct the IGPValue from persisted XML.
    'Note: If the Name passed is not recognized as one of the functions implemented then the function should return Nothing.
    Public Function GetFunctionName(ByVal Name As String) As IGPName Implements IGPFunctionFactory.GetFunctionName
        Try
            ' A new factory instance is stored on each name so the tool can later be recreated
            ' from the name alone.
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
            ' Only one name object is created per call, and whichever case matches fills it in.
            Dim gpFunctionName As IGPFunctionName = New GPFunctionNameClass

            ' This stays Nothing unless a case matches, so an unrecognized name returns Nothing.
            Dim funcName As IGPName = Nothing
            Select Case Name
                Case "GenerateReach"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        ' The Name set here must equal the case string, because it is what later
                        ' gets passed back to GetFunction.
                        .Name = "GenerateReach"
                        ' All tools share this category, so they appear together in one toolset.
                        .Category = "GeoCEAP"
                        .DisplayName = "Generate Reach"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case "ReachInletOutletArea"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        .Name = "ReachInletOutletArea"
                        .Category = "GeoCEAP"
                        .DisplayName = "Reach Inlet/Outlet Area"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case "StructureManagement"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        .Name = "StructureManagement"
                        .Category = "GeoCEAP"
                        .DisplayName = "Structure Management"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case "ReservoirPondChar"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        .Name = "ReservoirPondChar"
                        .Category = "GeoCEAP"
                        .DisplayName = "Reservoir/Pond Characterization"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case "SHRUExpansion"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        .Name = "SHRUExpansion"
                        .Category = "GeoCEAP"
                        .DisplayName = "SHRU Expansion"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case "PctAreaReduction"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        .Name = "PctAreaReduction"
                        .Category = "GeoCEAP"
                        .DisplayName = "Percentage Area Reduction"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case "MaxAreaReduction"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        .Name = "MaxAreaReduction"
                        .Category = "GeoCEAP"
                        .DisplayName = "Maximum Area Reduction"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case "LookupReduction"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        .Name = "LookupReduction"
                        .Category = "GeoCEAP"
                        .DisplayName = "Lookup Reduction"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case "ConsolidateRows"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        .Name = "ConsolidateRows"
                        .Category = "GeoCEAP"
                        .DisplayName = "Consolidate Rows"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case "HydricSoilExclusion"
                    Dim gpName As IGPName = DirectCast(gpFunctionName, IGPName)
                    With gpName
                        .Name = "HydricSoilExclusion"
                        .Category = "GeoCEAP"
                        .DisplayName = "Hydric Soil Exclusion"
                        .Factory = factory
                    End With
                    funcName = gpName
                Case Else
                    gpFunctionName = Nothing
            End Select
            GetFunctionName = funcName

        Catch ex As Exception
            ' A failure while building the name also returns Nothing instead of raising.
            GetFunctionName = Nothing
        End Try
    End Function

    'Returns an IEnumGPName that contains the GPFunctionNames of all the custom functions the Factory intends to implement or extend.
    Public Function GetFunctionNames() As IEnumGPName Implements IGPFunctionFactory.GetFunctionNames
        Try
            'Note: GetFunctionName returns an IGPName and IEnumGPName derives from IEnumerable in the form of IEnumVariant that requires 
            'IGPValues to be returned. GPName represents the name of a GPValue so it can be wrapped in an GPValue for returning through 
            'this interface. For more information refer to the ArcGIS Desktop Help topic "Interfaces you can implement to create a 
            'geoprocessing function factory".
            Dim names As IArray
            ' EnumGPName serves as both the IArray being filled and the IEnumGPName returned.
            names = New EnumGPName
            ' This list must be kept in step with both Select Case blocks. A name missing from
            ' either one adds Nothing to the array.
            names.Add(GetFunctionName("GenerateReach"))
            names.Add(GetFunctionName("ReachInletOutletArea"))
            names.Add(GetFunctionName("StructureManagement"))
            names.Add(GetFunctionName("ReservoirPondChar"))
            names.Add(GetFunctionName("SHRUExpansion"))
            names.Add(GetFunctionName("PctAreaReduction"))
            names.Add(GetFunctionName("MaxAreaReduction"))
            names.Add(GetFunctionName("LookupReduction"))
            names.Add(GetFunctionName("ConsolidateRows"))
            names.Add(GetFunctionName("HydricSoilExclusion"))
            GetFunctionNames = names
        Catch ex As Exception
            ' On failure the user sees a message box and the function returns Nothing.
            MsgBox("GetFunctionNames: " & ex.ToString)
        End Try
    End Function

    ' Returns the environment variables available within tools created by this function factory.
    Public Function GetFunctionEnvironments() As IEnumGPEnvironment Implements IGPFunctionFactory.GetFunctionEnvironments
        ' Returning Nothing means the tools expose no extra environment settings.
        Dim envCol As IEnumGPEnvironment = Nothing

        GetFunctionEnvironments = envCol
    End Function

#End Region
End Class
