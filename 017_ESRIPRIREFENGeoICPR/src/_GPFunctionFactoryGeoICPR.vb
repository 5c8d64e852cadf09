' Exposes seven geoprocessing tools to ArcGIS through a function factory registered in the
' GPFunctionFactories category. The framework lists the tools by calling GetFunctionNames, which
' builds each name object through GetFunctionName. It later passes one of those names back to
' GetFunction to create the tool itself. The name strings in GetFunction, GetFunctionName and
' GetFunctionNames must match exactly, or a listed tool cannot be created. No state is shared
' between calls, and each request builds new objects.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices

<Guid("a5fdd5de-d7f6-4e6d-8ce1-c1740b560a95")> <ClassInterface(ClassInterfaceType.None)> <ComClass("a5fdd5de-d7f6-4e6d-8ce1-c1740b560a95", "dae60658-e15b-4720-8d32-28d793cc23ae", "8df46e1d-0182-46f5-8ee6-4c863772d0ff")> <ProgId("ESRI.PRIREFEN.GeoICPR.GPFunctionFactoryGeoICPR")> Public Class GPFunctionFactoryGeoICPR
    Implements IGPFunctionFactory


#Region " COM Registration Function(s) "
    ''' <summary>
    ''' Registration tools call this with the class type during COM registration; the category work
    ''' is left to the helper below.
    ''' </summary>
    <ComRegisterFunction()> <ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction()> <ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes that emit literal braces. For this class the key
        ' becomes HKEY_CLASSES_ROOT\CLSID\{a5fdd5de-d7f6-4e6d-8ce1-c1740b560a95}, the key form
        ' that the category registration expects.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        GPFunctionFactories.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as registration, so unregistering removes exactly the entry that
        ' registration added.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        GPFunctionFactories.Unregister(regKey)
    End Sub

