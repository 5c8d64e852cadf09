' Gathers general ArcGIS desktop helpers behind one COM-visible class: license and extension
' checks, layer classification and counting, opening raster and shapefile workspaces and datasets,
' copying Spatial Analyst environment settings, building unique file and layer names, creating
' graphic elements, and filling a combo box with raster layers. The methods are independent and
' keep no state between calls; each receives the application, map, path or symbol values it needs.
' Failures are handled per method, either logged through ApConfigBasic.write2Log with a Nothing or
' False result, or shown in a message box.
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.IO

Namespace ESRI.PRIREFEN.ApFramework

<ComClass(ApUtilsGen.ClassId, ApUtilsGen.InterfaceId, ApUtilsGen.EventsId), System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ApFramework.ApUtilsGen")> _
Partial Public Class ApUtilsGen
#Region "ClassId"
    ''' <summary>
    ''' ClassId, InterfaceId and EventsId are the GUIDs that the ComClass attribute uses to register
    ''' the class, its default interface and its events interface with COM, so changing any of them
    ''' breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "dbba027b-fbdf-4e34-9c30-bb89268b1ef9"
#End Region

#Region "InterfaceId"
    Public Const InterfaceId As String = "1e0d1582-767e-4611-acb5-334bcc1d424a"
#End Region

    Public Const EventsId As String = "c43fc418-b8d0-4cc4-8cff-0dc9ae2d3833"

    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Int32)
    Private Declare Function MakeSureDirectoryPathExists Lib "IMAGEHLP.DLL" (ByVal Dirpath As String) As Integer
#Region "Import the MAPI function here"
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Long, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Long) As Long
#End Region

