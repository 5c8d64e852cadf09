' Publishes six geoprocessing tools to the geoprocessing framework through the IGPFunctionFactory
' interface. The framework lists the tools by calling GetFunctionNames, which builds one name
' object per tool by passing each tool string to GetFunctionName. To run a tool, the framework
' passes that same string to GetFunction, which returns a new instance. The strings in both Select
' blocks and in GetFunctionNames must match exactly, because an unmatched string gives Nothing.
' The shared Reg and Unreg methods add the class to, and remove it from, the function factory
' component category during COM registration.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ADF.CATIDs

''' <summary>
''' The ProgId here is the same string that CLSID assigns to its UID, so the two must change
''' together. ClassInterfaceType.None exposes only the implemented interfaces to COM.
''' </summary>
<Guid("218df6c6-f26c-4512-84fc-4243bda82b00"), ClassInterface(ClassInterfaceType.None), ProgId("ApUtilsTools.ApGPFunctionFactory")> _
Public Class ApGPFunctionFactory
    Implements IGPFunctionFactory

#Region "Component Category Registration"

    ''' <summary>
    ''' Runs when the assembly is registered for COM and receives the class's registry key, which
    ''' GPFunctionFactories uses to place the class in the geoprocessing function factory category.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        GPFunctionFactories.Register(regKey)
    End Sub

    ''' <summary>
    ''' Counterpart to Reg: runs on COM unregistration and removes the category entry for the same
    ''' key.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        GPFunctionFactories.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
    End Sub

    Public ReadOnly Property [Alias]() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.Alias
        Get
            ' This matches the Category given to every tool in GetFunctionName, but not the string
            ' returned by the Name property below.
            Return "ApUtils Tools"
        End Get
    End Property

    Public ReadOnly Property CLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.CLSID
        Get
            ' A new UID is built on each read. If setting Value throws, the error appears in a
            ' message box and the UID is still returned, without that value.
            Dim pUID As UID = New UIDClass
            Try
                pUID.Value = "ApUtilsTools.ApGPFunctionFactory"
            Catch ex As Exception
                MsgBox("CLSID: " & Err.Description)
            End Try
            Return pUID
        End Get
    End Property

    ''' <summary>
    ''' Each successful call creates a new tool object, so callers never share an instance. For
    ''' example, "PointTSValueto3DLine" yields a new Ap2DTo3DLine, and any string not listed yields
    ''' Nothing.
    ''' </summary>
    Public Function [GetFunction](ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPFunction Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunction
        Dim pGPFunction As IGPFunction = Nothing
        Try
            Select Case Name
                Case "CopyDomains"
                    pGPFunction = New ApDomainCopy
                Case "DownloadTimeSeriesData"
                    pGPFunction = New ApGetTSData
                Case "ExportDataCartToXML"
                    pGPFunction = New ApDataCart2XML
                Case "PointTSValueto3DLine"
                    pGPFunction = New Ap2DTo3DLine
                Case "Convert3DLineToRaster"
                    pGPFunction = New Ap3DLineToRaster
                Case "UpdateTSValueonPoints"
                    pGPFunction = New ApTS2Points
                Case Else
                    pGPFunction = Nothing
            End Select
        Catch ex As Exception
            MsgBox("GetFunction: " & Err.Description)
        End Try
        Return pGPFunction
    End Function

    Public Function GetFunctionEnvironments() As ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionEnvironments

    End Function

    ''' <summary>
    ''' Each call creates a new GPFunctionName and a new factory instance. Each returned name is
    ''' therefore a separate object whose Factory is a fresh ApGPFunctionFactory, not Me. pName is
    ''' set only in a matching branch, so an unknown string returns Nothing.
    ''' </summary>
    Public Function [GetFunctionName](ByVal Name As String) As ESRI.ArcGIS.Geodatabase.IGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionName
        Dim pGPFunctionFactory As IGPFunctionFactory = New ApGPFunctionFactory
        Dim pGPFunctionName As IGPFunctionName = New GPFunctionName

        Dim pName As IGPName = Nothing
        Try
            If ApConfigGPT.bFirstTime = True Then
            End If
        Catch ex As Exception
        End Try

        Try
            Select Case Name
                Case "CopyDomains"
                    pName = pGPFunctionName
                    With pName
                        ' The Name set here must be the exact string GetFunction accepts.
                        ' DisplayName is the label users see, and Category groups the tools
                        ' together.
                        .Name = "CopyDomains"
                        .Category = "ApUtils Tools"
                        .Description = "Copy domains from one workspace to another"
                        .DisplayName = "Copy domains"
                        .Factory = pGPFunctionFactory
                    End With
                Case "DownloadTimeSeriesData"
                    pName = pGPFunctionName
                    With pName
                        .Name = "DownloadTimeSeriesData"
                        .Category = "ApUtils Tools"
                        .Description = "Download Time Series Data"
                        .DisplayName = "Download Time Series Data"
                        .Factory = pGPFunctionFactory
                    End With
                Case "ExportDataCartToXML"
                    pName = pGPFunctionName
                    With pName
                        .Name = "ExportDataCartToXML"
                        .Category = "ApUtils Tools"
                        .Description = "Export Data Cart to XML"
                        .DisplayName = "Export Data Cart to XML"
                        .Factory = pGPFunctionFactory
                    End With
                Case "PointTSValueto3DLine"
                    pName = pGPFunctionName
                    With pName
                        .Name = "PointTSValueto3DLine"
                        .Category = "ApUtils Tools"
                        .Description = "Point TSValue to 3D Line"
                        .DisplayName = "Point TSValue to 3D Line"
                        .Factory = pGPFunctionFactory
                    End With
                Case "Convert3DLineToRaster"
                    pName = pGPFunctionName
                    With pName
                        .Name = "Convert3DLineToRaster"
                        .Category = "ApUtils Tools"
                        .Description = "Convert 3D line to Raster"
                        .DisplayName = "Convert 3D line to Raster"
                        .Factory = pGPFunctionFactory
                    End With
                Case "UpdateTSValueonPoints"
                    pName = pGPFunctionName
                    With pName
                        .Name = "UpdateTSValueonPoints"
                        .Category = "ApUtils Tools"
                        .Description = "Update TSValue on Points"
                        .DisplayName = "Update TSValue on Points"
                        .Factory = pGPFunctionFactory
                    End With
                Case Else
                    pGPFunctionName = Nothing
            End Select
        Catch ex As Exception
            ' The class type name and the full exception text go to the log before the message box
            ' shows the short description.
            ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1L, True, "", Nothing)
            MsgBox("GetFunctionName: " & Err.Description)
        End Try
        Return pName

    End Function

    Public Function GetFunctionNames() As ESRI.ArcGIS.Geodatabase.IEnumGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionNames
        ' EnumGPName is filled through IArray and then returned as IEnumGPName. The order of the
        ' Add calls is the order in which the names are enumerated, so DownloadTimeSeriesData
        ' comes first.
        Dim pName As IArray = New EnumGPName
        Try
            pName.Add(GetFunctionName("DownloadTimeSeriesData"))
            pName.Add(GetFunctionName("CopyDomains"))
            pName.Add(GetFunctionName("ExportDataCartToXML"))
            pName.Add(GetFunctionName("PointTSValueto3DLine"))
            pName.Add(GetFunctionName("Convert3DLineToRaster"))
            pName.Add(GetFunctionName("UpdateTSValueonPoints"))
        Catch ex As Exception
            MsgBox("GetFunctionNames: " & Err.Description)
        End Try

        Return pName
    End Function

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.Name
        Get
            ' This differs from Alias, which is the string used as the tool category.
            Return "ApUtilities Tools"
        End Get
    End Property
End Class
