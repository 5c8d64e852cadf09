' Opens, creates and identifies geodatabase workspaces, and manages maps, frame elements, graphics
' and layers in an ArcMap document. OpenVectorWorkSpace picks a workspace factory from the
' extension found in a location string and hands off to the SDE, Access, file geodatabase or
' shapefile opener. OpenFeatureWorkspace, IsSDEDataset and OpenSDEWorkspaceWithConnection build on
' those openers. The map helpers link up through names: CreateMap names both a map and its
' page-layout frame, GetMapByElementName finds a map by that frame name, and RemoveAllLayersByName
' uses the "map:layer" keys that GetAllLayersByName produces.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoDatabaseExtensions
Imports ESRI.ArcGIS.DataSourcesRaster
Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports System.IO
Imports System.Runtime.InteropServices

Namespace ESRI.PRIREFEN.ApFramework
Partial Public Class ApUtilsGen

#Region "Geodatabase"


    '==========================================================
    'Purpose:   Creates Workspace file of .mdb type.
    'Inputs:    sName - name of  .mdb with or without path
    '           sPath - database path.
    'Output:    Workspace Object
    '==========================================================
    Public Function CreateMDBWorkSpace(ByVal sName As String, ByRef bExist As Boolean, Optional ByRef sPath As String = "") As IWorkspace
        CreateMDBWorkSpace = Nothing
        ' Errors never stop the function: a failed step is skipped, and the result stays Nothing
        ' if neither open nor create succeeds.
        On Error Resume Next
        Dim pName As IName
        Dim pPropSet As IPropertySet
        Dim pWFactory As IWorkspaceFactory
        Dim pWorkspaceName As IWorkspaceName
        Dim pWorkspace As IWorkspace
        Dim sConnection As String
        Dim sInName As String

        sInName = sName
        ' A backslash in sName means the name already carries its folder, so any sPath the caller
        ' passed is dropped and both parts are taken from sName instead.
        If InStr(sInName, "\") > 0 Then sPath = ""  ''path included
        If sPath = "" Then    'path not initiated
            sPath = GetFilePath(sInName)
            sName = GetFileName(sInName)
        End If
        If Not sPath = "" Then sPath = GetPathNameWithBackSlash(sPath)

        MakeSureDirectoryPathExists(sPath)
        pPropSet = New PropertySetClass
        ' Appends ".MDB" unless the trimmed name already ends with it in any case, so "parcels"
        ' and "parcels.mdb" both point to the same file.
        sName = IIf(Right(UCase(Trim(sName)), 4) = ".MDB", sName, sName & ".MDB")
        pPropSet.SetProperty("Database", sPath & sName)
        pWFactory = New AccessWorkspaceFactoryClass
        pWFactory = pWFactory
        ' Opening comes first so an existing database is reused rather than overwritten; creation
        ' happens only when Open gives Nothing.
        pWorkspace = pWFactory.Open(pPropSet, 0)
        If pWorkspace Is Nothing Then  ''check if workspace already exist.metadata file can fool it
            ' Create takes the folder and the bare name separately, so the ".MDB" suffix added
            ' above is removed again before the call.
            sName = IIf(Right(UCase(sName), 4) = ".MDB", Left(sName, Len(sName) - 4), sName)
            pWorkspaceName = pWFactory.Create(sPath, sName, pPropSet, 0)
            pName = pWorkspaceName
            CreateMDBWorkSpace = pName.Open()
            ' bExist tells the caller whether an existing database was opened (True) or a new one
            ' was created (False).
            bExist = False
        Else : bExist = True
            CreateMDBWorkSpace = pWorkspace
        End If
    End Function



    '==========================================================
    'Purpose:   Open SDE workspace from file
    'Inputs:    SDE Location as string
    'Output:    workspace.
    '==========================================================
    Public Function OpenSDEWorkspaceFromFile(ByVal sLocation As String) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim pGPUtils As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        OpenSDEWorkspaceFromFile = Nothing

        pWorkspace = Nothing

        pGPUtils = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

        Try

            ' An exception here leaves pWorkspace Nothing, so the SDE factory fallback still
            ' runs. The fallback runs only when this call yields Nothing.
            Try
                pWorkspace = pGPUtils.OpenFromString(sLocation)
            Catch
                pWorkspace = Nothing
            End Try

            If pWorkspace Is Nothing Then
                pWorkspace = OpenSDEFromString(sLocation)
            End If

        Catch ex As Exception

        Finally
            pGPUtils = Nothing
        End Try

        Return pWorkspace

    End Function


    ''' <summary>
    ''' Uses the SDE factory directly on a connection string, and gives Nothing when that fails; it
    ''' is the fallback for OpenSDEWorkspaceFromFile.
    ''' </summary>
    Public Function OpenSDEFromString(ByVal sConn As String) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim workspace As IWorkspace = Nothing
        Dim pWorkspaceFactory2 As IWorkspaceFactory2

        Try

            pWorkspaceFactory2 = New ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactoryClass
            workspace = DirectCast(pWorkspaceFactory2.OpenFromString(sConn, 0), IWorkspace)

        Catch ex As Exception
            workspace = Nothing
        End Try


        Return workspace

    End Function


    ''' <summary>
    ''' Returns Nothing on any failure, so callers must check the result rather than catch errors.
    ''' </summary>
    Public Function OpenShapeFileWorkSpace(ByVal sLocation As String, ByVal hParentHwnd As Integer) As ESRI.ArcGIS.Geodatabase.Workspace

        Dim retWorkspace As IWorkspace
        Dim pWSFactory As ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory
        Dim pPropSet As IPropertySet

        Try
            pPropSet = New PropertySetClass

            ' The location is given a trailing backslash before it is passed as the DATABASE
            ' property, e.g. "C:\shapes" becomes "C:\shapes\".
            sLocation = IIf(Right(sLocation, 1) = "\", sLocation, sLocation & "\")

            pPropSet.SetProperty("DATABASE", sLocation)

            pWSFactory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactory

            retWorkspace = pWSFactory.Open(pPropSet, hParentHwnd)

        Catch ex As Exception
            retWorkspace = Nothing
        End Try


        Return retWorkspace


    End Function


    ''' <summary>
    ''' The location goes to the Access factory as given, with no extension or path checks, and any
    ''' error becomes a Nothing result.
    ''' </summary>
    Public Function OpenAccessWorkSpace(ByVal sLocation As String, ByVal hParentHwnd As Integer) As ESRI.ArcGIS.Geodatabase.Workspace

        Dim retWorkspace As IWorkspace
        Dim pWSFactory As ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory
        Dim pPropSet As IPropertySet


        Try
            pPropSet = New PropertySetClass

            pPropSet.SetProperty("DATABASE", sLocation)

            pWSFactory = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory

            retWorkspace = pWSFactory.Open(pPropSet, hParentHwnd)

        Catch ex As Exception
            retWorkspace = Nothing
        End Try


        Return retWorkspace


    End Function

    ''' <summary>
    ''' Shared, so it can be called without an instance; the workspace lives in memory, and a
    ''' failure is logged with its code and gives Nothing.
    ''' </summary>
    Public Shared Function CreateInMemoryWorkspace(ByVal sWorkSpaceName As String, Optional ByVal sParentDir As String = "", Optional ByVal pConnProp As IPropertySet = Nothing, Optional ByVal hwnd As Long = 0) As IWorkspace
        Dim retWorkspace As IWorkspace
        Dim pMemWksFact As IWorkspaceFactory
        Dim pWsName As IWorkspaceName


        Try
            pMemWksFact = New ESRI.ArcGIS.DataSourcesGDB.InMemoryWorkspaceFactory
            pWsName = pMemWksFact.Create(sParentDir, sWorkSpaceName, pConnProp, hwnd)
            retWorkspace = pWsName.Open()
        Catch ex As Exception
            retWorkspace = Nothing
            write2Log("CreateInMemoryWorkspace,-1190 " & ex.Message, False)
        End Try

        Return retWorkspace


    End Function

    ''' <summary>
    ''' The checks run in a fixed order, SDE, then Access, then file geodatabase, and anything else
    ''' is treated as a shapefile folder. A string that holds more than one extension goes to the
    ''' first match, e.g. "C:\a.mdb\b.sde" is opened as SDE.
    ''' </summary>
    Public Function OpenVectorWorkSpace(ByVal sLocation As String, ByVal hParentHwnd As Integer) As ESRI.ArcGIS.Geodatabase.Workspace

        Dim iIsSDE As Short
        Dim iIsAccess As Short
        Dim iIsFileGDB As Short
        Dim sLocationUCase As String
        Dim sMdbString As String
        Dim sSDEString As String
        Dim sGDBString As String
        Dim retWorkspace As IWorkspace

        Try


            ' Matching is done on an upper-cased copy, so ".gdb", ".Gdb" and ".GDB" are treated
            ' the same.
            sLocationUCase = UCase(sLocation)

            sMdbString = ".MDB"
            sSDEString = ".SDE"
            sGDBString = ".GDB"
            iIsSDE = InStr(sLocationUCase, sSDEString)

            iIsAccess = InStr(sLocationUCase, sMdbString)

            iIsFileGDB = InStr(sLocationUCase, sGDBString)

            If iIsSDE > 0 Then
                retWorkspace = OpenSDEWorkspaceFromFile(sLocation)
            ElseIf iIsAccess > 0 Then 'Access
                retWorkspace = OpenAccessWorkSpace(sLocation, hParentHwnd)
            ElseIf iIsFileGDB > 0 Then ''file gdb
                Dim sPath As String
                Dim sName As String
                Dim iPos As Int16
                ' The split is at the last backslash: "C:\Data\Parcels.gdb" gives sPath "C:\DATA\"
                ' and sName "PARCELS.GDB", both in upper case because they come from the
                ' upper-cased copy.
                iPos = InStrRev(sLocationUCase, "\")
                sPath = Left(sLocationUCase, iPos)
                sName = Right(sLocationUCase, Len(sLocationUCase) - iPos)
                Dim bExist As Boolean
                retWorkspace = Try2OpenOrCreateFileGDB(sPath, sName, hParentHwnd, bExist, Nothing, True)

            Else
                retWorkspace = OpenShapeFileWorkSpace(sLocation, hParentHwnd)
            End If

        Catch ex As Exception
            retWorkspace = Nothing
        End Try


        Return retWorkspace


    End Function

    ''' <summary>
    ''' The workspace returned by OpenVectorWorkSpace is turned into IFeatureWorkspace by late
    ''' binding (Option Strict Off); if that conversion throws, the result is Nothing.
    ''' </summary>
    Public Function OpenFeatureWorkspace(ByVal sConnect As String) As IFeatureWorkspace

        Try

            OpenFeatureWorkspace = OpenVectorWorkSpace(sConnect, 0)

        Catch ex As Exception
            OpenFeatureWorkspace = Nothing
        End Try

    End Function

    Public Function LocationSupportsAccess(ByVal sContainer As String) As Boolean
        ' A plain substring test that is case-sensitive, so ".mdb" matches but ".MDB" does not.
        LocationSupportsAccess = (InStr(sContainer, ".mdb") > 0)
    End Function

    Public Function LocationSupportsSDE(ByVal sContainer As String) As Boolean
        ' True only when the text starts with "Database", e.g. "Database Connections\server.sde";
        ' the same word later in the string does not count.
        LocationSupportsSDE = (InStr(sContainer, "Database") = 1)
    End Function

    Public Function LocationSupportsRasters(ByVal sContainer As String) As Boolean
        ' VB's And does not short-circuit, so all three checks always run, including the workspace
        ' open inside IsCoverage. True means the location is not a coverage, not an Access
        ' database and not an SDE connection.
        Return (Not IsCoverage(sContainer) And Not LocationSupportsAccess(sContainer) And Not LocationSupportsSDE(sContainer))
    End Function

    Public Function LocationSupportsTins(ByVal sContainer As String) As Boolean
        ' Uses the same rule as LocationSupportsRasters.
        Return (Not IsCoverage(sContainer) And Not LocationSupportsAccess(sContainer) And Not LocationSupportsSDE(sContainer))
    End Function

    Public Function IsAccessDataset(ByVal sDBName As String, ByVal sDSName As String) As Boolean
        ' Any error jumps to L0, where the function ends with its default value, False. This
        ' happens when the database or dataset cannot be opened.
        On Error GoTo L0

        Dim pWSFact As IWorkspaceFactory
        Dim pWS As IFeatureWorkspace
        Dim pSpRefProp As IPropertySet
        Dim pDS As IFeatureDataset

        pWSFact = New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass
        pSpRefProp = New ESRI.ArcGIS.esriSystem.PropertySetClass
        pSpRefProp.SetProperty("DATABASE", sDBName)
        pWS = pWSFact.Open(pSpRefProp, 0)
        pDS = pWS.OpenFeatureDataset(sDSName)

        Return (Not pDS Is Nothing)
L0:
    End Function

    Public Function IsSDEDataset(ByVal sDBName As String, ByVal sDSName As String) As Boolean

        Dim pWS As IFeatureWorkspace = Nothing
        Dim pDS As IFeatureDataset = Nothing
        Dim bRet As Boolean = True

        Try

            ' If no workspace opens, pWS is Nothing, the next call throws, and the Catch returns
            ' False.
            pWS = OpenSDEWorkspaceFromFile(sDBName)
            pDS = pWS.OpenFeatureDataset(sDSName)
            bRet = (Not pDS Is Nothing)

        Catch ex As Exception
            bRet = False
        Finally
            ' The COM objects are released in Finally, so each path, including the failure path,
            ' frees the dataset and workspace.
            If Not pDS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDS)
                pDS = Nothing
            End If
            If Not pWS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWS)
                pWS = Nothing
            End If
        End Try

        IsSDEDataset = bRet

    End Function
    ''' <summary>
    ''' Treats sContainer as a coverage folder. Its parent directory is opened as an ArcInfo
    ''' workspace and its own name as the dataset, e.g. "C:\work\roads" opens "C:\work" and looks
    ''' for "roads".
    ''' </summary>
    Public Function IsCoverage(ByVal sContainer) As Boolean
        Dim sParentDir As String
        Dim sCoverage As String
        Dim pInfoWSFact As IWorkspaceFactory = Nothing
        Dim pInfoFeatureWS As IFeatureWorkspace = Nothing
        Dim pInfoFeatureDS As IFeatureDataset = Nothing
        Try
            Dim pFSO As New DirectoryInfo(sContainer)

            ' For a root path Parent is Nothing, which throws here and makes the function return
            ' False.
            sParentDir = pFSO.Parent.FullName
            sCoverage = pFSO.Name

            pInfoWSFact = New ESRI.ArcGIS.DataSourcesFile.ArcInfoWorkspaceFactory
            pInfoFeatureWS = pInfoWSFact.OpenFromFile(sParentDir, 0)
            pInfoFeatureDS = pInfoFeatureWS.OpenFeatureDataset(sCoverage)

            Return Not pInfoFeatureDS Is Nothing
        Catch ex As Exception
            Return False
        Finally
            ' Finally still runs after the Return statements, so the COM objects are released
            ' whether or not the coverage was found.
            If Not pInfoWSFact Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInfoWSFact)
                pInfoWSFact = Nothing

            End If
            If Not pInfoFeatureWS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInfoFeatureWS)
                pInfoFeatureWS = Nothing
            End If
            If Not pInfoFeatureDS Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInfoFeatureDS)
                pInfoFeatureDS = Nothing
            End If

        End Try

    End Function

#End Region

#Region " Map Sub-Functions "


    Public Function OpenSDEWorkspaceWithConnection(ByVal sConnect As String) As IWorkspace
        Dim idx
        Dim pWs As IWorkspace = Nothing

        Try
            ' Everything from "Connection to" onward is kept behind a "Database Connections\"
            ' prefix, e.g. "X\Connection to srv.sde" becomes "Database Connections\Connection to
            ' srv.sde"; a string without that text is passed on unchanged.
            idx = InStr(sConnect, "Connection to")
            If idx > 0 Then
                sConnect = "Database Connections\" & Right$(sConnect, Len(sConnect) - idx + 1)
            End If
            pWs = OpenSDEWorkspaceFromFile(sConnect)

        Catch ex As Exception
            pWs = Nothing
        End Try

        Return pWs

    End Function

    ''' <summary>
    ''' The map gets MapViewName, or sMapName when none is given, while its page-layout frame
    ''' element always gets sMapName. That frame name is the one GetMapByElementName searches for.
    ''' On Error Resume Next lets later steps run even if an earlier one fails.
    ''' </summary>
    Public Function CreateMap(ByRef pMxDoc As IMxDocument, ByVal sMapName As String, Optional ByVal bAsActiveView As Boolean = False, Optional ByVal MapViewName As String = "") As IMap
        On Error Resume Next

        Dim pMaps As IMaps
        Dim pMap As IMap
        Dim pMapFrame As IMapFrame
        Dim pMapElement As IElement
        Dim pEnv As IEnvelope
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pElementProperties As IElementProperties

        pMaps = pMxDoc.Maps
        pMap = pMaps.Create
        pMaps.Add(pMap)
        If MapViewName = "" Then  '' if this empty the default name is "Layers" with make name add "Map"
            MapViewName = sMapName
        End If
        pMap.Name = MapViewName
        ' Refreshes the table of contents so that the new map appears before its frame is built.
        pMxDoc.UpdateContents()


        pMapFrame = New MapFrame
        pMapFrame.Map = pMap
        pMapElement = pMapFrame
        pElementProperties = pMapElement


        pEnv = New Envelope
        ' The frame is placed in a 1 by 1 box at the page origin, (0,0) to (1,1).
        pEnv.PutCoords(0#, 0#, 1, 1)


        pMapElement.Geometry = pEnv


        pElementProperties.Name = sMapName  '' Data Frame element name.

        pGraphicsContainer = pMxDoc.PageLayout
        ' Index 0 is the z-order argument of AddElement.
        pGraphicsContainer.AddElement(pMapElement, 0)

        If bAsActiveView = True Then
            pMxDoc.ActiveView = pMap
        End If

        CreateMap = pMap
    End Function

    ''' <summary>
    ''' Walks every map and stores at most one layer per map, the one GetpLayerByDatasetName
    ''' returns. The key is "MapName:LayerName", and RemoveAllLayersByName splits it to find the map
    ''' again. Errors are swallowed, so a partial collection can come back.
    ''' </summary>
    Public Function GetAllLayersByName(ByRef pMxDoc As IMxDocument, ByVal sDatasetName As String) As dCollection
        'dictinary of maps as key and all layers of certain dataset name
        Dim i As Int16
        Dim pMap As IMap
        Dim j As Int16
        Dim pLayer As ILayer
        Dim sMapLayer As String
        Dim sLayerName As String
        Dim sMapName As String
        Dim sTemp() As String
        Dim iCount As Int16
        Dim iOutCount As Int16
        Dim pCollect As New dCollection
        Try


            With pMxDoc.Maps
                iCount = .Count
                If iCount > 0 Then
                    For i = 0 To iCount - 1
                        sMapName = ""
                        sLayerName = ""
                        pMap = .Item(i)
                        If Not pMap Is Nothing Then
                            sMapName = pMap.Name
                            pLayer = GetpLayerByDatasetName(pMap, sDatasetName, "")
                            If Not pLayer Is Nothing Then
                                pCollect.Add(pLayer, pMap.Name & ":" & pLayer.Name)
                            End If
                        End If
                    Next
                End If
            End With
        Catch ex As Exception
        End Try

        GetAllLayersByName = pCollect


    End Function

    Public Function GetMapByName(ByRef pMxDoc As IMxDocument, ByVal sName As String) As IMap
        Dim pMaps As IMaps
        Dim iCount As Int16
        Dim i As Int16
        Dim pMap As IMap
        Dim pMapOut As IMap
        pMapOut = Nothing
        Try


            pMaps = pMxDoc.Maps
            iCount = pMaps.Count
            If iCount > 0 Then
                For i = 0 To iCount - 1
                    pMap = pMaps.Item(i)
                    If Not pMap Is Nothing Then
                        ' The comparison ignores case and surrounding spaces, and the first
                        ' matching map wins.
                        If UCase(Trim(pMap.Name)) = UCase(Trim(sName)) Then
                            pMapOut = pMap
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            write2Log("GetMapByName,-2089 " & ex.Message)
        End Try

        Return pMapOut

    End Function


    ''' <summary>
    ''' Matches the name of each map's frame element on the page layout, ignoring case, not the
    ''' map's own name. When no frame matches and bCreate is set, a new map is created with
    ''' MapElementName as both its frame and map name. If pMxDoc is Nothing, the result is Nothing.
    ''' </summary>
    Public Function GetMapByElementName(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal MapElementName As String, ByVal bCreate As Boolean) As ESRI.ArcGIS.Carto.IMap
        Dim i As Short
        Dim pElementProperties As IElementProperties
        Dim pMapElement As IElement
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pMaps As IMaps
        Dim iCount As Short
        Dim pMap As IMap
        Dim pMapFrame As IMapFrame
        Dim pMapOut As IMap

        pMapOut = Nothing
        Try
            If Not pMxDoc Is Nothing Then
                pGraphicsContainer = pMxDoc.PageLayout
                pMaps = pMxDoc.Maps
                ' iCount holds the last index, not the count, so the loop runs over 0 through
                ' Count-1 and is skipped when there are no maps.
                iCount = pMaps.Count - 1
                For i = 0 To iCount
                    pMap = pMaps.Item(i)
                    pMapFrame = pGraphicsContainer.FindFrame(pMap)
                    pMapElement = pMapFrame
                    pElementProperties = pMapElement
                    If UCase(pElementProperties.Name) = UCase(MapElementName) Then
                        pMapOut = pMap
                        Exit For
                    End If
                Next
                If pMapOut Is Nothing And bCreate Then

                    pMapOut = CreateMap(pMxDoc, MapElementName, False, "")
                End If
            End If
        Catch ex As Exception
            write2Log("GetMapByElementName,-2137 " & ex.Message)
        End Try

        Return pMapOut
    End Function


    Public Sub SetElementName(ByRef pElement As ESRI.ArcGIS.Carto.IElement, ByVal sName As String)
        Dim pElementProp As ESRI.ArcGIS.Carto.IElementProperties
        ' Does nothing when pElement is Nothing.
        If Not pElement Is Nothing Then
            pElementProp = pElement
            pElementProp.Name = sName
        End If
    End Sub

    ''' <summary>
    ''' Deletes every graphic in the map's active view whose name matches, ignoring case, and
    ''' returns how many were deleted.
    ''' </summary>
    Public Function RemoveElementsByName(ByRef pMap As IMap, ByVal sName As String) As Int16
        Dim bExist As Boolean
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pElement As IElement
        Dim pElementProperties As IElementProperties
        Dim TotalElements As Int16
        Dim iDelCount As Int16
        Try


            sName = UCase(sName)
            If Not pMap Is Nothing Then
                pGraphicsContainer = CType(pMap, IActiveView).GraphicsContainer
                pGraphicsContainer.Reset()
                pElement = pGraphicsContainer.Next
                iDelCount = 0
                Do While Not pElement Is Nothing
                    pElementProperties = pElement
                    If UCase(pElementProperties.Name) = UCase(sName) Then
                        iDelCount = iDelCount + 1
                        pGraphicsContainer.DeleteElement(pElement)
                        ' Deleting an element during enumeration disturbs the iteration, so the
                        ' scan restarts from the beginning; matches already passed have been
                        ' deleted, so they will not be found again.
                        pGraphicsContainer.Reset()
                    End If
                    pElement = pGraphicsContainer.Next
                Loop
            End If
        Catch ex As Exception
            ' On an error the count is returned negated, e.g. an exception after 3 deletions
            ' returns -3. An error before any deletion still returns 0.
            iDelCount = iDelCount * -1
        End Try

        RemoveElementsByName = iDelCount

    End Function

    ''' <summary>
    ''' Deletes the layers found by GetAllLayersByName and returns how many DeleteLayer calls were
    ''' made. The map is found again from the part of each key before ":".
    ''' </summary>
    Public Function RemoveAllLayersByName(ByRef pMxDoc As IMxDocument, ByVal sName As String) As Int16
        Dim m As Int16
        Dim pMap As IMap
        Dim pLayer As ILayer
        Dim sLayer As String
        Dim sMapName As String
        Dim sLayerName As String
        Dim iCount As Int16
        Dim iOutCount As Int16
        Dim iIDX As Int16
        Dim pCollection As dCollection
        Dim vKey As Object
        Dim astr() As String = Nothing
        Dim k As Int16

        On Error Resume Next
        RemoveAllLayersByName = 0
        iOutCount = 0
        pCollection = GetAllLayersByName(pMxDoc, sName)
        If Not pCollection Is Nothing Then

            For Each vKey In pCollection.ReturnKeys()
                pLayer = pCollection.GetValue(vKey)
                k = StringParser(vKey, ":", astr)
                ' Keys without at least two parts are skipped, because their map name cannot be
                ' recovered.
                If k >= 2 Then
                    sMapName = astr(0)
                    pMap = GetMapByName(pMxDoc, sMapName)
                    If Not pMap Is Nothing Then
                        pMap.DeleteLayer(pLayer)
                        iOutCount = iOutCount + 1
                    End If
                End If
            Next

        End If

        RemoveAllLayersByName = iOutCount
    End Function

    ''' <summary>
    ''' Returns True even when pMap is Nothing; it returns False only if clearing or refreshing
    ''' throws. The view is redrawn only when bRefreshMap is set.
    ''' </summary>
    Public Function RemoveAllGraphics(ByRef pMap As IMap, Optional ByVal bRefreshMap As Boolean = False) As Boolean
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pActiveView As IActiveView
        RemoveAllGraphics = True
        Try


            If Not pMap Is Nothing Then
                pActiveView = pMap
                pGraphicsContainer = pActiveView.GraphicsContainer
                pGraphicsContainer.DeleteAllElements()
                If bRefreshMap Then pActiveView.Refresh()
            End If
            RemoveAllGraphics = True
        Catch ex As Exception
            RemoveAllGraphics = False
        End Try

    End Function

#End Region

End Class
End Namespace
