' Shared helpers for an ArcGIS application: geometry simplification and ring cleanup, layer
' selection color, field deletion, loading configured layers into a map, and reading the XML
' configuration. loadLayers drives the main flow. It reads a layer list from a config node and
' matches each entry against layers already in the map. If any entry is missing, it asks for a HUC
' folder, opens raster, vector, personal-geodatabase and coverage sources from it, adds the
' missing layers, stores the base HUC number back into the config and applies renderers. Most
' helpers catch every exception and return False, Nothing or their input instead of raising.
Imports System.Xml
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports System
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.analyst3d
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Partial Public Class ApConfig
    Inherits ApConfigWork

#Region "Geometry functions"
    ''' <summary>
    ''' The geometry's own spatial reference object is changed in place, so the original false
    ''' origin and units are always written back. That happens after the first simplify, and again
    ''' in the Catch if the values were already read.
    ''' </summary>
    Public Overloads Shared Function SimplifyGeometry(ByVal inGeom As IGeometry, ByVal nFactor As Double) As IGeometry
        Dim pOriX, pOriY As Double
        Dim pTolerance As Double
        Dim pSpatialReference As ISpatialReference = Nothing

        Try

            Dim pTopoOp As ITopologicalOperator2
            Dim newTol As Double
            Dim pArea As IArea


            ' A negative factor means the default of 250. A factor of 0 skips the spatial
            ' reference change, so only the plain simplify passes run.
            If nFactor < 0 Then nFactor = 250  'set default

            If nFactor <> 0 Then
                'set reasonable smaller tol
                pSpatialReference = inGeom.SpatialReference
                pSpatialReference.GetFalseOriginAndUnits(pOriX, pOriY, pTolerance)
                ' The third value from GetFalseOriginAndUnits is divided by the factor and set
                ' temporarily. For example, 1000 with the default 250 becomes 4.
                newTol = pTolerance / nFactor

                'set new tolerance
                pSpatialReference.SetFalseOriginAndUnits(pOriX, pOriY, newTol)
            End If

            pTopoOp = inGeom
            pArea = pTopoOp
            ' Clearing IsKnownSimple makes Simplify run even when the geometry is flagged as
            ' already simple.
            pTopoOp.IsKnownSimple = False  '  force fresh simplify
            pTopoOp.Simplify()             'simplify it

            'restore org tolerances
            If nFactor <> 0 Then
                pSpatialReference.SetFalseOriginAndUnits(pOriX, pOriY, pTolerance)
            End If

            'do it all over again
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()
            pTopoOp.IsKnownSimple = False
            pTopoOp.Simplify()

            SimplifyGeometry = pTopoOp

        Catch ex As Exception
            If pSpatialReference IsNot Nothing AndAlso pTolerance <> 0 Then pSpatialReference.SetFalseOriginAndUnits(pOriX, pOriY, pTolerance)
            SimplifyGeometry = Nothing
        Finally
        End Try

    End Function
#End Region


#Region "clean polygon"
    ''' <summary>
    ''' Keeps only the ring or rings of the polygon whose length, rounded to a whole number, equals
    ''' the longest ring's. Ring choice is by perimeter, not area, and the polygon is changed in
    ''' place. If the input is not a polygon, or any call fails, the input geometry is returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function polygonCleanUp(ByVal pGeom As IGeometry) As IGeometry
        Dim pPolygon As IPolygon
        Try
            Dim pGeomCollection As IGeometryCollection
            pPolygon = pGeom
            pGeomCollection = pPolygon

            Dim i As Integer

            ' A single-ring polygon is returned untouched.
            If pGeomCollection.GeometryCount > 1 Then
                Dim largestZone As Long
                Dim compareZone As Long
                Dim pRing, pLargeRing As IRing

                For i = 0 To pGeomCollection.GeometryCount - 1

                    pRing = pGeomCollection.Geometry(i)
                    If i = 0 Then
                        pLargeRing = pRing
                        ' Assigning the Double length to a Long rounds it. Rings of 120.4 and 35.0
                        ' give largestZone 120.
                        largestZone = pRing.Length
                    Else
                        If pRing.Length > largestZone Then
                            pLargeRing = pRing
                            largestZone = pRing.Length
                        End If
                    End If

                Next i

                ' Looping backwards keeps the indices of rings not yet visited valid after
                ' RemoveGeometries. With the 120.4 and 35.0 rings, the second rounds to 35, which
                ' differs from 120, so it is removed. Rings that round to the same maximum are all
                ' kept.
                For i = pGeomCollection.GeometryCount - 1 To 0 Step -1

                    pRing = pGeomCollection.Geometry(i)
                    compareZone = CType(pRing.Length, Long)
                    If compareZone <> largestZone Then
                        pGeomCollection.RemoveGeometries(i, 1)
                    End If

                Next i

            End If

        Catch ex As Exception
            pPolygon = pGeom
        Finally
        End Try

        Return pPolygon
    End Function
#End Region

#Region "set layer selection color"
    ''' <summary>
    ''' Without a color argument, a new RgbColor is created with only red and green set to 255. A
    ''' layer that is not an IFeatureSelection, or any other failure, is silently ignored.
    ''' </summary>
    Public Sub setSelectionColor(ByVal pFeatureLayer As IFeatureLayer, Optional ByVal pColor As IRgbColor = Nothing)
        Try

            If pColor Is Nothing Then
                pColor = New RgbColor
                pColor.Red = 255
                pColor.Green = 255
            End If
            Dim sel As IFeatureSelection = pFeatureLayer
            sel.SelectionColor = pColor
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "delete fields"
    ''' <summary>
    ''' When pField is passed, sFieldName is not used for the lookup. True is returned only after
    ''' DeleteField completes; a missing field or an error returns False.
    ''' </summary>
    Public Shared Function deleteField(ByVal pFC As IFeatureClass, ByVal sFieldName As String, _
                                Optional ByVal pField As IField = Nothing) As Boolean
        Try
            ' Check to see if the field exists.

            Dim pFields As IFields = pFC.Fields
            Dim pFieldsEdit As IFieldsEdit = pFields 'QI

            If pField Is Nothing Then
                Dim fieldIndex As Integer = pFields.FindField(sFieldName)
                If fieldIndex >= 0 Then
                    pField = pFields.Field(fieldIndex)
                End If
            End If

            If Not pField Is Nothing Then
                'Delete the field.
                pFC.DeleteField(pField)
                Return True
            End If
            Return False
        Catch ex As Exception
            ' Errors are logged only when bit 1 of ProgDebugLevel is set. A StackFrame created
            ' here reports this method's name for the log line.
            If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                Dim m As System.Reflection.MethodBase
                Dim st As StackFrame = New StackFrame
                m = st.GetMethod
                write2Log(m.Name & ",-" & ex.Message, False)
                st = Nothing
                m = Nothing
            End If
            Return False
        End Try

    End Function
#End Region

#Region "load layers"
    ''' <summary>
    ''' Returns False when the folder dialog or the HUC prompt is cancelled, or on any exception.
    ''' Otherwise it returns True, including when every configured layer was already present. sMsg
    ''' is set only on the loading path.
    ''' </summary>
    Public Shared Function loadLayers(ByVal pMap As IMap, ByVal pNode As XmlNode, ByVal sConfigNodeNameIn As String, _
                               ByVal apFunctionName As String, _
                               ByVal sLocationNodeName As String, ByRef sMsg As String, Optional ByVal bRefreshMap As Boolean = True) As Boolean
        Dim pDatasetFileInfor As ApLayers = Nothing
        loadLayers = False
        Dim iLyrCount As Integer = 0
        ' An empty config node name is replaced by the value from ConfigNodeName("").
        If sConfigNodeNameIn = "" Then sConfigNodeNameIn = ConfigNodeName("")

        Try
            copyLayerFiles("", "", "", False)
            Dim vLayers As ApLayer
            Dim pWS As IWorkspace

            Dim pLayer As ILayer
            Dim strName As String
            Dim b As Boolean = False
            Dim pOutNode As XmlNode

            Dim strPath As String = ""

            Dim bStat As Boolean = True

            Dim fileCount As Long = 2
            ' Without a config node there is no layer list, so bStat stays True and nothing is loaded.
            If Not pNode Is Nothing Then
                ' The configured layers come back keyed by their TagName attribute.
                pDatasetFileInfor = apProgMgr.GetApLayers(pNode, "TagName")
                bStat = True
                'Load data based on config file settings.
                For Each vLayers In pDatasetFileInfor.Values
                    ' The first match is by dataset name. A single unmatched entry is enough to
                    ' switch to the folder-loading path below.
                    pLayer = apProgMgr.pUtils.GetpLayerByDatasetName(pMap, vLayers.Name, "")
                    If Not pLayer Is Nothing Then
                        vLayers.pLayer = pLayer
                    Else
                        bStat = False
                    End If
                Next
            End If

            If Not bStat Then
                Dim fileName As String
                fileName = apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp)
                ' lastPath keeps the last chosen folder between calls; on the first call it is
                ' seeded with the map document's path.
                If lastPath = "" Then lastPath = fileName

                Dim fileBrowser As New FolderBrowserDialog
                fileBrowser.Description = "Select the 8-digit HUC directory"
                fileBrowser.SelectedPath = lastPath
                fileBrowser.ShowNewFolderButton = False

                Dim result As Integer = fileBrowser.ShowDialog()
                If result = Windows.Forms.DialogResult.Cancel Then
                    fileBrowser = Nothing
                    Exit Function
                End If

                strPath = fileBrowser.SelectedPath
                lastPath = strPath
                Dim rasterwks As IRasterWorkspace = apProgMgr.pUtils.OpenRasterWorkspace(strPath)
                Dim vectorwks As IWorkspace = apProgMgr.pUtils.OpenVectorWorkSpace(strPath, pApp.hWnd)

                ' Strips a trailing backslash, then takes the text after the last backslash as the
                ' folder name. For example, "...\work\01020304\" gives "01020304".
                strName = IIf(Right(strPath, 1) = "\", Left(strPath, Len(strPath) - 1), strPath)
                i = InStrRev(strName, "\")
                strName = Microsoft.VisualBasic.Right(strName, Len(strName) - i)

                Dim sBaseNumber As String

                sBaseNumber = strName
                ' A non-numeric folder name triggers a prompt that repeats until a numeric value
                ' is entered. An empty entry or Cancel leaves the function with False.
                If Not IsNumeric(sBaseNumber) Then
                    Do
                        sBaseNumber = InputBox("Please enter a base HUC number:", "Draft Lines Definition", sBaseNumber)
                        If sBaseNumber = "" Then Exit Function
                        If Not IsNumeric(sBaseNumber) Then
                            ShowMsg("Invalid base HUC number is entered.", MsgBoxStyle.OkOnly, "", False, -1)
                        Else
                            Exit Do 'something ok entered
                        End If
                    Loop
                End If

                Dim pMC As MouseCursor
                pMC = New MouseCursor
                pMC.SetCursor(2)

                ' The personal geodatabase is expected inside the chosen folder, named after it,
                ' e.g. 01020304\01020304.mdb.
                Dim mdbwks As IWorkspace = apProgMgr.pUtils.OpenAccessWorkSpace(System.IO.Path.Combine(strPath, strName & ".mdb"), pApp.hWnd)
                pWS = openAIWorkspace(strPath)

                ' Every entry's layer reference is overwritten with the result of an alias-name
                ' lookup. Only entries whose alias is already in the map are skipped by the loops
                ' below.
                For Each vLayers In pDatasetFileInfor.Values
                    vLayers.pLayer = apProgMgr.pUtils.GetpLayerByName(pMap, vLayers.AliasName, False)
                Next

                ' Rasters are tried first for every unresolved entry, whatever its LayerType. A
                ' found raster is added under its dataset name.
                For Each vLayers In pDatasetFileInfor.Values
                    If vLayers.pLayer Is Nothing Then
                        Dim rd As IRasterDataset
                        rd = apProgMgr.pUtils.OpenRasterDataset(vLayers.Name, "", rasterwks)
                        If Not rd Is Nothing Then
                            Dim rasterLayer As IRasterLayer
                            rasterLayer = New RasterLayer
                            rasterLayer.CreateFromDataset(rd)
                            rasterLayer.Name = vLayers.Name
                            vLayers.pLayer = rasterLayer
                            pMap.AddLayer(rasterLayer)
                            iLyrCount = iLyrCount + 1
                        End If
                    End If
                Next

                ' Feature entries still unresolved are searched in order: the folder's vector
                ' workspace, then the .mdb, then a coverage opened with the entry's shape type
                ' name. Entries of other types that were not found as rasters stay unloaded.
                For Each vLayers In pDatasetFileInfor.Values
                    If vLayers.pLayer Is Nothing Then
                        apProgMgr.SetMsg("Loading " & vLayers.Name)

                        If vLayers.LayerType = ApLayer.ApLayerType.Features Then
                            Dim pFeatClass As IFeatureClass
                            pFeatClass = apProgMgr.pUtils.OpenFeatureClass(vectorwks, vLayers.Name)
                            If pFeatClass Is Nothing Then
                                pFeatClass = apProgMgr.pUtils.OpenFeatureClass(mdbwks, vLayers.Name)
                                If pFeatClass Is Nothing Then
                                    ' Try to lookuo shape type from the existing datalayer.
                                    Dim sShapeType As String = getTypeName(vLayers.ShapeType)
                                    pFeatClass = openAICoverage(vLayers.Name, strPath, sShapeType, vLayers.Desc, pWS)
                                End If
                            End If

                            If Not pFeatClass Is Nothing Then
                                Dim pFeatureLayer As IFeatureLayer
                                pFeatureLayer = New FeatureLayer
                                pFeatureLayer.FeatureClass = pFeatClass
                                pMap.AddLayer(pFeatureLayer)
                                vLayers.pLayer = pFeatureLayer
                                strName = vLayers.AliasName
                                ' The layer is named by its alias, falling back to TagName when
                                ' the alias is empty.
                                strName = IIf(strName = "", vLayers.TagName, strName)
                                pFeatureLayer.Name = strName
                                iLyrCount = iLyrCount + 1
                            End If
                        End If
                    Else
                        apProgMgr.SetMsg("Layer " & vLayers.Name & " already exists.")
                    End If
                Next

                ' The base HUC number is saved as a function parameter. If SetFunctionParam
                ' reports failure, a new element holding the number is inserted under the
                ' function's node.
                b = apProgMgr.SetFunctionParam(sConfigNodeNameIn, apFunctionName, sLocationNodeName, sBaseNumber, "")
                If Not b Then
                    '' add the location info to db
                    pNode = apProgMgr.GetFunctionNode(sConfigNodeNameIn, apFunctionName, "")
                    pOutNode = apProgMgr.XMLMgr.CreateNode(sLocationNodeName, Nothing, XmlNodeType.Element, Nothing)
                    pOutNode.InnerText = sBaseNumber   ' set value to the base HUC number.
                    apProgMgr.XMLMgr.InsertNodeUnder(pNode, pOutNode, True, Nothing, Nothing, True)
                    apProgMgr.SetMsg("Save the data location ...")
                End If

                ' Renderers are applied from "lyrfiles" folders under both the map document path
                ' and the application path.
                setApLayerRenders(pDatasetFileInfor, apProgMgr.pUtils.GetMxdPath(apProgMgr.pApp) & "lyrfiles\", AppPath() & "lyrfiles\")
                If bRefreshMap Then refreshMap(True, True)

                ' For example, three added layers from a chosen folder give "3 layer(s) loaded
                ' from " followed by that folder path.
                sMsg = CStr(iLyrCount) & " layer(s) loaded" & IIf(strPath = "", ".", " from " & strPath)

            End If
            loadLayers = True
        Catch ex As Exception
            write2Log("loadLayers,-1215 " & ex.Message, False)
            loadLayers = False
        Finally
        End Try

    End Function
#End Region

#Region "get app name"
    ''' <summary>
    ''' Returns the names of the child nodes under the config node whose name comes from the
    ''' PROJECTNAMES resource string. The list is empty when there is no program manager or no such
    ''' node; errors are swallowed and leave whatever was already added.
    ''' </summary>
    Public Shared Function GetApplicationNames() As ArrayList

        Dim pNodeList As XmlNodeList = Nothing
        Dim pNode As XmlNode
        Dim sAppNode As String
        GetApplicationNames = New ArrayList
        Try
            If Not (apProgMgr Is Nothing) Then
                Dim pAppNode As XmlNode
                sAppNode = (apProgMgr.GetResString(ApConfigWork.ApKeyConstants.PROJECTNAMES))
                pAppNode = apProgMgr.XMLMgr.GetNodeByName(sAppNode, Nothing)
                If Not pAppNode Is Nothing Then
                    pNodeList = pAppNode.ChildNodes
                    If Not pNodeList Is Nothing Then
                        For Each pNode In pNodeList
                            GetApplicationNames.Add(pNode.Name)
                        Next
                    End If
                End If

            End If
        Catch ex As Exception
        Finally
        End Try
    End Function
#End Region

#Region "set node attribute"
    ''' <summary>
    ''' Works only when the node is an XmlElement. Any other node type, or Nothing, makes the cast
    ''' fail, and the exception is swallowed, so nothing is set.
    ''' </summary>
    Public Shared Sub setAttribute(ByVal pNode As XmlNode, ByVal sName As String, ByVal sValue As String)
        Try
            Dim pElement As XmlElement
            pElement = pNode
            pElement.SetAttribute(sName, sValue)
        Catch ex As Exception
        Finally
        End Try
    End Sub
#End Region

End Class
