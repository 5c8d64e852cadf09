' Runs an ArcMap tool that delineates the watershed draining to a point the user clicks on the
' map. OnClick loads the tool's XML configuration once, checks the Spatial Analyst license,
' confirms through FindLayersR that the required layers resolve, and then switches to a cross
' cursor. OnMouseMove shows the cursor's screen and map coordinates in the status bar. OnMouseUp
' resolves the layers again and picks a snap tolerance, asking the user for one when the click
' misses a stream cell. It then runs the delineation, previews the result as temporary graphics,
' and, if the user confirms, stores a named watershed and point and selects them. The graphics are
' tagged "DelineationPoint" and "InteractiveWatershed" in the map, so they can be removed later by
' name.
Option Strict Off
Option Explicit On
Imports System.Diagnostics
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The three GUID constants feed the ComClass attribute, and the registration functions below add
''' the CLSID to the ArcMap commands category so the tool can be placed on a toolbar.
''' </summary>
<ComClass(ToolPntDelineate.ClassId, ToolPntDelineate.InterfaceId, ToolPntDelineate.EventsId), System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroTools.ToolPntDelineate")> Public NotInheritable Class ToolPntDelineate
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These identifiers are what COM and saved ArcMap customizations use to find the tool, so they
    ''' must stay unchanged once the tool is registered.
    ''' </summary>
    Public Const ClassId As String = "07254cdc-36a5-461d-bcc5-d50c0e7776d5"
    Public Const InterfaceId As String = "5421a40a-fdc7-4abc-a139-aeee449724c4"
    Public Const EventsId As String = "350328e4-db47-4c04-a619-3fdb7d784f52"
