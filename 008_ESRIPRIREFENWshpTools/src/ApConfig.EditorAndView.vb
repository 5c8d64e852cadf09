Imports ESRI.PRIREFEN.ApFramework
Imports System.Reflection
''' <summary>
''' ArcMap related utilities
''' </summary>
Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Start ArcEditor if it isn't in an edit status. 
    ''' </summary>
    ''' <param name="pWorkspace">IN target workspace</param>
    ''' <param name="pFC">IN  Optioinal target feature class</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function startEditor(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, Optional ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing) As Boolean
        'in case of a feature class in a versioned sde is not registered as versioned.
        'In current project, no EnterpriseGDB is maintained with version
        Dim bSuccess As Boolean = True
        Try
            'Make sure workspace is file gdb
            If pWorkspace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace _
                Or pWorkspace.Type = ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace Then
                'file based GDB
                If CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then
                    CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).StartEditing(pWorkspace)
                    ' This operation is closed by StopOperation in stopEditor.
                    CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).StartOperation()
                End If

            Else
                If CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then
                    Dim pFDs As ESRI.ArcGIS.Geodatabase.IFeatureDataset
                    ' The feature dataset is registered when the class belongs to one; otherwise
                    ' the class itself is registered.
                    If pFC Is Nothing = False Then
                        pFDs = pFC.FeatureDataset
                        If pFDs Is Nothing Then
                            ApConfigWork.apProgMgr.pUtils.Try2RegisterAsVersioned(pFC, True)
                        Else
                            ApConfigWork.apProgMgr.pUtils.Try2RegisterAsVersioned(pFDs, True)
                        End If
                    End If
                    CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).StartEditing(pWorkspace)
                    CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).StartOperation()
                End If
            End If
        Catch ex As Exception
            ' The error is logged and the caller gets False; the editor state is left as it was.
            Write2Log("startEditor: " & ex.ToString, True, -1L, True, "", Nothing)
            bSuccess = False
        End Try
        Return bSuccess
    End Function


    ''' <summary>
    ''' Stop ArcEditor if it is in an edit status. 
    ''' </summary>
    ''' <param name="pWorkspace">IN target workspace</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function stopEditor(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal bSave As Boolean, ByVal sMsg As String) As Boolean
        'in case of a feature class in a versioned sde is not registered as versioned.
        'In current project, no EnterpriseGDB is maintained with version
        Dim bSuccess As Boolean = True
        Try
            ' Workspaces of every type that startEditor starts are stopped here, including
            ' file-system and local database workspaces.
            If pWorkspace.Type <> ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Or CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then 
                If CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    ' The operation is stopped before the session so the edits fall inside it when
                    ' saving.
                    CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).StopOperation(sMsg)
                    CType(ApConfigWork.Editor, ESRI.ArcGIS.Editor.IEditor).StopEditing(bSave)
                End If
            End If
        Catch ex As Exception
            ' Errors are not logged here; the caller only sees False.
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Zoom to the selected bounding box
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub zoom2Selected()
        Dim pDoc As ESRI.ArcGIS.Framework.IDocument = ApConfigWork.apProgMgr.pApp.Document
        'get the zoom button to selected features
        Dim gUID As New System.Guid("78FF7FA1-FB2F-11D1-94A2-080009EEBECB")
        ' The UID object is created from its CLSID through COM activation.
        Dim pID As ESRI.ArcGIS.esriSystem.UID = Activator.CreateInstance(System.Type.GetTypeFromCLSID(gUID))
        Dim cbCmd As ESRI.ArcGIS.Framework.ICommandItem
        pID.Value = "{AB073B49-DE5E-11D1-AA80-00C04FA37860}"
        'zoom to selected features
        cbCmd = pDoc.CommandBars.Find(pID, False, False)
        cbCmd.Execute()
    End Sub

    ''' <summary>
    ''' Get the factor converting the dataset's map unit to the output unit
    ''' </summary>
    ''' <param name="pDataset">IN dataset</param>
    ''' <param name="eOutUnit">IN output unit</param>
    ''' <param name="dMapUnit2OutUnit">OUT conversion factor from map unit to output unit</param>
    ''' <param name="zFactor">OUT z-factor</param>
    ''' <param name="sMsg">OUT message on the xy unit</param>
    ''' <param name="sZUnitMsg">OUT message on the z unit</param>
    ''' <returns>success or fail</returns>
    ''' <remarks></remarks>
    Public Shared Function getDatasetLinearUnitConv(ByRef pDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, _
                                                    ByRef eOutUnit As ApConfigBasic.OtherUnit, _
                                                    ByRef dMapUnit2OutUnit As Double, _
                                                    Optional ByRef zFactor As Double = 1, _
                                                    Optional ByRef sMsg As String = "", _
                                                    Optional ByRef sZUnitMsg As String = "") As Boolean
        Dim bSuccess As Boolean
        Dim pColl As dCollection
        Dim iCount As Integer
        Dim pAngUnit As ESRI.ArcGIS.Geometry.IAngularUnit
        Dim pGCS As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem
        Dim pLinUnit As ESRI.ArcGIS.Geometry.ILinearUnit
        Dim pPCS As ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem
        Dim pSpRef As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing
        Try
            iCount = 0
            zFactor = 1
            dMapUnit2OutUnit = 1
            bSuccess = True
            sMsg = ""
            sZUnitMsg = ""
            ' -1 marks "XY unit not found". The tests below rely on it, and it replaces the 1 set
            ' a few lines up.
            dMapUnit2OutUnit = -1
            If pDataset Is Nothing = False Then
                pSpRef = pDataset.SpatialReference
                dMapUnit2OutUnit = -1
                If pSpRef Is Nothing = False Then
                    Select Case True
                        ' Select Case True takes the first case that matches, so the projected
                        ' interfaces are checked before the geographic ones.
                        Case TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem _
                            Or TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem2 _
                            Or TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem3
                            pPCS = pSpRef
                            pLinUnit = pPCS.CoordinateUnit
                            If pLinUnit Is Nothing = False Then dMapUnit2OutUnit = pLinUnit.MetersPerUnit
                        Case TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem _
                            Or TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem2
                            pGCS = pSpRef
                            pAngUnit = pGCS.CoordinateUnit
                            ' For a geographic system the factor is the angular unit's
                            ' ConversionFactor, not meters per unit.
                            If pAngUnit Is Nothing = False Then dMapUnit2OutUnit = pAngUnit.ConversionFactor
                        Case TypeOf pSpRef Is ESRI.ArcGIS.Geometry.IUnknownCoordinateSystem
                            dMapUnit2OutUnit = -1
                    End Select
                    pLinUnit = pSpRef.ZCoordinateUnit
                    If pLinUnit Is Nothing Then
                        zFactor = 1
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        ' Abs covers the -1 marker for an unset XY unit, which then divides by 1.
                        ' At this point dMapUnit2OutUnit is still meters per map unit. Z in feet
                        ' (0.3048) over XY in meters (1) gives a zFactor of 0.3048, rounded to 4
                        ' decimals.
                        zFactor = Math.Round(pLinUnit.ConversionFactor / Math.Abs(dMapUnit2OutUnit), 4)
                    End If
                End If
            End If
                ' An unset unit returns False with a factor of 1 and skips the output-unit
                ' scaling. Finally still runs on Exit Function.
                If dMapUnit2OutUnit = -1 Then
                    If sMsg = "" Then
                        sMsg = "XY coordinate unit is not set "
                    Else
                        sMsg = sMsg & vbCrLf & "XY coordinate unit is not set "
                    End If
                    dMapUnit2OutUnit = 1
                    bSuccess = False
                    Exit Function
                End If
            ' The chain is map unit to meters to output unit. A PCS in feet (0.3048 m per unit)
            ' with an output unit worth 0.001 per meter gives 0.0003048.
            dMapUnit2OutUnit = dMapUnit2OutUnit * ApConfigBasic.Meter2OtherUnit(eOutUnit)
            getDatasetLinearUnitConv = bSuccess
        Catch ex As Exception
            bSuccess = False
            getDatasetLinearUnitConv = bSuccess
        Finally
            pColl = Nothing
            If pSpRef Is Nothing = False Then
                ' This runs on every exit path, including the early Exit Function, so pSpRef must
                ' not be used after this block.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpRef)
                pSpRef = Nothing
            End If
            pPCS = Nothing
            pGCS = Nothing
            pLinUnit = Nothing
            pAngUnit = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clear the selection in the focus map
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub clearSelection()
        If ApConfigWork.pApp Is Nothing = False Then
            Dim pFocusMap As ESRI.ArcGIS.Carto.IMap
            Dim pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument = ApConfigWork.pApp.Document
            pFocusMap = pMxDoc.FocusMap
            pFocusMap.ClearSelection()
        End If
    End Sub

    ''' <summary>
    ''' Re-draw the layers in ArcGIS activview and the TOC window
    ''' </summary>
    ''' <param name="bMapRefresh">In. If to refresh active view (default=true)</param>
    ''' <param name="bTOCRefresh">In. If to refresh the content of the TOC</param>
    ''' <remarks></remarks>
    Public Shared Sub refreshMap(Optional ByVal bMapRefresh As Boolean = True, Optional ByVal bTOCRefresh As Boolean = True)
        If bMapRefresh = True Then
            Dim pAcv As ESRI.ArcGIS.Carto.IActiveView = pMap
            pAcv.Refresh()
        End If
        If bTOCRefresh = True Then pDoc.UpdateContents()
    End Sub

    ''' <summary>
    ''' Sets the extent of the active view to the bounding box of the specified layer in the document. 
    ''' </summary>
    ''' <param name="flTarget">IN pLayer to zoom </param>
    ''' <remarks></remarks>
    Public Sub zoom2Layer(ByVal flTarget As ESRI.ArcGIS.Carto.ILayer)
        Try
            If flTarget Is Nothing = False Then
                Dim pGeoDs As ESRI.ArcGIS.Geodatabase.IGeoDataset
                Dim pLayerExt As ESRI.ArcGIS.Geometry.IEnvelope
                Dim pAcv As ESRI.ArcGIS.Carto.IActiveView
                ' A layer that does not implement IGeoDataset throws here; the error is logged and
                ' the extent is left unchanged.
                pGeoDs = flTarget
                pLayerExt = pGeoDs.Extent
                pAcv = pMap
                ' Setting the extent does not redraw by itself; refreshMap can be called
                ' afterwards.
                pAcv.Extent = pLayerExt
            End If
        Catch ex As Exception
            Write2Log(Me.GetType.ToString & ": " & ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' set full extent zoom
    ''' </summary>
    ''' <remarks>current written in C++ using pApplication.Commandbars.Find(pID)
    ''' use specific command id instead of name: {0830FB35-7EE6-11D0-87EC-080009EC732A}
    ''' Full Extent Zoom</remarks>
    Public Sub zoom2FullExtent()
        Dim gUID As New System.Guid("78FF7FA1-FB2F-11D1-94A2-080009EEBECB")
        Dim pID As ESRI.ArcGIS.esriSystem.UID = Activator.CreateInstance(System.Type.GetTypeFromCLSID(gUID))
        Try
            Dim pDoc As ESRI.ArcGIS.Framework.IDocument = ApConfigWork.apProgMgr.pApp.Document
            Dim cbCmd As ESRI.ArcGIS.Framework.ICommandItem

            'full extent zoom
            pID.Value = "{0830FB35-7EE6-11D0-87EC-080009EC732A}"
            ' The same lookup by GUID as zoom2Selected; errors are logged instead of raised.
            cbCmd = pDoc.CommandBars.Find(pID, False, False)
            cbCmd.Execute()
        Catch ex As Exception
            Write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1L, True, "", Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Initializes the ApConfig (pMap and plogfile), try pAppIn first
    ''' </summary>
    ''' <param name="pApp">IN. pApp for the currented document</param>
    ''' <remarks></remarks>
    Public Overloads Shared Sub init(ByVal pApp As ESRI.ArcGIS.Framework.IApplication)
        ' Nothing is ignored so a previously set application is kept.
        If pApp Is Nothing = False Then
            ApConfigWork.pApp = pApp
        End If
    End Sub

    ''' <summary>
    ''' Initializes the tool config (pMap and logfile), try pAppIn first
    ''' </summary>
    ''' <param name="pAppIn">IN</param>
    ''' <param name="configFileName">IN</param>
    ''' <param name="bCreateLog"></param>
    ''' <param name="LogFileHd"></param>
    ''' <remarks></remarks>
    Public Overloads Shared Sub init(ByVal pAppIn As ESRI.ArcGIS.Framework.IApplication, ByVal _
        configFileName As String, _
        Optional ByVal bCreateLog As Boolean = True, _
        Optional ByVal LogFileHd As String = "Ap", _
        Optional ByVal LogFilePath As String = "")
        Dim bLoaded As Boolean

        ' pAppIn is used only when no application has been set yet.
        If pApp Is Nothing Then pApp = pAppIn
        ' When the configuration is already loaded, neither the progress manager nor the config
        ' and log are set up again.
        bLoaded = XMLLoaded(configFileName)
        If Not bLoaded Then
            '---------------------------------------------------------------------------
            'Instantiate the progress manager
            'we do this because we will use a progress bar in a seperate thread, each
            'tool does not need to instantiate its own instance.
            '---------------------------------------------------------------------------
            If pApProgMgr Is Nothing Then
                Dim uid As ESRI.ArcGIS.esriSystem.IUID
                Dim gUID As New System.Guid("78FF7FA1-FB2F-11D1-94A2-080009EEBECB")
                uid = Activator.CreateInstance(System.Type.GetTypeFromCLSID(gUID))
                uid.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
                ' The extension is looked up once and shared by all tools.
                pApProgMgr = pApp.FindExtensionByCLSID(uid)
            End If

            bLoaded = initConfig(configFileName, bCreateLog, LogFileHd, 0, LogFilePath)
        End If
    End Sub


    ''' <summary>
    ''' Simplify the geometry with the default factor of 250.
    ''' </summary>
    ''' <param name="inGeom">Geometry to simplify.</param>
    ''' <returns>Simplified geometry.  Function returns Nothing on error.</returns>
    ''' <remarks></remarks>
    Public Shared Function SimplifyGeometry(ByVal inGeom As ESRI.ArcGIS.Geometry.IGeometry) As ESRI.ArcGIS.Geometry.IGeometry
        ' This overload always uses the factor 250.
        Dim outGeom As ESRI.ArcGIS.Geometry.IGeometry = SimplifyGeometry(inGeom, 250)
        Return (outGeom)
    End Function

    ''' <summary>
    ''' Simplify the geometry, first with the xy resolution of its spatial reference
    ''' divided by nFactor, then with the original resolution.
    ''' </summary>
    ''' <param name="inGeom">Geometry to simplify.</param>
    ''' <param name="nFactor">Factor dividing the xy resolution for the first simplification.  
    ''' Input &lt;0 to use 250.  
    ''' Input =0 to keep the xy resolution.</param>
    ''' <returns>Simplified geometry.  Function returns Nothing on error.</returns>
    ''' <remarks>The seltool uses this function to simplify a geometry before
    ''' exporting it as WKT selection.  Any geometry object can be simplified.
    ''' Current application is to export to selection for coarse grid.</remarks>
    Public Shared Function SimplifyGeometry(ByVal inGeom As ESRI.ArcGIS.Geometry.IGeometry, ByVal nFactor As Double) As ESRI.ArcGIS.Geometry.IGeometry
        Try
            Dim dOriginX As Double
            Dim dOriginY As Double
            Dim dXYUnits As Double
            Dim dNewXYUnits As Double
            Dim envin As ESRI.ArcGIS.Geometry.IEnvelope2
            Dim pisArea As ESRI.ArcGIS.Geometry.IArea
            Dim spref As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing

            ' A negative nFactor means the default 250. Zero skips the resolution change and only
            ' the simplify passes run.
            If nFactor < 0 Then nFactor = 250
            If nFactor <> 0 Then
                'replace the xy resolution with the input nFactor
                spref = inGeom.SpatialReference
                ' The resolution is changed on the spatial reference object the geometry itself
                ' returns, so it has to be restored before the method ends. With a resolution of
                ' 0.0001 and nFactor 250, the first pass runs at 0.0000004.
                spref.GetFalseOriginAndUnits(dOriginX, dOriginY, dXYUnits)
                dNewXYUnits = dXYUnits / nFactor
                spref.SetFalseOriginAndUnits(dOriginX, dOriginY, dNewXYUnits)
            End If

            Dim tops As ESRI.ArcGIS.Geometry.ITopologicalOperator2 = inGeom
            pisArea = tops
            ' The flag is cleared before each pass so Simplify does not skip a geometry already
            ' marked as simple.
            tops.IsKnownSimple_2 = False
            tops.Simplify()
            If nFactor <> 0 Then
                'restore the xy resolution retrieved from spatial reference
                spref.SetFalseOriginAndUnits(dOriginX, dOriginY, dXYUnits)
            End If
            tops.IsKnownSimple_2 = False
            tops.Simplify()
            tops.IsKnownSimple_2 = False
            tops.Simplify()

            ' The input geometry is simplified in place and returned; the caller's object is
            ' changed.
            SimplifyGeometry = tops
        Catch ex As Exception
            Return (Nothing)
        End Try

    End Function

    ''' <summary>
    ''' Remove the inner donuts in a polygon if any
    ''' </summary>
    ''' <param name="pGeom">IN</param>
    ''' <returns>out</returns>
    ''' <remarks></remarks>
    Public Shared Function polygonCleanUp(ByVal pGeom As ESRI.ArcGIS.Geometry.IGeometry) As ESRI.ArcGIS.Geometry.IGeometry
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon
        Try
            Dim pRing As ESRI.ArcGIS.Geometry.IRing
            Dim pGeomCollection As ESRI.ArcGIS.Geometry.IGeometryCollection
            Dim i As Integer
            Dim vLength As Long
            Dim vCurLength As Long
            Dim vMaxRing As ESRI.ArcGIS.Geometry.IRing
            ' The polygon is edited in place, so the geometry passed in is changed and also
            ' returned.
            pPolygon = pGeom
            pGeomCollection = pPolygon
            ' Only polygons with more than one ring are touched. Every ring whose rounded length
            ' differs from the longest is removed, extra outer rings as well as holes.
            If pGeomCollection.GeometryCount > 1 Then
                '
                'Find the longest ring    
                '   
                For i = 0 To pGeomCollection.GeometryCount - 1
                    pRing = pGeomCollection.Geometry(i)
                    If i = 0 Then
                        vMaxRing = pRing
                        ' Lengths are stored rounded to whole units by CLng. The comparison below
                        ' is therefore by rounded length, so rings of 1000.4 and 999.6 both count
                        ' as 1000.
                        vLength = CLng(pRing.Length)
                    Else
                        If pRing.Length > vLength Then
                            vMaxRing = pRing
                            vLength = CLng(pRing.Length)
                        End If
                    End If
                Next
                '                
                'Removes the holes from the polygon            
                '
                For i = pGeomCollection.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomCollection.Geometry(i)
                    vCurLength = CLng(pRing.Length)
                    If vCurLength <> vLength Then
                        pGeomCollection.RemoveGeometries(i, 1)

                    End If
                Next
            End If
        Catch ex As Exception
            pPolygon = pGeom
        End Try
        Return pPolygon
    End Function

    ''' <summary>
    ''' Set the selected feature's layer selection color, yellow by default
    ''' </summary>
    ''' <param name="pFeatureLayer">In.</param>
    ''' <remarks></remarks>
    Public Sub setSelectionColor(ByVal pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer, Optional ByVal pColor As ESRI.ArcGIS.Display.IRgbColor = Nothing)
        Try
            Dim pFeatureSelect As ESRI.ArcGIS.Carto.IFeatureSelection
            'Set the default color of selected geometry in Yellow
            If pColor Is Nothing Then
                Dim gUID As New Guid("{7EE9C496-D123-11D0-8383-080009B996CC}")
                pColor = Activator.CreateInstance(Type.GetTypeFromCLSID(gUID))
                ' Red and green at 255 make the default yellow.
                pColor.Red = 255
                pColor.Green = 255
            End If
            pFeatureSelect = pFeatureLayer
            ' Any failure here is ignored and the layer keeps its previous selection colour.
            pFeatureSelect.SelectionColor = pColor
        Catch ex As Exception
            'failure is not critical, keeps going
        End Try
    End Sub

    ''' <summary>
    ''' delete the field by its pField or by fieldname
    ''' </summary>
    ''' <param name="pFC">IN</param>
    ''' <param name="sFieldName">IN</param>
    ''' <param name="pField">iN</param>
    ''' <returns>success or fail</returns>
    ''' <remarks></remarks>
    Public Shared Function deleteField(ByVal pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                       ByVal sFieldName As String, _
                                       Optional ByVal pField As ESRI.ArcGIS.Geodatabase.IField = Nothing) As Boolean
        Try
            Dim pFields As ESRI.ArcGIS.Geodatabase.IFields
            Dim pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            Dim iFind As Integer
            pFields = pFC.Fields
            pFieldsEdit = pFields
            ' A given pField takes precedence; sFieldName is only used when pField is Nothing.
            If pField Is Nothing Then
                iFind = pFields.FindField(sFieldName)
                ' FindField returns -1 for a missing name, which leads to a False result without
                ' an error.
                If iFind >= 0 Then
                    pField = pFields.Field(iFind)
                End If
            End If
            If pField Is Nothing = False Then
                pFC.DeleteField(pField)
                deleteField = True
            Else
                deleteField = False
            End If
        Catch ex As Exception
            deleteField = False
            ' Logging happens only when bit 1 of ProgDebugLevel is set.
            If (ProgDebugLevel And 1) = 1 Then
                ' A StackFrame with no arguments is the current frame, so the logged name is this
                ' method's.
                Dim st As New StackFrame()
                Dim method As MethodBase = st.GetMethod()
                write2Log(method.Name & ",-" & ex.Message, False)
                st = Nothing
                method = Nothing
            End If
        End Try
    End Function


End Class
