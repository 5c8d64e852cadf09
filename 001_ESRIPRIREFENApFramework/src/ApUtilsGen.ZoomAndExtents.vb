' Provides ArcMap helpers for locating workspaces, feature classes and tables, and for moving the
' map view onto a geometry, a point or a scale. Zoom2Geometry is the main navigation entry: it
' hands points to Zoom2Point and builds envelopes with EnvelopeExpand or GetScaledExtent before
' assigning the active view extent. GetWorkSpaceViaMap walks map layers and applies WorkspaceOK as
' a user and server filter. GetPlotExtent uses GetMapExtent and FindElementByName to turn a
' map-space extent into page-layout coordinates.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.PRIREFEN.ApFramework
Partial Public Class ApUtilsGen

    ''' <summary>
    ''' Searches top-level layers in map order and stops at the first feature layer whose workspace
    ''' passes WorkspaceOK. Group layers are searched one level deep, through their direct children
    ''' only. Any exception makes the result Nothing.
    ''' </summary>
    Public Function GetWorkSpaceViaMap(ByVal pMap As IMap, Optional ByVal ServerName As String = "",
                                       Optional ByVal UserName As String = "") As IWorkspace
        '**************************************************************************************************
        'Returns the first valid workspace from the map layers
        'Input: pMap contains GIS Layers, ServerName & UserName  are filters
        'Returns: The first Workspace that has a non-null featureclass
        '**************************************************************************************************
        Dim cnt As Short, cnt1 As Short
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pDataset As IDataset, pNewWorkspace As IWorkspace, pUID As UID
        Dim lcnt As Short, pLayer As ILayer, pFL As IFeatureLayer
        Dim pGroupLayer As ICompositeLayer, pWorkspace As IWorkspace

        Try
            If TypeOf pMap Is IMap Then
                With pMap
                    ' LayerCount is read once when the loop starts, and the loop variable is a
                    ' Short.
                    For cnt = 0 To (.LayerCount - 1)
                        pLayer = .Layer(cnt)

                        If TypeOf pLayer Is IFeatureLayer Then
                            pFeatureLayer = .Layer(cnt)

                            If TypeOf pFeatureLayer Is IFeatureLayer Then
                                pFeatureClass = pFeatureLayer.FeatureClass
                                If pFeatureClass IsNot Nothing Then
                                    pDataset = pFeatureClass
                                    If pDataset IsNot Nothing Then
                                        pWorkspace = pDataset.Workspace
                                        ' With empty ServerName and UserName, the first non-null
                                        ' workspace is accepted.
                                        If WorkspaceOK(pWorkspace, ServerName, UserName) Then
                                            pNewWorkspace = pWorkspace
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        ElseIf TypeOf pLayer Is IGroupLayer Then
                            'LOOP THROUGH GROUP LAYER
                            pGroupLayer = pLayer
                            With pGroupLayer
                                ' Unlike the top-level branch, children here are skipped unless
                                ' their Valid flag is True.
                                For lcnt = 0 To .Count - 1
                                    If TypeOf .Layer(lcnt) Is IFeatureLayer Then
                                        pFL = .Layer(lcnt)
                                        If pFL.Valid Then
                                            pFeatureClass = pFL.FeatureClass
                                            If pFeatureClass IsNot Nothing Then
                                                pDataset = pFeatureClass
                                                If pDataset IsNot Nothing Then
                                                    pWorkspace = pDataset.Workspace
                                                    If WorkspaceOK(pWorkspace, ServerName, UserName) Then
                                                        pNewWorkspace = pWorkspace
                                                        ' This Exit For leaves only the inner group loop, so
                                                        ' the check after End With is needed to stop the
                                                        ' outer layer loop as well.
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End With

                            If pNewWorkspace IsNot Nothing Then Exit For
                        End If
                    Next
                End With
            End If
        Catch ex As Exception
            pNewWorkspace = Nothing
        End Try
        Return pNewWorkspace
   End Function
    ''' <summary>
    ''' Only remote-database workspaces are filtered. Local and file workspaces always return True,
    ''' and a Nothing workspace returns False.
    ''' </summary>
    Public Function WorkspaceOK(ByVal pWorkspace As IWorkspace,
                                Optional ByVal ServerName As String = "",
                                Optional ByVal UserName As String = "") As Boolean
        '****************************************************************************************
        'Returns False if the workspace is SDE and connected as other user or at other server
        'else return True
        'Input     pWorkspace, UserName and ServerName
        'returns   True if pWorkspace is not sde or connect as user UserName to server ServerName
        '****************************************************************************************
        On Error GoTo ErrHandler
        Dim pWorkspaceProp As IPropertySet

        WorkspaceOK = True
        If Not pWorkspace Is Nothing Then
            ' If a remote workspace has neither filter set, it also passes without its connection
            ' properties being read.
            If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                If UserName <> "" Or ServerName <> "" Then
                    ' Both filters are trimmed and upper-cased, so " gis " matches a USER property
                    ' of "gis".
                    UserName = UCase(Trim(UserName))
                    ServerName = UCase(Trim(ServerName))
                    pWorkspaceProp = pWorkspace.ConnectionProperties


                    If UserName <> "" Then
                        If UserName = UCase(Trim(CStr((pWorkspaceProp.GetProperty("USER"))))) Then
                            WorkspaceOK = True
                        Else
                            WorkspaceOK = False
                        End If
                    Else
                        WorkspaceOK = True
                    End If

                    ' The server test runs only after the user test has passed, so both filters
                    ' must match when both are given.
                    If WorkspaceOK = True Then
                        If ServerName <> "" Then
                            If ServerName = Trim(UCase(pWorkspaceProp.GetProperty("SERVER"))) Then
                                WorkspaceOK = True
                            Else
                                WorkspaceOK = False
                            End If
                        Else
                            WorkspaceOK = True
                        End If
                    End If

                Else
                    WorkspaceOK = True
                End If

            Else
                WorkspaceOK = True
            End If
        Else
            WorkspaceOK = False
        End If
        Exit Function
ErrHandler:
        ' A failure, such as a missing USER or SERVER property, rejects the workspace instead of
        ' raising an error.
        WorkspaceOK = False
    End Function
    ''' <summary>
    ''' Tries the name exactly as given first. If the workspace returns Nothing, it tries again with
    ''' the base name produced by GetDatasetBaseName using a "." delimiter. An exception skips the
    ''' retry and returns Nothing.
    ''' </summary>
    Public Function OpenFeatureClass(ByVal pFeatureWorkspace As IFeatureWorkspace, _
                                        ByVal FeatureClassName As String) As IFeatureClass
        '******************************************************************************
        'opens a feature class.
        'Input      pFeatureWorkspace, FeatureClassName
        'returns    IFeatureClass or nothing
        '******************************************************************************
        Try
            If Not pFeatureWorkspace Is Nothing Then

                OpenFeatureClass = pFeatureWorkspace.OpenFeatureClass(FeatureClassName)
                If OpenFeatureClass Is Nothing Then
                    Dim sDelim As String = "."
                    Dim sBaseName As String = GetDatasetBaseName(FeatureClassName, sDelim, "")
                    OpenFeatureClass = pFeatureWorkspace.OpenFeatureClass(sBaseName)
                End If
            Else
                OpenFeatureClass = Nothing
            End If
        Catch ex As Exception
            OpenFeatureClass = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Centers the active view on the centroid of the geometry's envelope. The envelope size comes
    ''' from ZoomScale, from dRatioOfShpExt or dExpandRatio, or from the shape itself, in that order
    ''' of precedence. A geometry that is neither a point nor castable to IPolycurve raises from the
    ''' cast, because nothing here catches it.
    ''' </summary>
    Public Sub Zoom2Geometry(ByVal pGeom As IGeometry, ByVal pMap As IMap,
                             Optional ByVal dExpandRatio As Double = 0, Optional ByVal dRatioOfShpExt As Double = 0,
                             Optional ByVal bRefresh As Boolean = True, Optional ByVal ZoomScale As Single = 0)
        '********************************************************************************************************************
        'Input      pGeom   will be set visible on the screen, it may or not be in the map
        '           pMap    map to be focused
        '           dExpandRatio   enlarges the visible extent if positive
        '           bRefresh    redraws the map if true
        '           dRatioOfShpExt  if greater than zero, the ratio of visible extent exceeding the pGeom extent
        'returns    nothing
        '080229:    added dRatioOfShpExt   to resolve selected shape not seen due to the large scale of the dataset
        '********************************************************************************************************************
        If TypeOf pGeom Is IPoint Then
            ' Points have no area to size an extent from, so they are handled separately.
            ' Zoom2Point keeps the current view size or rescales it.
            Call Zoom2Point(pGeom, pMap, dExpandRatio, bRefresh, ZoomScale)
            Exit Sub
        End If

        Dim pEnvelope1 As IEnvelope, pEnvelop2 As IEnvelope
        Dim pPoint1 As IPoint
        Dim pActiveView As IActiveView, pArea As IArea
        Dim dExtRatio As Double

        pEnvelope1 = CType(CType(pGeom, IPointCollection), IPolycurve).Envelope
        pArea = pEnvelope1
        pActiveView = pMap
        If ZoomScale <> 0 Then
            ' GetScaledExtent changes the map scale as a side effect. Only its returned size is
            ' used, because the envelope is re-centered below.
            pEnvelop2 = GetScaledExtent(pMap, ZoomScale)

        Else
            If dExpandRatio = 0 And dRatioOfShpExt = 0 Then
                'ZOOM TO SHAPE
                pEnvelop2 = pEnvelope1
            Else
                'ZOOM TO VISIBLE TO SHOW SHAPE BEFORE SMALLER THAN A GIVEN RATIO
                If dRatioOfShpExt <> 0 Then
                    ' A shape ratio sizes the view from the shape's own envelope. An expand ratio
                    ' alone sizes it from the current visible extent.
                    pEnvelop2 = pEnvelope1
                Else
                    pEnvelop2 = pActiveView.Extent
                End If

                ' A non-zero dRatioOfShpExt takes priority over dExpandRatio.
                dExtRatio = CType(IIf(CBool(dRatioOfShpExt), dRatioOfShpExt, dExpandRatio), Double)

                If dExtRatio <> 0 Then
                    'EXPAND THE EXTENT
                    Dim dW As Double, dH As Double, dV_W As Double, dV_H As Double
                    dW = pEnvelope1.Width : dH = pEnvelope1.Height
                    dV_W = pEnvelop2.Width
                    'pEnvelop2.Height HEIGHT OF THE screen EXTENT
                    'pEnvelop2.Width  WIDTH OF THE screen EXTENT
                    'GOING TO CHECK THE HEIGHT RATIO AND WIDTH RATIO OF THE VISIBLE EXTENT AND SHAPE EXTENT 
                    If (pEnvelop2.Height * dExtRatio < dH) Or (dV_W * dExtRatio < dW) Then
                        pEnvelop2 = pEnvelope1
                        dExtRatio = 1.5
                    End If
                    pEnvelop2 = EnvelopeExpand(pEnvelop2, dExtRatio)
                End If
            End If

        End If

        ' The centroid of the shape envelope is used even when a scaled or expanded extent was
        ' chosen, so the shape is always centered.
        pPoint1 = pArea.Centroid
        pEnvelop2.CenterAt(pPoint1)
        pActiveView.Extent = pEnvelop2
        If bRefresh Then pActiveView.Refresh()

    End Sub
    ''' <summary>
    ''' Keeps the current visible-bounds size unless a positive ZoomScale or dExpandRatio is given,
    ''' then centers that envelope on the point. Unlike Zoom2Geometry, non-positive values are
    ''' ignored here.
    ''' </summary>
    Private Sub Zoom2Point(ByVal pPoint As IPoint, ByVal pMap As IMap, _
                           Optional ByVal dExpandRatio As Double = 0,
                           Optional ByVal bRefresh As Boolean = False, Optional ByVal ZoomScale As Single = 0)
        '******************************************************************************************************
        'Input      pPoint  will be set visible on the screen, it may or not be in the map
        '           pMap    map to be focused
        '           bRefresh    redraws the map if true
        'returns    nothing
        '******************************************************************************************************
        Dim pActiveView As IActiveView, pEnvelop As IEnvelope
        Dim pEnvelop1 As IEnvelope
        pActiveView = pMap
        pEnvelop = pActiveView.ScreenDisplay.DisplayTransformation.VisibleBounds
        If ZoomScale > 0 Then
            pEnvelop1 = GetScaledExtent(pMap, ZoomScale)
        ElseIf dExpandRatio > 0 Then
            pEnvelop1 = EnvelopeExpand(pEnvelop, dExpandRatio)
        Else
            ' Takes a copy through the Envelope property so that CenterAt moves the copy and not
            ' the display's visible bounds object.
            pEnvelop1 = pEnvelop.Envelope
        End If

        pEnvelop1.CenterAt(pPoint)
        pActiveView.Extent = pEnvelop1
        If bRefresh Then pActiveView.Refresh()

    End Sub
    ''' <summary>
    ''' Scales width and height about the envelope's centroid and returns a new envelope. A ratio of
    ''' zero or less returns an unscaled copy. Example: a 10x4 envelope centered at (5,2) with ratio
    ''' 1.5 becomes X -2.5..12.5, Y -1..5.
    ''' </summary>
    Public Function EnvelopeExpand(ByVal pEnv As IEnvelope, ByVal dExpandRatio As Double) As IEnvelope

        On Error Resume Next
        If dExpandRatio > 0 Then
            Dim pPoint1 As IPoint
            Dim pArea As IArea
            Dim dWid As Double
            Dim dHt As Double
            Dim dXMin As Double
            Dim dXMax As Double
            Dim dYMin As Double
            Dim dYMax As Double
            Dim tmpEnv As IEnvelope

            pArea = pEnv : pPoint1 = pArea.Centroid
            dWid = pEnv.Width
            dHt = pEnv.Height

            dWid = dWid * dExpandRatio : dHt = dHt * dExpandRatio
            dWid = dWid / 2 : dHt = dHt / 2
            dXMin = pPoint1.X - dWid : dXMax = pPoint1.X + dWid
            dYMin = pPoint1.Y - dHt : dYMax = pPoint1.Y + dHt
            ' The copy keeps the source envelope's spatial reference while its bounds are
            ' overwritten.
            tmpEnv = pEnv.Envelope
            tmpEnv.XMin = dXMin
            tmpEnv.XMax = dXMax
            tmpEnv.YMin = dYMin
            tmpEnv.YMax = dYMax
            Return tmpEnv
        Else
            Return pEnv.Envelope
        End If

    End Function
    ''' <summary>
    ''' Setting MapScale resizes the view, and the resulting extent is read back from the same map
    ''' as an active view.
    ''' </summary>
    Private Function GetScaledExtent(ByVal pMap As IMap, ByVal sScale As Single) As IEnvelope
        pMap.MapScale = sScale
        Return CType(pMap, IActiveView).Extent

    End Function
    ''' <summary>
    ''' Copies non-empty attribute values from source to target as strings, only for fields present
    ''' in both. Returns the number of fields set, or -1 on failure. Null inputs return -1 without
    ''' the message box.
    ''' </summary>
    Private Function CopyFeatureAttributes(ByVal pFeatureTarget As IFeature,
    ByVal pFeatureSource As IFeature, Optional ByVal cFields2Exclude As Collection = Nothing,
    Optional ByVal cFieldsOnly As Collection = Nothing) As Short
        'Return Values: -1=Error, otherwise the number of attributes set in the target feature

        On Error GoTo EH


        Dim i As Integer, st As Short, cnt As Short
        Dim pFields As IFields, pField As IField, pTableName As String, ok As Boolean
        Dim sFieldName As String, sValue As String, sTmp As String, ifld As Integer

        If pFeatureSource Is Nothing Or pFeatureTarget Is Nothing Then
            ' Setting st to 1 before jumping is what suppresses the MsgBox in the handler.
            st = 1 : GoTo EH
        End If

        pFields = pFeatureSource.Fields
        cnt = pFields.FieldCount
        CopyFeatureAttributes = 0
        If cnt > 0 Then
            ' When an explicit field list is given, no geometry, OID or exclusion filtering is
            ' applied. An empty list copies nothing and returns 0.
            If cFieldsOnly IsNot Nothing Then
                If cFieldsOnly.Count > 0 Then
                    For Each sFieldName In cFieldsOnly
                        ifld = pFeatureSource.Fields.FindField(sFieldName)
                        If ifld >= 0 Then
                            i = pFeatureTarget.Fields.FindField(sFieldName)
                            If i >= 0 Then
                                If "" & pFeatureSource.Value(ifld) <> "" Then
                                    pFeatureTarget.Value(i) = "" & pFeatureSource.Value(ifld)
                                    CopyFeatureAttributes = CopyFeatureAttributes + 1
                                End If
                            End If
                        End If
                    Next
                End If

            Else
                For i = 0 To (cnt - 1)
                    pField = pFields.Field(i)
                    sFieldName = UCase(pField.Name)
                    ok = True
                    ' Geometry, OID and blob fields, along with the common area, length and
                    ' object-ID names and the table's own OID field, are never copied in the
                    ' full-copy path.
                    If pField.Type = esriFieldType.esriFieldTypeGeometry Or _
                        pField.Type = esriFieldType.esriFieldTypeOID Or _
                        pField.Type = esriFieldType.esriFieldTypeBlob Then
                        ok = False
                    ElseIf sFieldName = "SHAPE.AREA" Or sFieldName = "SHAPE.LEN" Or _
                         sFieldName = "OBJECTID" Or UCase(sFieldName) = "OID" Or _
                         sFieldName = UCase(pFeatureSource.Table.OIDFieldName) Then
                        ok = False
                    End If

                    If Not cFields2Exclude Is Nothing Then
                        If ok Then
                            For Each sTmp In cFields2Exclude
                                ' Exclusion names are trimmed and compared upper-case against the
                                ' upper-cased field name, so the match ignores case.
                                If UCase(Trim(sTmp)) = sFieldName Then
                                    ok = False : Exit For
                                End If
                            Next
                        End If
                    End If

                    If ok Then
                        'JUST COPY NON-EmT ATTRIBUTES
                        ifld = pFeatureTarget.Fields.FindField(sFieldName)
                        If ifld >= 0 Then
                            sValue = "" & pFeatureSource.Value(i)
                            ' Values that concatenate to an empty string are skipped, so existing
                            ' target values are not blanked.
                            If sValue <> "" Then
                                pFeatureTarget.Value(ifld) = sValue
                                CopyFeatureAttributes = CopyFeatureAttributes + 1
                            End If
                        End If
                    End If

                Next
            End If


        End If

        Exit Function
EH:
        If st = 0 Then
            MsgBox("from CopyFeatureAttributes: " & CStr(Err.Number) & "," & Err.Description)
        End If
        CopyFeatureAttributes = -1
    End Function
    ''' <summary>
    ''' Returns Nothing for an empty name, for a map GetMapByName cannot find, or on an exception.
    ''' Otherwise it returns GetMapExtent of the found map.
    ''' </summary>
    Public Function GetMapExtentByName(ByVal pMxDoc As IMxDocument, ByVal MapName As String) As IEnvelope
        '****************************************************************************************************
        'Finds a map in the ArcMap Document
        'Input:  Map Name to be searched
        'Returns: the extent of the map, nothing if the Map is not found
        '****************************************************************************************************
        Dim pMap As IMap, pEnv As IEnvelope

        GetMapExtentByName = Nothing
        Try
            If MapName = "" Then Exit Function

            pMap = GetMapByName(pMxDoc, MapName)
            If pMap IsNot Nothing Then
                GetMapExtentByName = GetMapExtent(pMap)
            End If
        Catch ex As Exception
            GetMapExtentByName = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads the screen display's visible bounds rather than the active view extent.
    ''' </summary>
    Public Function GetMapExtent(ByVal pSourceMap As IMap) As IEnvelope
        'returns the extent of the map. 
        'Input      pSourceMap
        'Return     extent of the display, 
        '           nothing if source map is nothing or an exception occured
        '080229:    issue with huge geometries assign to Map extent causing exception

        On Error Resume Next
        Dim pActiveView As IActiveView
        Dim pDisplayTransformation As IDisplayTransformation
        Dim pDisplay As IDisplay

        pActiveView = pSourceMap

        pDisplay = pActiveView.ScreenDisplay
        pDisplayTransformation = pDisplay.DisplayTransformation
        Return pDisplayTransformation.VisibleBounds
    End Function
    ''' <summary>
    ''' Scans the container's element cursor and returns the first element whose IElementProperties
    ''' name matches. When bFromBeginning is False, the scan continues from wherever the cursor
    ''' currently stands. Case-insensitive matching upper-cases both names.
    ''' </summary>
    Public Function FindElementByName(ByVal pGraphicsContainer As IGraphicsContainer,
                                      ByVal sName As String,
                                      Optional ByVal bFromBeginning As Boolean = True,
                                      Optional ByVal bCaseSensitive As Boolean = False) As IElement
        '**************************************************************************************************
        'Returns the first element with specified Name
        'Input:  GraphicsContainer (Could be obtained from PageLayout by calling GraphicsContainer property)
        '        Name to be searched, if bFromBeginning is true, FromBeginning is assumed False
        'Returns: Element object if found by its Name(works for primitive elements 'all other type of elements may not
        '       nothing if Element is not found or parameters are Nothing or an Exception occured
        '**************************************************************************************************

        Dim pElementProperties As IElementProperties

        FindElementByName = Nothing
        On Error Resume Next
        If pGraphicsContainer IsNot Nothing Then
            If bFromBeginning = True Then pGraphicsContainer.Reset()       'Search from Beginning
            If bCaseSensitive = False Then sName = UCase(sName)         'search not case sensitive
            Dim pElement As IElement
            pElement = pGraphicsContainer.Next
            While Not pElement Is Nothing
                pElementProperties = pElement
                Dim sElemName As String
                sElemName = pElementProperties.Name
                If bCaseSensitive = False Then sElemName = UCase(sElemName) 'Name Not case sensitive
                If sElemName = sName Then
                    FindElementByName = pElement
                    Exit While
                End If
                pElement = pGraphicsContainer.Next
            End While
        End If
    End Function

    ''' <summary>
    ''' Maps a map-space extent into page-layout units by linear scaling. The map frame element's
    ''' page bounds are divided by the map's visible extent. Example: frame XMin 2, width 6, visible
    ''' XMin 1000, width 3000 gives ratio 0.002. A source XMin 1600 and width 300 then map to
    ''' 3.2..3.8.
    ''' </summary>
    Public Function GetPlotExtent(ByVal pMxDoc As IMxDocument, ByVal pTargetMap As IMap,
                                  ByVal pSourceExtent As IEnvelope) As IEnvelope

        'PARAMETER pTargetMap   IS THE DATA FRAME IN WHICH pSourceExtent TO BE PLOTTED
        'PARAMETER pSorceExtent IS THE GEOGRAPHIC EXTENT BY WHICH TARGET EXTENT IS GOING TO BE DEFINED

        Dim pDisplay As IDisplay
        Dim bEH As Short = 0, dHt As Double, dWid As Double
        On Error GoTo EH
        Dim dTgtXMin As Double, dTgtXMax As Double, dTgtYMin As Double, dTgtYMax As Double

        'the full envelope should be used when calculating transformation matrix
        Dim pTgtPageEnv As IEnvelope = GetMapExtent(pTargetMap)
        Dim pPageLayout As IPageLayout
        pPageLayout = pMxDoc.PageLayout

        pDisplay = CType(pTargetMap, IActiveView).ScreenDisplay

        Dim pGC As IGraphicsContainer = CType(pPageLayout, IGraphicsContainer)

        ' The map frame element is found by the data frame's name on the page layout, so it must
        ' carry the same name as the map.
        Dim pMapElement As IElement = FindElementByName(pGC, pTargetMap.Name, True, False)

        Dim dSrcWid As Double, dSrcHt As Double
        Dim dSrcXMax As Double = pSourceExtent.XMax
        Dim dSrcXMin As Double = pSourceExtent.XMin
        Dim dSrcYMax As Double = pSourceExtent.YMax
        Dim dSrcYMin As Double = pSourceExtent.YMin
        dSrcWid = dSrcXMax - dSrcXMin : dSrcHt = dSrcYMax - dSrcYMin

        Dim dTgtPageXMax As Double = pTgtPageEnv.XMax
        Dim dTgtPageXMin As Double = pTgtPageEnv.XMin
        Dim dTgtPageYMax As Double = pTgtPageEnv.YMax
        Dim dTgtPageYMin As Double = pTgtPageEnv.YMin
        Dim dTgtPageWid As Double, dTgtPageHt As Double
        dTgtPageWid = dTgtPageXMax - dTgtPageXMin : dTgtPageHt = dTgtPageYMax - dTgtPageYMin

        Dim pEnv As IEnvelope
        pEnv = New EnvelopeClass
        ' QueryBounds fills pEnv with the frame element's position in page units. Its width and
        ' height are the numerators of the scale ratios.
        pMapElement.QueryBounds(pDisplay, pEnv)


        dWid = pEnv.Width : dHt = pEnv.Height
        dTgtXMin = pEnv.XMin
        dTgtYMin = pEnv.YMin
        'find ratio of target extent and target page extent
        Dim dPageRatioX As Double
        Dim dPageRatioY As Double
        dPageRatioX = dWid / dTgtPageWid
        dPageRatioY = dHt / dTgtPageHt

        ' The offset of the source from the visible extent's lower-left corner is scaled and added
        ' to the frame's lower-left corner.
        dTgtXMin = dTgtXMin + dPageRatioX * (dSrcXMin - dTgtPageXMin)
        dTgtYMin = dTgtYMin + dPageRatioY * (dSrcYMin - dTgtPageYMin)

        Dim dX_OffsetRatio As Double
        Dim dY_OffsetRatio As Double

        dX_OffsetRatio = dSrcWid * dPageRatioX
        dY_OffsetRatio = dSrcHt * dPageRatioY

        dTgtXMax = dTgtXMin + dX_OffsetRatio
        dTgtYMax = dTgtYMin + dY_OffsetRatio
        'PLOT EXTENT ON THE ARCMAP
        Dim pPlotEnv As IEnvelope
        pPlotEnv = New EnvelopeClass
        pPlotEnv.XMin = dTgtXMin : pPlotEnv.XMax = dTgtXMax
        pPlotEnv.YMin = dTgtYMin : pPlotEnv.YMax = dTgtYMax

        Return pPlotEnv
EH:

        ' bEH is never changed, so every error shows the message box and returns Nothing.
        If bEH = 0 Then
            MsgBox("GetPlotExtend: " & CStr(Err.Number) & "," & Err.Description)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the given workspace when it is a feature workspace. When the workspace is Nothing, it
    ''' opens one from sDataPath instead. A blank table name or an unusable workspace returns
    ''' Nothing.
    ''' </summary>
    Public Function OpenTable(ByVal pWorkspace As IWorkspace, ByVal sTableName As String,
                                Optional ByVal sDataPath As String = "") As ITable


        OpenTable = Nothing
        Dim pFWS As IFeatureWorkspace = Nothing
        Try
            If Trim(sTableName) = "" Then Exit Function
            If pWorkspace Is Nothing Then
                If sDataPath <> "" Then
                    pFWS = OpenFeatureWorkspace(sDataPath)
                End If
            ElseIf TypeOf pWorkspace Is IFeatureWorkspace Then
                pFWS = pWorkspace
            End If
            If pFWS Is Nothing Then Exit Function
            OpenTable = pFWS.OpenTable(sTableName)
            Exit Function
        Catch ex As Exception
            OpenTable = Nothing
            Exit Function
        Finally
            ' Only a workspace opened here from sDataPath is released. A caller-supplied workspace
            ' is left to its owner.
            If pWorkspace Is Nothing Then
                If Not pFWS Is Nothing Then
                    Marshal.ReleaseComObject(pFWS)
                    pFWS = Nothing
                End If
            End If
        End Try

    End Function
    ''' <summary>
    ''' Returns the center of the raster cell containing the point, using the raster's lower-left
    ''' origin and mean cell size. Example: origin (100,200), cell 10, point (137,214) gives column
    ''' 3, row 1 and center (135,215). On error the function returns Nothing.
    ''' </summary>
    Public Function SnapToCellCenter(ByVal pPoint As IPoint, ByVal pRaster As IRaster) As IPoint
        On Error GoTo EH
        Dim pGeoFDS As IGeoDataset = CType(pRaster, IGeoDataset)
        Dim pRasterProps As IRasterProps = CType(pRaster, IRasterProps)
        'GET THE MEAN CELLSIZE
        Dim dCellSizeX As Double = pRasterProps.MeanCellSize.X
        Dim dCellSizeY As Double = pRasterProps.MeanCellSize.Y
        'GET ORIGIN OF THE RASTER (LOWER LEFT CORNER)
        Dim pRasterExtent As IEnvelope = pGeoFDS.Extent
        Dim dOriginX As Double = pRasterExtent.XMin
        Dim dOriginY As Double = pRasterExtent.YMin

        'GET COLUMN AND ROW INDEX OF THE POINT
        Dim iColNo As Integer = CInt(Fix((pPoint.X - dOriginX) / dCellSizeX))
        Dim iRowNo As Integer = CInt(Fix((pPoint.Y - dOriginY) / dCellSizeY))

        'Get the centerpoint of the pixel
        Dim dCellCenterX As Double = dOriginX + (iColNo + 0.5) * dCellSizeX
        Dim dCellCenterY As Double = dOriginY + (iRowNo + 0.5) * dCellSizeY

        'snap to the corresponding cell center
        Dim pNewPoint As IPoint = New PointClass
        pNewPoint.X = dCellCenterX
        pNewPoint.Y = dCellCenterY

        Return pNewPoint
EH:


    End Function
    ''' <summary>
    ''' Treats the document as saved only when its full name ends in .MXD or .MXT, compared
    ''' upper-case. A Nothing application counts as unsaved.
    ''' </summary>
    Public Function IsDocumentSaved(ByRef pApp As IApplication, Optional ByVal sMsg As String = "",
                              Optional ByVal sTitle As String = "", _
                              Optional ByVal bSilent As Object = True) As Boolean

        On Error Resume Next
        Dim sDocName As String

        If Not pApp Is Nothing Then
            sDocName = GetMxdFullName(pApp)
            sDocName = UCase(sDocName)
            If (Right(sDocName, 4) = ".MXD" Or Right(sDocName, 4) = ".MXT") = False Then
                IsDocumentSaved = False
            Else
                IsDocumentSaved = True
            End If
        Else
            IsDocumentSaved = False
        End If
        If IsDocumentSaved = False Then
            ' bSilent defaults to True, so the prompt appears only when a caller passes False.
            ' Default message and title are filled in when left empty.
            If bSilent = False Then
                sMsg = IIf(sMsg = "", "Please save the ArcMap document before continuing.", sMsg)
                sTitle = IIf(sTitle = "", "ApFramework", sTitle)
                MsgBox(sMsg, , sTitle)
            End If
        End If


    End Function
    ''' <summary>
    ''' Builds a polygon ring from the envelope corners in the order lower-left, upper-left,
    ''' upper-right, lower-right, closing back at lower-left. Any exception, such as a Nothing
    ''' envelope, returns Nothing.
    ''' </summary>
    Public Function ExtentToPolygon(ByVal pExt As IEnvelope) As IPolygon
        Dim pCenterPoint As IPoint
        Dim pArea As IArea, pClone As IClone
        Dim pPointsCollection As IPointCollection

        Try
            ExtentToPolygon = New PolygonClass
            pPointsCollection = ExtentToPolygon
            pCenterPoint = pExt.LowerLeft
            pPointsCollection.AddPoint(pCenterPoint)
            pClone = pExt.UpperLeft
            ' Cloning the corner points keeps the added vertices independent of the envelope.
            pPointsCollection.AddPoint(pClone.Clone)
            pClone = pExt.UpperRight
            pPointsCollection.AddPoint(pClone.Clone)
            pClone = pExt.LowerRight
            pPointsCollection.AddPoint(pClone.Clone)
            pPointsCollection.AddPoint(pCenterPoint) 'INCLUDE THIS
        Catch ex As Exception
            ExtentToPolygon = Nothing
        End Try
    End Function
End Class
End Namespace