#End Region

    ''' <summary>
    ''' Set in OnCreate and used only by OnClick, where it is passed to the configuration
    ''' initialization.
    ''' </summary>
    Private m_application As IApplication

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration of the assembly, for example by regasm, and forwarded to the
    ''' category registrar.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces escape literal braces in String.Format, which gives a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region


    ''' <summary>
    ''' Fills the BaseTool fields and loads a bitmap and a cursor from embedded resources named
    ''' after the class, such as "ToolPntDelineate.bmp". If the bitmap resource fails to load, the
    ''' exception is only traced, and the cursor line after it never runs.
    ''' </summary>
    Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Point Delineation"
            m_message = "Watershed delineation for an interactively defined point"
            m_toolTip = "Point Delineation"
            m_name = MyBase.GetType.Name
            Dim bitmapResourceName As String = MyBase.GetType.Name & ".bmp"
            m_bitmap = New System.Drawing.Bitmap(MyBase.GetType, bitmapResourceName)
            m_cursor = New System.Windows.Forms.Cursor(MyBase.GetType, MyBase.GetType.Name & ".cur")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    ''' <summary>
    ''' The hook is the host application. The tool is enabled only inside ArcMap, and a Nothing hook
    ''' leaves m_enabled at its base default.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        'check if license is available
        Try
            ' Configuration is initialized only when the XML has not been loaded yet in this
            ' session, so repeated clicks do not reload it.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")

            ' Bit 2 of the debug level turns on extra logging, so for example a level of 3 or 6
            ' logs this line and a level of 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If
            Dim sMsg As String
            ' The license check reports through the ByRef message, and any non-empty text means
            ' the tool cannot run.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
            Else

                Dim cLayers As New ApLayers
                Dim sMsgLayers As String
                ' With iVerifyWhenNull set to 1, a result of 0 means every layer resolved and the
                ' cursor becomes a cross, 1 exits without any message, and any other code shows
                ' the collected message.
                Dim iFound As Integer = FindLayersR(cLayers, sMsgLayers, 1)
                Select Case iFound
                    Case 1

                        Exit Sub
                    Case 0
                        m_cursor = Cursors.Cross
                    Case Else
                        ApConfigG.ShowMessage(sMsgLayers, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                        Exit Sub
                End Select

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub

    ''' <summary>
    ''' Left empty, because all the work happens in OnMouseUp once the click is complete.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            'get the point at the map (X, Y) and add it to the screen
            Dim pPoint As IPoint
            ' Assigning pMap to IActiveView depends on Option Strict Off, and pMap must implement
            ' IActiveView or the cast throws into the Catch.
            Dim pActiveView As IActiveView = ApConfigWork.apProgMgr.pMap
            pPoint = pActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ' The status text reads, for example, "120,45 MapPoint:512345.678,4123456.789", with
            ' map coordinates rounded to three decimals.
            ApConfigWork.apProgMgr.SetMsg(CStr(X) & "," & CStr(Y) & " MapPoint:" & Format(pPoint.X, "0.000") & "," & Format(pPoint.Y, "0.000"))
        Catch ex As Exception
            ' Errors go only to the status bar, so moving the mouse never opens a dialog.
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim pApView As IActiveView = ApConfigWork.apProgMgr.pMap
            Dim pPoint As IPoint
            pPoint = pApView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ApConfigWork.apProgMgr.SetMsg(CStr(X) & "," & CStr(Y) & " MapPoint:" & Format(pPoint.X, "0.000") & "," & Format(pPoint.Y, "0.000"))
            'add a graphic point
            ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(pPoint, ApConfigWork.apProgMgr.pMap, 6, Nothing, 0, "DelineationPoint", True, 0, True)

            Dim cApLayers As New ApLayers
            Dim sMsg As String

            ' This call passes 0 for iVerifyWhenNull, unlike OnClick, and its return codes are
            ' handled the same way.
            Dim iFound As Integer = FindLayersR(cApLayers, sMsg, 0)
            Select Case iFound
                Case 1

                    Exit Sub
                Case 0
                    'Call Delineation
                    'define snap tolerance
                    Dim snapTolDefault As Integer = 6
                    Dim snapTol As Integer
                    ' The snap stream grid is preferred, and the plain stream grid is used when
                    ' the snap layer has no layer object.
                    Dim pRasterLayer As IRasterLayer = CType(cApLayers.GetApLayerByTagName("SnapStreamGrid").pLayer, IRasterLayer)
                    If pRasterLayer Is Nothing Then pRasterLayer = CType(cApLayers.GetApLayerByTagName("StreamGrid").pLayer, IRasterLayer)
                    Dim pRasterProps As IRasterProps = CType(pRasterLayer.Raster, IRasterProps)
                    Dim pID As IIdentify = CType(pRasterLayer, IIdentify)
                    ' Identify samples the stream raster at the clicked point. A "NoData" map tip
                    ' means the click missed a stream, so snapping is offered with the default of
                    ' 6 cells. A hit on a stream cell sets the tolerance to 0 and skips the
                    ' dialog, and a Nothing result is treated as a miss.
                    Dim pArray As IArray = pID.Identify(CType(pPoint, IGeometry))
                    If Not pArray Is Nothing Then

                        Dim mypid As IRasterIdentifyObj = CType(pArray.Element(0), IRasterIdentifyObj)
                        If mypid.MapTip = "NoData" Then
                            snapTol = snapTolDefault
                        Else
                            snapTol = 0
                        End If
                    Else
                        snapTol = snapTolDefault
                    End If
                    'define search distance to snap point to stream
                    If snapTol > 0 Then
                        ' The tolerance is reset so that it stays 0, meaning no snap distance,
                        ' unless the user picks the snap option.
                        snapTol = 0

                        Using frm As New FormSnapPoint
                        ' The last saved cell count comes from the configuration. Its decimal
                        ' separator is adjusted for regional settings before IsNumeric, and
                        ' anything non-numeric falls back to 6.
                        Dim snapToleranceFromXML As String = _
                            ApConfigWork.pApProgMgr.GetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "PointDelineation", "SnapToleranceNumCells", "", "")
                        snapToleranceFromXML = ApConfigAHT.ParseNumberWithRegionalSettingsDelimiter(snapToleranceFromXML)
                        If IsNumeric(snapToleranceFromXML) Then
                            snapTolDefault = CType(snapToleranceFromXML, Integer)
                        Else
                            snapTolDefault = 6
                        End If

                        frm.txtSnapNbCells.Text = CStr(snapTolDefault)
                        frm.ShowDialog()
                        If frm Is Nothing Then Exit Sub
                        If frm.bCancel Then Exit Sub
                        ' Only the "yes" option sets a tolerance. A numeric entry is saved back to
                        ' the configuration to prefill the next prompt, while text that is not a
                        ' number uses 6 cells and is not saved.
                        If frm.radSnapYes.Checked Then
                            If IsNumeric(frm.txtSnapNbCells.Text) Then
                                snapTol = CInt(frm.txtSnapNbCells.Text)
                                'save for next time
                                ApConfigWork.pApProgMgr.SetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "PointDelineation", "SnapToleranceNumCells", CStr(snapTol), "")
                            Else
                                snapTol = 6
                            End If

                        End If
                        End Using
                    End If
                    Dim snapToleranceInMapUnits As Double
                    ' The tolerance is converted from cells to map units. For example, a mean cell
                    ' size of 30 and 6 cells gives 180, and a click on a stream or a declined snap
                    ' gives 0.
                    snapToleranceInMapUnits = pRasterProps.MeanCellSize().X * snapTol

                    Dim sErr As String
                    Dim iOption As Integer
                    Dim sName As String = Nothing
                    Dim sDescription As String = Nothing
                    ' A returned Nothing means the delineation failed. The collection holds the
                    ' watershed under "POURWSH" and the pour point under "POURPNT".
                    Dim dcollPntDeleateOut As dCollection = ArcHydroOp.DelineateWatershed(pPoint, cApLayers, sName, sDescription, snapToleranceInMapUnits, iOption,
                                                                                            ApConfigBasic.ProgDebugLevel, Nothing, Nothing, sErr)

                    ' The error text may be empty even on failure, so a default message is
                    ' supplied.
                    If dcollPntDeleateOut Is Nothing Then
                        If sErr = "" Then sErr = "The delineation did not return any shape."
                        Microsoft.VisualBasic.MsgBox(sErr, 0, m_caption)
                        Exit Sub
                    End If
                    Dim pGeomWshp As IGeometry = CType(dcollPntDeleateOut.GetValue("POURWSH"), IGeometry)
                    Dim pGeomPnt As IGeometry = CType(dcollPntDeleateOut.GetValue("POURPNT"), IGeometry)
                    ' Only the point is mandatory here, because the watershed geometry is checked
                    ' for Nothing or empty further down.
                    If pGeomPnt Is Nothing Then
                        sErr = "The delineation did not return any point."
                        Microsoft.VisualBasic.MsgBox(sErr, 0, m_caption)
                        Exit Sub
                    End If

                    ' The map's spatial reference stays Nothing when no map exists, and then no
                    ' projection is done.
                    Dim pMapSR As ISpatialReference2
                    If ApConfigWork.apProgMgr.pMap IsNot Nothing Then
                        pMapSR = CType(ApConfigWork.apProgMgr.pMap.SpatialReference, ISpatialReference2)
                    End If

                    Dim pGeomWshpProj As IGeometry = pGeomWshp
                    ' Only the copy used for display and zooming is projected to the map's spatial
                    ' reference. The original collection is what gets stored later.
                    If pGeomWshp IsNot Nothing AndAlso Not pGeomWshp.IsEmpty Then
                        Dim pSrWshp As ISpatialReference2 = CType(pGeomWshp.SpatialReference, ISpatialReference2)

                        If pMapSR IsNot Nothing And pSrWshp IsNot Nothing Then 'reproject watershed/point
                            pGeomWshpProj = GeometryHelper.doProjection(pGeomWshp, pSrWshp, pMapSR)
                        End If

                        ' Zoom to the Extent if envelope is not empty
                        Dim pEnvelope As IEnvelope = pGeomWshpProj.Envelope
                        If pEnvelope IsNot Nothing Then
                            ' With asRatio set to True, the envelope grows by 20 percent around
                            ' its centre, so a 1000-unit-wide extent becomes 1200 wide.
                            pEnvelope.Expand(1.2, 1.2, True)
                            pApView.Extent = pEnvelope
                        End If

                    End If

                    ' Add temp graphics for watershed
                    ApConfigWork.apProgMgr.SetMsg("Adding graphics...")
                    ' The preview polygon is named "InteractiveWatershed" so it can be removed by
                    ' name if the user saves.
                    ApConfigWork.apProgMgr.pUtils.AddGraphicPolygon(pGeomWshpProj, ApConfigWork.apProgMgr.pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "InteractiveWatershed", False, 0, True)
                    Dim vbAns As MsgBoxResult
                    vbAns = MsgBox("Do you want to save the watershed?", MsgBoxStyle.YesNo, m_caption)
                    ' Answering No leaves both preview graphics on the map and saves nothing.
                    If vbAns = MsgBoxResult.No Then
                        pApView.Refresh()
                        Exit Sub
                    End If

                    'remove the graphic
                    ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "InteractiveWatershed")
                    ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "DelineationPoint")

                    Using frm1 As New FormPointDelineation
                    frm1.ShowDialog()
                    If frm1 Is Nothing Then Exit Sub
                    If frm1.bCancel Then Exit Sub
                    sName = frm1.txtName.Text
                    sDescription = frm1.txtDescription.Text
                    End Using
                    Dim lPolygonFID As Integer
                    Dim lPointFID As Integer
                    sErr = ""
                    ' Storing writes to the Watershed and WatershedPoint layers and returns the
                    ' new feature IDs by reference. Failure is signalled only by non-empty error
                    ' text, which is why sErr is cleared first.
                    Call ArcHydroOp.StoreDelineatedWatershed(cApLayers, dcollPntDeleateOut, sName, sDescription, lPolygonFID, lPointFID, ApConfigBasic.ProgDebugLevel, Nothing, Nothing, sErr)
                    If sErr <> "" Then
                        Microsoft.VisualBasic.MsgBox(sErr, 0, m_caption)
                        Exit Sub
                    End If

                    'remove the temporary point sign
                    ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "DelineationPoint")

                    Dim pPolygonLayer As IFeatureLayer
                    Dim pPointLayer As IFeatureLayer
                    ' The newly stored polygon and point become the only selected features in
                    ' their layers, and firing SelectionChanged tells the map and its listeners to
                    ' update.
                    pPolygonLayer = cApLayers.GetApLayerByTagName("Watershed").pLayer
                    pPointLayer = cApLayers.GetApLayerByTagName("WatershedPoint").pLayer
                    Dim pFSelExport As IFeatureSelection
                    pFSelExport = pPolygonLayer
                    pFSelExport.Clear()
                    pFSelExport.SelectionSet.Add(lPolygonFID)
                    Dim pFSelExportPt As IFeatureSelection
                    pFSelExportPt = pPointLayer
                    pFSelExportPt.Clear()
                    pFSelExportPt.SelectionSet.Add(lPointFID)
                    CType(ApConfigWork.apProgMgr.pMap, ISelectionEvents).SelectionChanged()
                    ApConfigWork.apProgMgr.SetMsg("")
                    Exit Sub
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub
            End Select
        Catch ex As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        Finally
            ' The view is refreshed after every outcome, including the early exits and caught
            ' errors.
            ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
        End Try
    End Sub


    ''' <summary>
    ''' Declares the layers the tool needs, then resolves them through ApConfig.FindApLayers and
    ''' returns its code, which the callers read as 0 for found and 1 for a silent exit. The
    ''' required inputs are the flow direction, stream and snap stream grids and the two catchment
    ''' layers with GRIDID. The sink layers are optional, and Watershed and WatershedPoint are
    ''' output feature classes. Any exception returns 2 with a message prefixed "FindLayers,-192".
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String, Optional ByVal iVerifyWhenNull As Integer = 1) As Integer
        Dim lFound As Integer = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim iUseCustForm As Integer = 0

        Try
            ' Because the collection is passed ByRef, a caller that passes Nothing gets back the
            ' new collection.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            With cApLayers 'Specify required layers and fields
                'Requried input data
                pApLayer = .Create("FlowDirGrid", True)
                .Add(pApLayer, pApLayer.TagName)
                pApLayer = .Create("StreamGrid", True)
                .Add(pApLayer, pApLayer.TagName)
                pApLayer = .Create("SnapStreamGrid", True)
                .Add(pApLayer, pApLayer.TagName)
                pApLayer = .Create("Catchment", True)
                ' A layer's field list is filled before the layer is added, so each entry is
                ' complete when it joins the collection.
                With pApLayer.Fields
                    pApField = .Create("GRIDID", ApField.ApFieldMustExist.apFldExistRequired)
                    .Add(pApField, pApField.TagName)
                End With
                .Add(pApLayer, pApLayer.TagName)
                pApLayer = .Create("AdjointCatchment", True)
                With pApLayer.Fields
                    pApField = .Create("GRIDID", ApField.ApFieldMustExist.apFldExistRequired)
                    .Add(pApField, pApField.TagName)
                End With
                .Add(pApLayer, pApLayer.TagName)
                pApLayer = .Create("SinkPointGrid", True)
                ' AllowNull lets the sink point grid and the sink watershed be absent without
                ' failing the lookup.
                pApLayer.AllowNull = True
                .Add(pApLayer, pApLayer.TagName)
                pApLayer = .Create("SinkWatershed", True)
                pApLayer.AllowNull = True
                With pApLayer.Fields
                    pApField = .Create("SINKID", ApField.ApFieldMustExist.apFldExistRequired)
                    .Add(pApField, pApField.TagName)
                End With
                .Add(pApLayer, pApLayer.TagName)

                ' The output layers use apLyrCreateInDefaultLocation and their fields use
                ' apFldExistCreate, while the input fields use apFldExistRequired.
                pApLayer = .Create("Watershed", False, ApLayer.ApLayerType.apLyrTypeFeatureClass, ApLayer.ApLayerCreation.apLyrCreateInDefaultLocation)
                'Specify required fields
                With pApLayer.Fields
                    pApField = .Create("HYDROID", ApField.ApFieldMustExist.apFldExistCreate)
                    .Add(pApField, pApField.TagName)
                    pApField = .Create("NAME", _
                                        ApField.ApFieldMustExist.apFldExistCreate, esriFieldType.esriFieldTypeString)
                    .Add(pApField, pApField.TagName)
                End With
                .Add(pApLayer, pApLayer.TagName)
                pApLayer = .Create("WatershedPoint", False, ApLayer.ApLayerType.apLyrTypeFeatureClass, ApLayer.ApLayerCreation.apLyrCreateInDefaultLocation)

                'Specify required fields
                With pApLayer.Fields
                    pApField = .Create("HYDROID", ApField.ApFieldMustExist.apFldExistCreate)
                    .Add(pApField, pApField.TagName)
                    pApField = .Create("DRAINID", ApField.ApFieldMustExist.apFldExistCreate)
                    .Add(pApField, pApField.TagName)
                    pApField = .Create("NAME", _
                                        ApField.ApFieldMustExist.apFldExistCreate, esriFieldType.esriFieldTypeString)
                    .Add(pApField, pApField.TagName)
                    pApField = .Create("DESCRIPTION", _
                                        ApField.ApFieldMustExist.apFldExistCreate, esriFieldType.esriFieldTypeString)
                    .Add(pApField, pApField.TagName)
                End With

                .Add(pApLayer, pApLayer.TagName)
            End With
            ' These values set the title, help file and layout of the layer-selection form, with
            ' one column, a 5-pixel gap and minimum widths of 100 for inputs and 60 for labels,
            ' and iVerify is 0.
            Dim sT As String = m_caption
            Dim sLocalConFile As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelp As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sC As String = m_caption
            Dim iVerify As Integer = 0
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim frmThis As ApForm = Nothing
            lFound = ApConfig.FindApLayers( _
                cApLayers, _
                sLocalConFile, _
                sMsg, _
                sT, _
                sHelp, _
                sC, _
                iVerify, _
                iUseCustForm, _
                nCols, _
                iGap, _
                iMinInputWidth, _
                iMinLabelWidth, _
                dChar2Width, _
                iUseDescName, _
                frmThis, _
                iVerifyWhenNull)

        Catch ex As Exception
            lFound = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return lFound
    End Function 'FindLayers

    ''' <summary>
    ''' Returns whatever the base class decides, which controls whether ArcMap may switch away from
    ''' this tool.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Return MyBase.Deactivate
    End Function

End Class
