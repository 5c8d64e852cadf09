' Exposes the ApUtils geoprocessing tools to ArcGIS as a COM-registered function factory. When the
' assembly is registered for COM, Reg adds the class to the geoprocessing function factory
' category. ArcGIS then calls GetFunctionNames to list the tools, and that method calls
' GetFunctionName once for each of six tool names. Each call builds an IGPName that carries a
' category, a description, a display name and a reference back to a factory. ArcGIS later passes
' the same name string to GetFunction to create the tool object. Errors are shown in message boxes
' rather than thrown to the caller.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster

Imports Microsoft.Win32
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The three GUIDs are the class, interface and event IDs, and the ProgId string is reused as the
''' value in the CLSID property, so changing one means changing the other.
''' </summary>
<ComClass("218df6c6-f26c-4512-84fc-4243bda82b00", "be1a3973-fad0-41f4-a10d-13288b4390ff", "85fcc2e2-19c0-424e-a2e0-96acb9aa7905")> _
<ProgId("ApUtilsTools.ApGPFunctionFactory")> _
Public Class ApGPFunctionFactory
    Implements IGPFunctionFactory

#Region "IGPFunctionFactory Members"
    ''' <summary>
    ''' COM registration calls this with the class's registry key, and it adds the class to the
    ''' geoprocessing function factories category so ArcGIS can find it; Unreg removes it again when
    ''' the assembly is unregistered.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.GPFunctionFactories.Register(regKey)
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.GPFunctionFactories.Unregister(regKey)
    End Sub

    Public ReadOnly Property [Alias]() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.[Alias]
        Get
            Return "ApUtils Tools"
        End Get
    End Property

    Public ReadOnly Property CLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.CLSID
        Get
            Dim pUID As UID
            pUID = New UID
            Try

                ' UID.Value accepts a ProgID string as well as a GUID, and this string matches the
                ' ProgId attribute above; if setting it fails, a message box appears and an unset
                ' UID is returned.
                pUID.Value = "ApUtilsTools.ApGPFunctionFactory"
            Catch
                MsgBox("CLSID: " & Err.Description)
            End Try
            Return pUID
        End Get
    End Property

    ''' <summary>
    ''' Creates a new tool object for the name ArcGIS passes in; the case labels must equal the
    ''' names set in GetFunctionName, or a listed tool cannot be opened. An unknown name returns
    ''' Nothing, and an exception shows a message box and also returns Nothing.
    ''' </summary>
    Public Function GetFunction(ByVal Name As String) As ESRI.ArcGIS.Geoprocessing.IGPFunction Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunction
        Try
            Select Case Name
                Case "CopyDomains"
                    Return New ApDomainCopy
                Case "DownloadTimeSeriesData"
                    Return New ApGetTSData
                Case "ExportDataCartToXML"
                    Return New ApDataCart2XML
                Case "PointTSValueto3DLine"
                    Return New Ap2DTo3DLine
                Case "Convert3DLineToRaster"
                    Return New Ap3DLineToRaster
                Case "UpdateTSValueonPoints"
                    Return New ApTS2Points
                Case Else
                    Return Nothing
            End Select
        Catch
            MsgBox("GetFunction: " & Err.Description)
        End Try
    End Function

    Public Function GetFunctionEnvironments() As ESRI.ArcGIS.Geoprocessing.IEnumGPEnvironment Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionEnvironments

    End Function

    ''' <summary>
    ''' Builds the catalog entry for one tool by casting a new GPFunctionName to IGPName and setting
    ''' its name, category, description and display name. Factory points at a new instance of this
    ''' class so the framework can call GetFunction on it later, and an unknown name leaves pGPName
    ''' as Nothing.
    ''' </summary>
    Public Function GetFunctionName(ByVal Name As String) As ESRI.ArcGIS.Geodatabase.IGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionName
        Dim pGPFact As IGPFunctionFactory
        pGPFact = New ApGPFunctionFactory
        Dim pGPFuncName As IGPFunctionName
        pGPFuncName = New GPFunctionName
        Dim pGPName As IGPName = Nothing
        ' The exception is swallowed so that a failure while ApConfigGPT initialises does not stop
        ' the name from being built.
        Try
            'do something so that ApConfigGPT can initialize
            'set first time flag to avoid error in following
            'declaration.
            Dim tmpNull As Boolean = ApConfigGPT.bFirstTime
        Catch ex As Exception
        End Try


        Try
            Select Case Name
                Case "CopyDomains"
                    pGPName = CType(pGPFuncName, IGPName)
                    With pGPName
                        .Name = "CopyDomains"
                        .Category = "ApUtils Tools"
                        .Description = "Copy domains from one workspace to another"
                        .DisplayName = "Copy domains"
                        .Factory = pGPFact
                    End With
                Case "DownloadTimeSeriesData"
                    pGPName = CType(pGPFuncName, IGPName)
                    With pGPName
                        .Name = "DownloadTimeSeriesData"
                        .Category = "ApUtils Tools"
                        .Description = "Download Time Series Data"
                        .DisplayName = "Download Time Series Data"
                        .Factory = pGPFact
                    End With
                Case "ExportDataCartToXML"
                    pGPName = CType(pGPFuncName, IGPName)
                    With pGPName
                        .Name = "ExportDataCartToXML"
                        .Category = "ApUtils Tools"
                        .Description = "Export Data Cart to XML"
                        .DisplayName = "Export Data Cart to XML"
                        .Factory = pGPFact
                    End With
                Case "PointTSValueto3DLine"
                    pGPName = CType(pGPFuncName, IGPName)
                    With pGPName
                        .Name = "PointTSValueto3DLine"
                        .Category = "ApUtils Tools"
                        .Description = "Point TSValue to 3D Line"
                        .DisplayName = "Point TSValue to 3D Line"
                        .Factory = pGPFact
                    End With
                Case "Convert3DLineToRaster"
                    pGPName = CType(pGPFuncName, IGPName)
                    With pGPName
                        .Name = "Convert3DLineToRaster"
                        .Category = "ApUtils Tools"
                        .Description = "Convert 3D line to Raster"
                        .DisplayName = "Convert 3D line to Raster"
                        .Factory = pGPFact
                    End With
                Case "UpdateTSValueonPoints"
                    pGPName = CType(pGPFuncName, IGPName)
                    With pGPName
                        .Name = "UpdateTSValueonPoints"
                        .Category = "ApUtils Tools"
                        .Description = "Update TSValue on Points"
                        .DisplayName = "Update TSValue on Points"
                        .Factory = pGPFact
                    End With
                Case Else
                    pGPFuncName = Nothing
            End Select
        Catch ex As Exception
            ' Logs the full exception text with this type's name before showing the message box;
            ' whatever pGPName holds at that point is still returned.
            Call ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1, True, "")
            MsgBox("GetFunctionName: " & Err.Description)
        End Try
        Return pGPName
    End Function

    ''' <summary>
    ''' The order of the Add calls sets the order in which tools are listed, so
    ''' DownloadTimeSeriesData comes first; EnumGPName serves both as the IArray being filled and as
    ''' the IEnumGPName that is returned.
    ''' </summary>
    Public Function GetFunctionNames() As ESRI.ArcGIS.Geodatabase.IEnumGPName Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.GetFunctionNames
        Dim pArray As IArray
        pArray = New EnumGPName
        Try
            pArray.Add(Me.GetFunctionName("DownloadTimeSeriesData"))
            pArray.Add(Me.GetFunctionName("CopyDomains"))
            pArray.Add(Me.GetFunctionName("ExportDataCartToXML"))
            pArray.Add(Me.GetFunctionName("PointTSValueto3DLine"))
            pArray.Add(Me.GetFunctionName("Convert3DLineToRaster"))
            pArray.Add(Me.GetFunctionName("UpdateTSValueonPoints"))
        Catch
            MsgBox("GetFunctionNames: " & Err.Description)
        End Try
        Return pArray
    End Function


    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory.Name
        Get
            Return "ApUtilities Tools"
        End Get
    End Property
#End Region
End Class