#Region "Help Functions"
    ''' <summary>
    ''' Command codes passed as wCommand to WinHelp; HELP_PARTIALKEY opens the search dialog for a
    ''' keyword given in dwData.
    ''' </summary>
    Public Const HELP_PARTIALKEY As Long = 261&
    Public Const HELP_HELPONHELP As Integer = 4
    Public Const HELP_QUIT As Integer = 2
    Public Const HELP_INDEX As Integer = 3
    ''' <summary>
    ''' WinHelp and WinHelpSearch bind to the same WinHelpA entry point and differ only in the type
    ''' of dwData: a numeric value for ordinary commands and a keyword string for HELP_PARTIALKEY.
    ''' </summary>
    Public Declare Function WinHelp Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As Integer) As Integer
    Public Declare Function WinHelpSearch Lib "user32" Alias "WinHelpA" (ByVal hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer
    Public Const SW_SHOWNORMAL As Integer = 1

#End Region

#Region "General Functions"

    Private s As String
    Private lNumber As Integer
    Public m_pUtilsSup As ApUtilsSup
    Public pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar

    Public Property pUtilsSup() As ApUtilsSup
        Get
            Return m_pUtilsSup
        End Get
        Set(ByVal value As ApUtilsSup)
            m_pUtilsSup = value
        End Set
    End Property


    ''' <summary>
    ''' Asks a new license info object whether the product code is licensed; any COM failure is
    ''' logged and reported as not licensed.
    ''' </summary>
    Public Function IsLicensed(ByVal pEsriProductCode As esriProductCode) As Boolean

        Try
            Dim pEsriLicense As IESRILicenseInfo

            pEsriLicense = New ESRILicenseInfoClass
            Return pEsriLicense.IsLicensed(pEsriProductCode)
        Catch ex As Exception
            ApConfigBasic.write2Log("IsLicensed,-75 " + ex.Message, False)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Finds an extension by name. If it exposes IExtensionConfig, it counts as loaded only when
    ''' its state is enabled. Otherwise finding it is enough. A blank or whitespace-only name skips
    ''' the lookup and returns False.
    ''' </summary>
    Public Function IsExtensionLoadedByName(ByRef pApp As IApplication, _
                                ByVal sName As String, _
                                Optional ByVal bExtensionExist As Boolean = False, _
                                Optional ByVal bExtensionLoaded As Boolean = False) As Boolean
        ' Any runtime error jumps to L0, whose Exit Function returns the default value False.
        On Error GoTo L0
        bExtensionLoaded = False
        If Trim(sName) <> "" Then
            Dim pExtension As IExtension 'ESRI.ArcGIS.esriSystem.IExtension
            Dim pExtensionConfig As IExtensionConfig 'ESRI.ArcGIS.esriSystem.IExtensionConfig

            pExtension = pApp.FindExtensionByName(sName)
            If pExtension IsNot Nothing Then
                pExtensionConfig = TryCast(pExtension, IExtensionConfig)
                If pExtensionConfig IsNot Nothing Then
                    bExtensionLoaded = (pExtensionConfig.State = esriExtensionState.esriESEnabled)
                Else
                    ' An extension without IExtensionConfig has no enable state to check, so its
                    ' presence is taken as loaded.
                    bExtensionLoaded = True
                End If
                bExtensionExist = True
            Else
                bExtensionExist = False
                bExtensionLoaded = False
            End If
        End If
        Return bExtensionLoaded
L0:
        Exit Function

    End Function
    ''' <summary>
    ''' Same rule as IsExtensionLoadedByName, but the lookup is by CLSID. Exceptions give False
    ''' instead of jumping to a label.
    ''' </summary>
    Public Function IsExtensionLoadedByUID(ByRef pApp As IApplication, _
                                ByVal pUID As UID, _
                                Optional ByVal bExtensionExist As Boolean = False, _
                                Optional ByVal bExtensionLoaded As Boolean = False) As Boolean
        Try


            Dim pExtension As IExtension 'ESRI.ArcGIS.esriSystem.IExtension
            Dim pExtensionConfig As IExtensionConfig 'ESRI.ArcGIS.esriSystem.IExtensionConfig

            pExtension = pApp.FindExtensionByCLSID(pUID)
            If Not pExtension Is Nothing Then
                pExtensionConfig = TryCast(pExtension, IExtensionConfig)
                If Not pExtensionConfig Is Nothing Then
                    bExtensionLoaded = (pExtensionConfig.State = esriExtensionState.esriESEnabled)
                Else
                    bExtensionLoaded = True
                End If
                bExtensionExist = True
            Else
                bExtensionExist = False
                bExtensionLoaded = False
            End If
        Catch ex As Exception
            bExtensionLoaded = False
        End Try
        Return bExtensionLoaded
    End Function
    ''' <summary>
    ''' Maps a layer to a numeric kind: 0 feature, 1 raster, 2 raster catalog, 4 TIN, and -1 for
    ''' anything else, including Nothing. Select Case True takes the first matching case, so a layer
    ''' that implements several of these interfaces gets the code of the earliest one.
    ''' </summary>
    Public Function GetLayerType(ByVal pLayer As ILayer) As Short
        Dim lLayerType As Short
        lLayerType = -1
        Select Case True
            Case TypeOf pLayer Is IRasterLayer
                lLayerType = 1
            Case TypeOf pLayer Is IFeatureLayer
                lLayerType = 0
            Case TypeOf pLayer Is IRasterCatalogLayer
                lLayerType = 2
            Case TypeOf pLayer Is ITinLayer
                lLayerType = 4

        End Select
        GetLayerType = lLayerType
    End Function
    Public Function OpenHelpFile(ByVal hwnd As Integer, _
                                  ByVal HelpFileFullName As String, _
                                  Optional ByVal HelpTopic As String = "", _
                                  Optional ByVal sOtherParams As String = "") As Long

        ' Delegates to ApConfigG.OpenHelp, which takes the file, topic, window handle and extra
        ' parameters in a different order from this method's signature.
        OpenHelpFile = ApConfigG.OpenHelp(HelpFileFullName, HelpTopic, hwnd, sOtherParams)
    End Function
#End Region

#Region "OpenRasterDataset with path and workspacename"
    ''' <summary>
    ''' Opens a folder as a raster workspace after passing the path through
    ''' ApConfigBasic.GetPathNameWithoutBackSlash. On failure it logs and returns Nothing.
    ''' </summary>
    Public Function SetRasterWorkspace(ByVal sPath As String) As IWorkspace
        Try
            sPath = ApConfigBasic.GetPathNameWithoutBackSlash(sPath)
            Dim pRasterWSFact = New RasterWorkspaceFactoryClass
            SetRasterWorkspace = pRasterWSFact.OpenFromFile(sPath, 0)
        Catch ex As Exception
            ApConfigBasic.write2Log("SetRasterWorkspace,-191 " + ex.Message, False)
            SetRasterWorkspace = Nothing
        Finally

        End Try
    End Function

#End Region

#Region "Feature File to Feature Workspace"
    ''' <summary>
    ''' Opens a folder of shapefiles as a workspace. The path is used exactly as given, without the
    ''' backslash handling done in SetRasterWorkspace.
    ''' </summary>
    Public Function SetFeatureShapeWorkspace(ByVal sPath As String) As IWorkspace
        Try

            Dim pFeatureWSFact = New ShapefileWorkspaceFactoryClass
            SetFeatureShapeWorkspace = pFeatureWSFact.OpenFromFile(sPath, 0)
        Catch ex As Exception
            ApConfigBasic.write2Log("SetFeatureShapeWorkspace,-213 " + ex.Message, False)
            SetFeatureShapeWorkspace = Nothing
        Finally

        End Try
    End Function
#End Region

#Region "Open Raster Dataset with RasterWorkspace"
    ''' <summary>
    ''' Opens a raster dataset by name. When no workspace is passed, one is built from Path only if
    ''' the factory's IsWorkspace accepts it; otherwise the result is Nothing. Exceptions are
    ''' swallowed without logging and also give Nothing.
    ''' </summary>
    Public Function OpenRasterDataset(ByVal FileName As String, ByVal Path As String, Optional ByVal pRasterWK As IRasterWorkspace = Nothing) As IRasterDataset
        Dim pWSF As IWorkspaceFactory = Nothing
        Dim pRstDs As IRasterDataset = Nothing
        Try
            If pRasterWK Is Nothing Then
                pWSF = New RasterWorkspaceFactoryClass
                If pWSF.IsWorkspace(Path) Then
                    pRasterWK = pWSF.OpenFromFile(Path, 0)
                End If
            End If

            If Not pRasterWK Is Nothing Then
                pRstDs = pRasterWK.OpenRasterDataset(FileName)
            End If
        Catch ex As System.Exception
            pRstDs = Nothing
        End Try

        Return pRstDs
    End Function
#End Region

#Region "OpenRasterWorkspace"
    ''' <summary>
    ''' Picks a workspace factory from the path suffix, ignoring case and surrounding spaces: .gdb
    ''' and .mdb go to OpenRasterWorkspaceEx, .sde to the SDE factory, and anything else to the
    ''' raster folder factory. For example, " D:\x.GDB " matches .gdb. The untrimmed string is what
    ''' gets opened.
    ''' </summary>
    Public Function OpenRasterWorkspace(ByVal sPath As String) As IRasterWorkspace
        Try
            Dim pRasterWS As IRasterWorkspace
            If sPath.Trim.ToLower.EndsWith(".gdb") OrElse sPath.Trim.ToLower.EndsWith(".mdb") Then
                pRasterWS = OpenRasterWorkspaceEx(sPath, 0)
            ElseIf sPath.Trim.ToLower.EndsWith(".sde") Then

                ' Declared as Object, so OpenFromFile is late-bound and its workspace result is
                ' converted to IRasterWorkspace at run time.
                Dim pWorkspaceFactory As Object = New SdeWorkspaceFactory()
                pRasterWS = pWorkspaceFactory.OpenFromFile(sPath, 0)
            Else
                pRasterWS = (New RasterWorkspaceFactoryClass).OpenFromFile(sPath, 0)
            End If
            OpenRasterWorkspace = pRasterWS
        Catch ex As System.Exception
            OpenRasterWorkspace = Nothing
            ApConfigBasic.write2Log("OpenRasterWorkspace,-269 " + ex.Message, False)
        End Try
    End Function
#End Region

#Region "Move Spatial analysis method from frmTools"

#Region "Get Spatial Analysis Environment"
    ''' <summary>
    ''' Returns a new RasterAnalysis object seen through its environment interface, so its settings
    ''' are the library defaults. If creation fails, a message box is shown and the result is
    ''' Nothing.
    ''' </summary>
    Public Function GetSpatialAnalystSettings(ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As IRasterAnalysisEnvironment
        On Error GoTo L0

        ' Get the IRasterAnalysisEnvironment interface from the Analysis object.
        Dim pEnv As IRasterAnalysisEnvironment = New RasterAnalysisClass
        GetSpatialAnalystSettings = pEnv

        Exit Function
L0:
        MsgBox("Failed in getting Spatial settings. " & Err.Description)

    End Function
#End Region

#Region "Set Spatial Analysis Environment"
    ''' <summary>
    ''' Copies analysis settings from pEnvSource onto pEnvToBeSet; a Nothing source leaves the
    ''' target untouched. The output workspace, prefixes and verify type are always copied. The
    ''' spatial reference, mask, cell size and extent are copied only when the source has one, so
    ''' otherwise the target keeps its own. If an exception occurs, it is logged, and settings
    ''' copied before the failing step stay applied.
    ''' </summary>
    Public Sub SetSpatialAnalysisSettings(ByVal pEnvToBeSet As IRasterAnalysisEnvironment, ByVal pEnvSource As IRasterAnalysisEnvironment)
        Dim dCellSize As Double
        Dim pExtent As IEnvelope

        Try
            dCellSize = 0
            pExtent = Nothing

            If pEnvSource IsNot Nothing Then
                pEnvToBeSet.OutWorkspace = pEnvSource.OutWorkspace
                If pEnvSource.OutSpatialReference IsNot Nothing Then
                    pEnvToBeSet.OutSpatialReference = pEnvSource.OutSpatialReference
                End If
                pEnvToBeSet.DefaultOutputRasterPrefix = pEnvSource.DefaultOutputRasterPrefix
                pEnvToBeSet.DefaultOutputVectorPrefix = pEnvSource.DefaultOutputVectorPrefix
                If pEnvSource.Mask IsNot Nothing Then
                    pEnvToBeSet.Mask = pEnvSource.Mask
                End If


                ' dCellSize starts at 0, so a source that reports no explicit cell size leaves it
                ' at 0 and the target's cell size is not overwritten.
                pEnvSource.GetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, dCellSize)
                If dCellSize <> 0 Then
                    pEnvToBeSet.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, dCellSize)
                End If
                ' pExtent starts as Nothing for the same reason; the extent is copied only when
                ' the source actually returns one.
                pEnvSource.GetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pExtent)
                If pExtent IsNot Nothing Then
                    pEnvToBeSet.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pExtent)
                End If

                pEnvToBeSet.VerifyType = pEnvSource.VerifyType

            End If

        Catch ex As Exception
            ApConfigBasic.write2Log("SetSpatialAnalysisSettings,-310 " + ex.Message, False)
        End Try
    End Sub
#End Region

#End Region

#Region "GetUniqueName"
    Public Function GetUniqueName(ByVal Name As String, ByVal folderPath As String) As String
        ' Forwards to ApConfigBasic.GetUniqueName with the folder first, the name second, and
        ' 10000 as the third argument.
        GetUniqueName = ApConfigBasic.GetUniqueName(folderPath, Name, 10000)
    End Function

    ''' <summary>
    ''' Builds a layer name by appending one more than the highest numeric suffix found on matching
    ''' layers in the focus map. For example, with Name "dem" and layers "dem", "dem3" and "dem10",
    ''' the suffixes are skipped, 3 and 10, so the result is "dem11".
    ''' </summary>
    Public Function GetUniqueLayerName(ByVal Name As String, ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As String
        ' get unique name for the duplicated layer
        On Error GoTo L0
        Dim pBMap As ESRI.ArcGIS.Carto.IBasicMap
        Dim lCountLayer As Short
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim lMaxNumber As Short
        Dim sTmpLayerName As String
        Dim sNumber As String
        Dim lNumberCUrrent As Short
        Dim lIndex As Short

        pBMap = CType(pApp.Document, IMxDocument).FocusMap
        lCountLayer = pBMap.LayerCount

        lMaxNumber = 0 ' default value
        If lCountLayer <> 0 Then
            For lIndex = 0 To lCountLayer - 1
                pLayer = pBMap.Layer(lIndex)
                sTmpLayerName = pLayer.Name
                ' InStr matches Name anywhere in the layer name, but the suffix is always cut from
                ' position Len(Name)+1. So "old_dem5" yields "_dem5", which is not numeric and is
                ' ignored.
                If InStr(sTmpLayerName, Name) > 0 Then
                    'existing
                    If Len(Name) <> Len(sTmpLayerName) Then
                        ' not the same one
                        sNumber = Mid(sTmpLayerName, Len(Name) + 1, Len(sTmpLayerName) - Len(Name))
                        If IsNumeric(sNumber) Then
                            ' CShort fails on suffixes above 32767; the error goes to L0, which
                            ' shows a message box and returns Nothing.
                            lNumberCUrrent = CShort(sNumber)
                            If lNumberCUrrent > lMaxNumber Then
                                lMaxNumber = lNumberCUrrent
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' When no numbered copy exists, the suffix starts at 1, even if a layer named exactly Name
        ' is present.
        If lMaxNumber = 0 Then
            GetUniqueLayerName = Name & "1"
        Else
            GetUniqueLayerName = Name & CStr(lMaxNumber + 1)
        End If
        pBMap = Nothing

        Exit Function
L0:
        MsgBox("Failed in Creating duplicated layer name:" & Err.Description)
    End Function

#End Region
#Region "Create Element from Geometry"
    ''' <summary>
    ''' Builds a simple line symbol from the width, integer style and color, then wraps it in a line
    ''' element that carries the geometry. If a step fails, a message box is shown and whatever pEle
    ''' holds at that point is returned, which may be Nothing or an element without geometry.
    ''' </summary>
    Public Function CreateLineElement(ByVal pLine As IGeometry, _
                               ByVal lLineStyle As Integer, _
                               ByVal pColor As ESRI.ArcGIS.Display.IRgbColor, _
                               ByVal lLineWidth As Double) As ILineElement

        Dim pLineElement As ILineElement
        Dim pEle As IElement = Nothing
        Dim pLineSym As ISimpleLineSymbol

        Try
            pLineSym = New ESRI.ArcGIS.Display.SimpleLineSymbol
            pLineSym.Width = lLineWidth
            pLineSym.Style = lLineStyle
            pLineSym.Color = pColor

            pLineElement = New LineElement
            pLineElement.Symbol = pLineSym
            pEle = pLineElement
            pEle.Geometry = pLine
        Catch ex As Exception
            MsgBox("Failed in calling CreateLineElement:" & ex.Message)
        Finally
            pLineSym = Nothing
        End Try
        ' The element is returned through its IElement variable and converted back to ILineElement
        ' on return.
        CreateLineElement = pEle
    End Function
    ''' <summary>
    ''' Same construction as CreateLineElement, but with a simple marker symbol of the given style,
    ''' color and size placed at the point. On failure it shows a message box and returns Nothing.
    ''' </summary>
    Public Function CreateMarkerElement(ByVal pPnt As IPoint, _
                                        ByVal pClr As IRgbColor, _
                                        ByVal lSize As Integer, _
                                        ByVal esriSMS As ESRI.ArcGIS.Display.esriSimpleMarkerStyle) As IMarkerElement
        Dim pMarkerElement As IMarkerElement
        Dim pEle As IElement
        Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol

        Try
            pSimpleMarkerSymbol = New SimpleMarkerSymbol
            pSimpleMarkerSymbol.Style = esriSMS
            pSimpleMarkerSymbol.Color = pClr
            pSimpleMarkerSymbol.Size = lSize

            pMarkerElement = New MarkerElement
            pMarkerElement.Symbol = pSimpleMarkerSymbol
            pEle = pMarkerElement
            pEle.Geometry = pPnt

        Catch ex As Exception
            pEle = Nothing
            MsgBox("CreateMarkerElement:" & ex.Message)
        Finally
            pSimpleMarkerSymbol = Nothing
        End Try
        CreateMarkerElement = pEle
    End Function
    ''' <summary>
    ''' Takes the marker style as a plain Int16 and casts it to esriSimpleMarkerStyle. It has no
    ''' error handling, so exceptions reach the caller instead of a message box.
    ''' </summary>
    Public Function CreateMarkerElement2(ByVal pPnt As IPoint, _
                               ByVal pClr As IRgbColor, _
                               ByVal lSize As Integer, _
                               ByVal intEsriSimpleMarkerStyle As Int16) As IMarkerElement
        Dim pMarkerElement As IMarkerElement
        Dim pEle As IElement
        Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol

        pSimpleMarkerSymbol = New SimpleMarkerSymbol
        pSimpleMarkerSymbol.Style = CType(intEsriSimpleMarkerStyle, esriSimpleMarkerStyle)
        pSimpleMarkerSymbol.Color = pClr
        pSimpleMarkerSymbol.Size = lSize

        pMarkerElement = New MarkerElement
        pMarkerElement.Symbol = pSimpleMarkerSymbol
        pEle = CType(pMarkerElement, IElement)
        pEle.Geometry = pPnt

        CreateMarkerElement2 = pMarkerElement
    End Function
#End Region

#Region "CountOfRasterLayerInMap"
    ''' <summary>
    ''' Counts the layers returned by pMap.Layer that implement IRasterLayer. The Object-typed
    ''' counters are late-bound numbers. On error it shows a message box and returns 0.
    ''' </summary>
    Public Function CountOfRasterLayer(ByVal pMap As IMap) As Short
        Dim pLayer As ILayer
        Dim lCount As Object
        Dim lCountOfLayer As Object
        Dim lMapLayerCount As Object
        Dim i As Int16

        On Error GoTo L0
        lMapLayerCount = CInt(pMap.LayerCount)
        If lMapLayerCount > 0 Then
            lCountOfLayer = 0
            For i = 0 To lMapLayerCount - 1
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is IRasterLayer Then
                    lCountOfLayer = lCountOfLayer + 1

                End If
            Next
            lCount = lCountOfLayer
        Else
            lCount = 0

        End If

        ' Returning here keeps normal flow from falling into the L0 handler.
        Return CType(lCount, Int16)

L0:
        MsgBox("Failed in layer count." & Err.Description)

    End Function
#End Region


#Region "AddRasterLayerToComboBox"

    ''' <summary>
    ''' Treats cboBox as a late-bound list control with Clear, AddItem, ItemData, ListCount,
    ''' ListIndex, Enabled and Text members. Each raster layer's name is added, and its map index is
    ''' stored in ItemData so a selection can be mapped back to pMap.Layer. For example, layers
    ''' [feature, rasterA, rasterB] give items rasterA→1 and rasterB→2.
    ''' </summary>
    Public Sub AddRasterLayerToComboBox(ByRef cboBox As Object, ByRef pMap As IMap)

        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim lMapLayerCount As Integer
        Dim i As Integer
        On Error GoTo L0

        cboBox.Clear()
        lMapLayerCount = pMap.LayerCount
        If lMapLayerCount > 0 Then
            ' The box is enabled whenever the map has any layers, even if none of them is a
            ' raster.
            cboBox.Enabled = True
            For i = 0 To lMapLayerCount - 1
                pLayer = pMap.Layer(i)
                If TypeOf pLayer Is IRasterLayer Then
                    cboBox.AddItem(pLayer.Name)
                    cboBox.ItemData(cboBox.ListCount - 1) = i
                End If
            Next
        End If
        If cboBox.ListCount > 0 Then
            cboBox.ListIndex = 0
            ' The first item is selected, and its text is re-read from the map through the stored
            ' index rather than from the list entry.
            cboBox.Text = pMap.Layer(cboBox.ItemData(0)).Name
        End If

        Exit Sub
L0:
        MsgBox("Add Layer to ComboBox:" & Err.Description)
        Exit Sub
    End Sub

#End Region

End Class
End Namespace
