' Exposes seven geoprocessing tools to ArcGIS through a COM-registered function factory. On COM
' registration, the class's CLSID is added to the geoprocessing function factory category so
' ArcGIS can discover it. ArcGIS lists the tools through GetFunctionNames, which builds one name
' object per tool by calling GetFunctionName. Each name object carries a factory back, and
' GetFunction turns the same tool name into a new tool instance. The seven tool-name strings must
' stay identical across GetFunction, GetFunctionName and GetFunctionNames, or a tool will be
' listed but not created, or created but not listed.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs

''' <summary>
''' This ProgId must equal the string the CLSID property puts into its UID, so the factory identity
''' reported to ArcGIS resolves back to this class.
''' </summary>
<ProgId("ESRI.PRIREFEN.GeoICPR.GPFunctionFactoryGeoICPR")> _
<ComClass("a5fdd5de-d7f6-4e6d-8ce1-c1740b560a95", "dae60658-e15b-4720-8d32-28d793cc23ae", "8df46e1d-0182-46f5-8ee6-4c863772d0ff")> _
Public Class GPFunctionFactoryGeoICPR : Implements IGPFunctionFactory
    Public Sub New()

    End Sub

#Region "Component Category Registration"
    ''' <summary>
    ''' COM registration passes in the class type, and the work is handed to the category helper;
    ''' ComVisible(False) keeps these shared helpers off the COM interface.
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
        ' The tripled braces produce literal braces, so this GUID gives the key
        ' HKEY_CLASSES_ROOT\CLSID\{a5fdd5de-d7f6-4e6d-8ce1-c1740b560a95}, which is the form the
        ' category registration takes.
        Dim strRegKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", _
                                                 registerType.GUID)
        GPFunctionFactories.Register(strRegKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds exactly the same key as registration, so unregistering removes the entry that
        ' registering added.
        Dim strRegKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", _
                                                 registerType.GUID)
        GPFunctionFactories.Unregister(strRegKey)
    End Sub
#End Region

    ''' <summary>
    ''' Short toolbox alias; ArcGIS uses it to qualify the tool names this factory publishes.
    ''' </summary>
    Public ReadOnly Property [Alias]() As String Implements IGPFunctionFactory.Alias
        Get
            Return "geoicpr"
        End Get
    End Property

    Public ReadOnly Property CLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunctionFactory.CLSID
        Get
            ' The UID is filled from the ProgID, which the system resolves to the class's CLSID;
            ' if that fails, the exception is swallowed and the property returns Nothing.
            Try
                Dim pUID As New UID
                pUID.Value = "ESRI.PRIREFEN.GeoICPR.GPFunctionFactoryGeoICPR"
                CLSID = pUID
            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A new tool object is created on every call, so callers never share an instance; an unknown
    ''' name, or a constructor that throws, yields Nothing.
    ''' </summary>
    Public Function GetFunction(ByVal Name As String) As IGPFunction Implements IGPFunctionFactory.GetFunction
        Try
            Select Case Name
                Case "GenerateICPRNode"
                    GetFunction = New GPGenerateICPRNode()
                Case "GenerateICPRLink"
                    GetFunction = New GPGenerateICPRLink()
                Case "GenerateICPRBasin"
                    GetFunction = New GPGenerateICPRBasin()
                Case "ImportFromICPR"
                    GetFunction = New GPImportFromICPR()
                Case "MosaicFloodplains"
                    GetFunction = New FloodplainsMosaic()
                Case "FloodplainDelineationNode"
                    GetFunction = New FloodplainDelineationNodeGP()
                Case "FloodplainDelineationLink"
                    GetFunction = New FloodplainDelineationLinkGP()
                Case Else
                    GetFunction = Nothing
            End Select
        Catch ex As Exception
            GetFunction = Nothing
        End Try
    End Function

    Public Function GetFunctionName(ByVal Name As String) As IGPName Implements IGPFunctionFactory.GetFunctionName
        Try
            ' A separate factory is attached to each name object so that the name can later ask
            ' it, through GetFunction, to create the actual tool.
            Dim featureTask As IGPFunctionFactory = New GPFunctionFactoryGeoICPR()
            ' Only the matching case uses this object; it is cast to IGPName so that Name,
            ' Category, DisplayName and Factory can be set on it.
            Dim pName As IGPFunctionName = New GPFunctionNameClass()

            Select Case Name
                Case "GenerateICPRNode"
                    GetFunctionName = CType(pName, IGPName)
                    With GetFunctionName
                        .Name = "GenerateICPRNode"
                        ' Category places tools into toolsets: the three Generate tools go under
                        ' Model Preparation, the import tool under Model Exchange, and the three
                        ' floodplain tools under Floodplain Processing.
                        .Category = "Model Preparation"
                        .DisplayName = "Generate ICPR Node"
                        .Factory = featureTask
                    End With
                Case "GenerateICPRLink"
                    GetFunctionName = CType(pName, IGPName)
                    With GetFunctionName
                        .Name = "GenerateICPRLink"
                        .Category = "Model Preparation"
                        .DisplayName = "Generate ICPR Link"
                        .Factory = featureTask
                    End With
                Case "GenerateICPRBasin"
                    GetFunctionName = CType(pName, IGPName)
                    With GetFunctionName
                        .Name = "GenerateICPRBasin"
                        .Category = "Model Preparation"
                        .DisplayName = "Generate ICPR Basin"
                        .Factory = featureTask
                    End With
                Case "ImportFromICPR"
                    GetFunctionName = CType(pName, IGPName)
                    With GetFunctionName
                        .Name = "ImportFromICPR"
                        .Category = "Model Exchange"
                        .DisplayName = "Import from ICPR"
                        .Factory = featureTask
                    End With
                Case "MosaicFloodplains"
                    GetFunctionName = CType(pName, IGPName)
                    With GetFunctionName
                        .Name = "MosaicFloodplains"
                        .Category = "Floodplain Processing"
                        .DisplayName = "Mosaic Floodplains"
                        .Factory = featureTask
                    End With
                Case "FloodplainDelineationNode"
                    GetFunctionName = CType(pName, IGPName)
                    With GetFunctionName
                        .Name = "FloodplainDelineationNode"
                        .Category = "Floodplain Processing"
                        .DisplayName = "Floodplain Delineation (Node)"
                        .Factory = featureTask
                    End With
                Case "FloodplainDelineationLink"
                    GetFunctionName = CType(pName, IGPName)
                    With GetFunctionName
                        .Name = "FloodplainDelineationLink"
                        .Category = "Floodplain Processing"
                        .DisplayName = "Floodplain Delineation (Link)"
                        .Factory = featureTask
                    End With
                ' For an unrecognised name the return value is never assigned, so the function
                ' returns Nothing.
                Case Else
                    pName = Nothing
            End Select
        Catch ex As Exception
            GetFunctionName = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Collects the seven names in a fixed order, which is the order in which the tools are listed.
    ''' EnumGPName is held as IArray so items can be appended, then handed back as the enumeration.
    ''' </summary>
    Public Function GetFunctionNames() As IEnumGPName Implements IGPFunctionFactory.GetFunctionNames
        Try
            Dim pNameArray As IArray
            pNameArray = New EnumGPName
            pNameArray.Add(GetFunctionName("GenerateICPRNode"))
            pNameArray.Add(GetFunctionName("GenerateICPRLink"))
            pNameArray.Add(GetFunctionName("GenerateICPRBasin"))
            pNameArray.Add(GetFunctionName("ImportFromICPR"))
            pNameArray.Add(GetFunctionName("MosaicFloodplains"))
            pNameArray.Add(GetFunctionName("FloodplainDelineationNode"))
            pNameArray.Add(GetFunctionName("FloodplainDelineationLink"))
            GetFunctionNames = CType(pNameArray, IEnumGPName)
        Catch ex As Exception
            ' If building the list fails, the error is shown in a message box and the function
            ' returns Nothing.
            MsgBox("GetFunctionNames: " & ex.ToString)
        End Try
    End Function

    Public ReadOnly Property Name() As String Implements IGPFunctionFactory.Name
        Get
            Return "GeoICPR Tools"
        End Get
    End Property

    Public Function GetFunctionEnvironments() As IEnumGPEnvironment Implements IGPFunctionFactory.GetFunctionEnvironments
    End Function

End Class