#End Region

    ' This function factory provides the following functions. Obtain a function by requesting it
    ' by name from the factory's GetFunction method. Valid function names are:
    '	GenerateICPRNode()
    '	GenerateICPRLink
    '   GenerateICPRBasin()
    '   ImportFromICPR()
    '   MosaicFloodplains()
    '   FloodplainDelineationNode()
    '   FloodplainDelineationLink()

    Public ReadOnly Property [Alias]() As String Implements IGPFunctionFactory.[Alias]
        Get
            ' Geoprocessing uses this toolbox alias to qualify tool names in scripts, as in
            ' GenerateICPRNode_geoicpr.
            Return "geoicpr"
        End Get
    End Property

    Public ReadOnly Property CLSID() As UID Implements IGPFunctionFactory.CLSID
        Get
            ' The UID value is the same ProgID as the class's ProgId attribute, so the framework
            ' can recreate this factory from it. If an exception occurs, the property returns
            ' Nothing.
            Try
                Dim pUID As UID
                pUID = New UIDClass
                pUID.Value = "ESRI.PRIREFEN.GeoICPR.GPFunctionFactoryGeoICPR"
                Return pUID

            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Each call returns a new tool instance for one of the seven names. An unknown name, or a
    ''' constructor that throws, yields Nothing instead of an exception.
    ''' </summary>
    Public Function GetFunction(ByVal Name As String) As IGPFunction Implements IGPFunctionFactory.GetFunction
        Try
            'Search the string for the incoming name.
            Select Case Name

                Case "GenerateICPRNode"
                    Return New GPGenerateICPRNode
                Case "GenerateICPRLink"
                    Return New GPGenerateICPRLink
                Case "GenerateICPRBasin"
                    Return New GPGenerateICPRBasin
                Case "ImportFromICPR"
                    Return New GPImportFromICPR
                Case "MosaicFloodplains"
                    Return New FloodplainsMosaic
                Case "FloodplainDelineationNode"
                    Return New FloodplainDelineationNodeGP
                Case "FloodplainDelineationLink"
                    Return New FloodplainDelineationLinkGP
                Case Else
                    'Future functions go here.
                    Return Nothing
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetFunctionName(ByVal Name As String) As IGPName Implements IGPFunctionFactory.GetFunctionName
        Try
            ' A new factory is stored as the name's Factory, so the framework can later call
            ' GetFunction on it to build the tool.
            Dim projFName As IGPFunctionFactory = New GPFunctionFactoryGeoICPR
            ' A single GPFunctionNameClass object is set up through its IGPName view in whichever
            ' case matches.
            Dim projName As IGPFunctionName = New GPFunctionNameClass
            Dim gpName As IGPName = Nothing

            ' Name is the key handed back to GetFunction. Category places the tool in a toolset,
            ' for example Model Preparation for the three Generate tools, and DisplayName is the
            ' label users see.
            Select Case Name

                Case "GenerateICPRNode"
                    gpName = CType(projName, IGPName)
                    gpName.Name = "GenerateICPRNode"
                    gpName.Category = "Model Preparation"
                    gpName.DisplayName = "Generate ICPR Node"
                    gpName.Factory = projFName
                Case "GenerateICPRLink"
                    gpName = CType(projName, IGPName)
                    gpName.Name = "GenerateICPRLink"
                    gpName.Category = "Model Preparation"
                    gpName.DisplayName = "Generate ICPR Link"
                    gpName.Factory = projFName
                Case "GenerateICPRBasin"
                    gpName = CType(projName, IGPName)
                    gpName.Name = "GenerateICPRBasin"
                    gpName.Category = "Model Preparation"
                    gpName.DisplayName = "Generate ICPR Basin"
                    gpName.Factory = projFName
                Case "ImportFromICPR"
                    gpName = CType(projName, IGPName)
                    gpName.Name = "ImportFromICPR"
                    gpName.Category = "Model Exchange"
                    gpName.DisplayName = "Import from ICPR"
                    gpName.Factory = projFName
                Case "MosaicFloodplains"
                    gpName = CType(projName, IGPName)
                    gpName.Name = "MosaicFloodplains"
                    gpName.Category = "Floodplain Processing"
                    gpName.DisplayName = "Mosaic Floodplains"
                    gpName.Factory = projFName

                Case "FloodplainDelineationNode"
                    gpName = CType(projName, IGPName)
                    gpName.Name = "FloodplainDelineationNode"
                    gpName.Category = "Floodplain Processing"
                    gpName.DisplayName = "Floodplain Delineation (Node)"
                    gpName.Factory = projFName

                Case "FloodplainDelineationLink"
                    gpName = CType(projName, IGPName)
                    gpName.Name = "FloodplainDelineationLink"
                    gpName.Category = "Floodplain Processing"
                    gpName.DisplayName = "Floodplain Delineation (Link)"
                    gpName.Factory = projFName

                ' gpName is still Nothing here, so an unknown name returns Nothing.
                Case Else
                    'Future functions go here.
                    projName = Nothing
            End Select

            'Return the name object.
            Return gpName
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the list in a fixed order of seven tools. EnumGPNameClass serves both as the IArray
    ''' being filled and as the IEnumGPName that is returned. If an exception occurs, a message box
    ''' is shown and the function returns Nothing.
    ''' </summary>
    Public Function GetFunctionNames() As IEnumGPName Implements IGPFunctionFactory.GetFunctionNames
        Try
            'Create a new array object to add the function names to.
            Dim gpArr As IArray = New EnumGPNameClass
            gpArr.Add(GetFunctionName("GenerateICPRNode"))
            gpArr.Add(GetFunctionName("GenerateICPRLink"))
            gpArr.Add(GetFunctionName("GenerateICPRBasin"))
            gpArr.Add(GetFunctionName("ImportFromICPR"))
            gpArr.Add(GetFunctionName("MosaicFloodplains"))
            gpArr.Add(GetFunctionName("FloodplainDelineationNode"))
            gpArr.Add(GetFunctionName("FloodplainDelineationLink"))
            Return CType(gpArr, IEnumGPName)
        Catch ex As Exception
            MsgBox("GetFunctionNames: " & ex.ToString)
        End Try
    End Function

    Public ReadOnly Property Name() As String Implements IGPFunctionFactory.Name
        Get
            Return "GeoICPR Tools"
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing tells the framework that this factory defines no environment settings of
    ''' its own.
    ''' </summary>
    Public Function GetFunctionEnvironments() As IEnumGPEnvironment Implements IGPFunctionFactory.GetFunctionEnvironments
        'There are currently no environments defined for this funtion factory. Return `Nothing` or simply do not implement.
        Return Nothing
    End Function

End Class
