' Runs an ArcMap tool that delineates a global watershed from a map point the user clicks.
' OnCreate enables the tool only inside ArcMap. OnClick loads the configuration, checks the
' Spatial Analyst license and uses FindLayersR to resolve the layer set into m_cApLayers.
' OnMouseUp then depends on that shared field: it snaps and delineates at the click, shows and
' zooms to the result, and optionally stores it and selects the new features. If m_cApLayers is
' left Nothing, mouse clicks do nothing until the tool is clicked again and succeeds.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


<Guid("ff36b12b-206f-4994-8962-b1ce9e651e13"),
 ClassInterface(ClassInterfaceType.None),
 ProgId("ESRI.PRIREFEN.ArcHydroTools.ToolGlobalDelineation")>
Public NotInheritable Class ToolGlobalDelineation
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "ff36b12b-206f-4994-8962-b1ce9e651e13"
    Public Const InterfaceId As String = "c605ae88-06dd-4f0c-b834-7b244188a7e6"
    Public Const EventsId As String = "86e4ef11-cb41-4a73-ab20-b8b99edae422"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)>
    Public Shared Sub RegisterFunction(registerType As [Type])
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)>
    Public Shared Sub UnregisterFunction(registerType As [Type])
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(registerType As [Type])
        ' The doubled braces in the format string are escapes, so the key comes out as
        ' HKEY_CLASSES_ROOT\CLSID\{guid} with literal braces around the class GUID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands places the class in the ArcMap commands component category, which is how
        ' ArcMap finds the tool.
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(registerType As [Type])
        ' Builds the same key as registration, so unregistering removes exactly the entry that
        ' registration added.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region
#Region "Class Constructor"
    Public Sub New()
        Try
            ' The captions are set before the bitmap and cursor load, so they survive if a
            ' resource load throws.
            m_category = "Arc Hydro Tools"
            m_caption = "Global Point Delineation"
            m_message = "Global watershed delineation for an interactively defined point"
            m_toolTip = "Global Point Delineation"

            m_name = Me.GetType().Name
            'localized bitmap name
            Dim bitmapResourceName As String = Me.GetType().Name + ".bmp"
            ' The bitmap and cursor are embedded resources named after the type, for example
            ' ToolGlobalDelineation.bmp. A missing resource is only traced and the tool is still
            ' created.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType(), bitmapResourceName)
            m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name & ".cur")
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#End Region
#Region "Class Variables"
    Private m_application As IApplication
    ''' <summary>
    ''' Holds the layer set that OnClick resolves and OnMouseUp reads. Nothing means OnClick did not
    ''' finish successfully.
    ''' </summary>
    Private m_cApLayers As ApLayers
    Private m_DataPath As String
#End Region
#Region "Overriden Class Methods"

    Public Overrides Sub OnCreate(hook As Object)
        ' With a null hook the tool stays in its default state and m_application is never set.
        If (Not hook Is Nothing) Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If (TypeOf hook Is IMxApplication) Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        Dim sMsg As String
        Try
            ' Clears any layer set from an earlier click first, so a failure anywhere below leaves
            ' mouse clicks inert.
            m_cApLayers = Nothing
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                'load the XML info
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Bit 2 of the debug level turns on this log line. For example, level 6 (6 And 2 = 2)
            ' logs, while level 5 (5 And 2 = 0) does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log((Me.GetType.ToString & " first time chking XMLFILE is loaded=") & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If
            ' sMsg comes back non-empty when the license check fails, and the tool then stops
            ' before the cursor or layers are set.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            m_cursor = Cursors.Cross

            'get the layers
            Dim sLayerMsg As String = ""
            m_cApLayers = New ApLayers
            ' Status 0 means the layers resolved, 1 means the user cancelled (which stays silent)
            ' and any other value reports sLayerMsg.
            Dim status As Integer = FindLayersR(m_cApLayers, m_DataPath, sLayerMsg)
            If Not status = 0 Then
                If status = 1 Then
                    'was user cancelled
                Else
                    ApConfigG.ShowMessage(sLayerMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                End If
                m_cApLayers = Nothing
                Exit Sub
            End If
            ' Saves the data path typed in the layer form under the GlobalPointDelineation
            ' parameters so it is kept in the configuration.
            ApConfigWork.pApProgMgr.SetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "DataPath", m_DataPath, "")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the list of layers the tool needs and lets the user map them through FindApLayers
    ''' with a custom form. The chosen data path is returned through datapath, and the return value
    ''' is the status OnClick checks: 1 for a cancelled form, 2 for an exception, otherwise what
    ''' FindApLayers returns.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef datapath As String, ByRef sMsg As String) As Integer
        Dim lTick As Long
        lTick = DateTime.Now.Ticks
        FindLayersR = 0
        Dim cApLayer As ApLayer
        Dim cApField As ApField

        ' iUseCustForm is fixed at 1, so the form branch always runs and idForm is set before it is read
        ' after FindApLayers.
        Dim iUseCustForm As Integer = 1
            Try
                Dim cApGP As ApProgworkMgr = ApConfigWork.apProgMgr
                If cApLayers Is Nothing Then
                    cApLayers = New ApLayers
                End If
                ' The three CU layers are added without fields, except that CUPolygon requires an
                ' existing NAME field.
                cApLayer = cApLayers.Create("CUJunction", True)
                cApLayers.Add(cApLayer, cApLayer.TagName)
                cApLayer = cApLayers.Create("CUEdge", True)
                cApLayers.Add(cApLayer, cApLayer.TagName)
                cApLayer = cApLayers.Create("CUPolygon", True)
                With cApLayer.Fields
                    cApField = .Create("NAME", ApField.ApFieldMustExist.eAPTrue)
                    .Add(cApField, cApField.TagName)
                End With
                cApLayers.Add(cApLayer, cApLayer.TagName)
                ' Both output layers use layer type 0 and creation mode 5, and their fields are
                ' marked eAPAdd rather than the eAPTrue used for CUPolygon.NAME.
                cApLayer = cApLayers.Create("GlobalWatershedPoint", False, CType(0, ApLayer.ApLayerType), CType(5, ApLayer.ApLayerCreation))
                With cApLayer.Fields
                    cApField = .Create("HYDROID", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                    cApField = .Create("DRAINID", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                    cApField = .Create("NAME", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                    cApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                End With
                cApLayers.Add(cApLayer, cApLayer.TagName)

                ' GlobalWatershed carries the point layer's four fields plus GLOBALWSHD and
                ' RELATEDOIDS.
                cApLayer = cApLayers.Create("GlobalWatershed", False, CType(0, ApLayer.ApLayerType), CType(5, ApLayer.ApLayerCreation))
                With cApLayer.Fields
                    cApField = .Create("HYDROID", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                    cApField = .Create("DRAINID", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                    cApField = .Create("NAME", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                    cApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                    cApField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                    cApField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.eAPAdd)
                    .Add(cApField, cApField.TagName)
                End With
                cApLayers.Add(cApLayer, cApLayer.TagName)

                'call findApLayers 
                Dim idCaption As String = m_caption
                Dim idXMLFile As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
                Dim idHelpFileFullName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
                Dim idHelpString As String = Me.m_caption
                Dim iVerify As Integer = 1
                Dim nCols As Integer = 1
                Dim iGap As Integer = 5
                Dim iMinInputWidth As Integer = 100
                Dim iMinLabelWidth As Integer = 60
                Dim dChar2Width As Double = 0.8
                Dim iUseDescName As Integer = 1
                Dim idForm As ApForm = Nothing
                If iUseCustForm = 0 Then
                    idForm = Nothing
                Else 'iUseCustForm=1
                    idForm = New FormGlobalWatershedDelineation
                    If iUseCustForm = 1 Then
                        iUseDescName = 1 'has checkbox, default is to create as data layers
                    Else
                        iUseDescName = 0 'has checkbox, default is to NOT create as data layers
                    End If
                End If
                ' The trailing 1 is passed unchanged; the form settings above (one column, 5 gap,
                ' minimum widths 100 and 60, 0.8 width per character) only shape the dialog.
                FindLayersR = ApConfig.FindApLayers(cApLayers, idXMLFile, sMsg, idCaption, idHelpFileFullName, idHelpString _
                                            , iVerify, iUseCustForm, nCols, iGap, iMinInputWidth _
                                            , iMinLabelWidth, dChar2Width _
                                            , iUseDescName, idForm, 1)
                ' Cancel is checked after FindApLayers returns and overrides whatever status it
                ' gave.
                If idForm.bCancelled Then
                    FindLayersR = 1      'was user cancel
                Else


                ' This implicit downcast holds because idForm was created as a
                ' FormGlobalWatershedDelineation above.
                Dim cFGDForm As FormGlobalWatershedDelineation = idForm
                datapath = cFGDForm.txtDatapath.Text

                End If

        Catch ex As Exception
            ' Any exception while building or showing the layers is reported as status 2, with
            ' sMsg carrying a fixed prefix and the exception text.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
    End Function
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Converts the pointer's screen pixels to map units through the active view of the
            ' current map.
            Dim pPoint As IPoint = CType(ApConfigWork.apProgMgr.pMap, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ' Shows pixel and map coordinates with three decimals, for example 120,45
            ' MapPoint:512034.125,4123456.500.
            ApConfigWork.apProgMgr.SetMsg(X & "," & Y & " MapPoint:" & Format(pPoint.X, "0.000") & "," & Format(pPoint.Y, "0.000"))
        Catch ex As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' The naming form is created up front so the Finally block can dispose it on every path.
        Dim frmDel As New FormPointDelineation
        Dim formSnapPoint As FormSnapPoint = Nothing
        Try
            ' Nothing here means OnClick has not resolved the layers, so the click is ignored.
            If m_cApLayers Is Nothing Then
                Exit Sub
            End If

            Dim pView As IActiveView = ApConfigWork.apProgMgr.pMap
            Dim pPoint As IPoint = pView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ApConfigWork.apProgMgr.SetMsg(X & "," & Y & " MapPoint:" & Format(pPoint.X, "0.000") & "," & Format(pPoint.Y, "0.000"))

            ' Marks the clicked location with a point graphic before any dialog opens.
            ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(pPoint, ApConfigWork.apProgMgr.pMap, 6, Nothing, 0, "pnt", True, 0, True)

            formSnapPoint = New FormSnapPoint
            Dim NbCellsToSnap As Integer
            ' The snap tolerance is kept in cells under GlobalPointDelineation. The stored text is
            ' normalized for the regional decimal delimiter before the numeric test.
            Dim sNbCellsKey As String = ApConfigWork.pApProgMgr.GetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "SnapToleranceNumCells", "", "")
            sNbCellsKey = ApConfigAHT.ParseNumberWithRegionalSettingsDelimiter(sNbCellsKey)

            ' A missing or non-numeric value falls back to 6 cells. A stored 4 gives 4, and 4.6 is
            ' rounded by CInt to 5.
            If IsNumeric(sNbCellsKey) Then
                NbCellsToSnap = CInt(sNbCellsKey)
            Else : NbCellsToSnap = 6
            End If

            formSnapPoint.txtSnapNbCells.Text = NbCellsToSnap
            formSnapPoint.ShowDialog()

            If formSnapPoint Is Nothing Then
                Exit Sub
            ElseIf formSnapPoint.bCancel Then
                Exit Sub
            Else
                Dim sSnapNbCells As String = ""
                ' Snapping off passes "0". Snapping on passes the typed value and saves it as the
                ' new default, but a non-numeric entry passes "" and is not saved.
                If formSnapPoint.radSnapYes.Checked = True Then
                    sSnapNbCells = formSnapPoint.txtSnapNbCells.Text
                    If IsNumeric(sSnapNbCells) Then
                        ApConfigWork.pApProgMgr.SetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "SnapToleranceNumCells", sSnapNbCells, "")
                    Else
                        sSnapNbCells = ""
                    End If
                Else : sSnapNbCells = "0"
                End If

                Dim sMsg As String
                Dim sName As String
                Dim sDescription As String


                ' sName and sDescription are still unset here; they receive the user's text only
                ' later, for the store step.
                Dim hGWRtn As Hashtable = ArcHydroOp.DelineateGlobalWatershed(pPoint, _
                                                  m_cApLayers, sName, sDescription, sSnapNbCells, ApConfigBasic.ProgDebugLevel, _
                                                  Nothing, Nothing, sMsg)
                ' A Nothing result is a failure, and a generic message replaces an empty sMsg.
                If hGWRtn Is Nothing Then
                    If sMsg = "" Then
                        sMsg = "The delineation failed."
                    End If
                    MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                    Exit Sub
                End If

                ' The result must hold both the polygon and the point under these keys. The checks
                ' below abort if either is missing and keep any text from sMsg.
                Dim pFeaturePoly As IGeometry = ApConfigBasic.HashtableGetValue(hGWRtn, "GLOBALWATERSHEDPOLY", Nothing, True)
                Dim pFeaturePoint As IGeometry = ApConfigBasic.HashtableGetValue(hGWRtn, "GLOBALWATERSHEDPOINT", Nothing, True)

                If pFeaturePoly Is Nothing Then
                    If sMsg = "" Then
                        sMsg = "The delineation did not return any watershed."
                    Else
                        sMsg = "The delineation did not return any watershed." & vbCrLf & sMsg
                    End If
                    MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                    Exit Sub
                End If

                If pFeaturePoint Is Nothing Then
                    If sMsg = "" Then
                        sMsg = "The delineation did not return any point."
                    Else
                        sMsg = "The delineation did not return any point." & vbCrLf & sMsg
                    End If
                    MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                    Exit Sub
                End If

                Dim pMapSR As ISpatialReference2
                If Not ApConfigWork.apProgMgr.pMap Is Nothing Then
                    pMapSR = ApConfigWork.apProgMgr.pMap.SpatialReference
                End If

                Dim pTransGeom As IGeometry   'reproject first
                pTransGeom = pFeaturePoly
                If Not pFeaturePoly Is Nothing Then
                    If Not pFeaturePoly.IsEmpty Then
                        Dim pFromSR As ISpatialReference2 = pFeaturePoly.SpatialReference
                        ' The polygon is reprojected only when both the map and the geometry have
                        ' a spatial reference; otherwise it is drawn as returned.
                        If Not pMapSR Is Nothing And Not pFromSR Is Nothing Then
                            pTransGeom = GeometryHelper.doProjection(pFeaturePoly, pFromSR, pMapSR)
                        End If

                        Dim pEnvelope As IEnvelope
                        pEnvelope = pTransGeom.Envelope
                        If Not pEnvelope Is Nothing Then
                            ' Expanding as a ratio by 1.2 scales width and height about the
                            ' center, so a 1000-unit-wide watershed gets a 1200-unit view with
                            ' margin on each side.
                            pEnvelope.Expand(1.2, 1.2, True)
                            pView.Extent = pEnvelope
                        End If
                    End If
                End If

                Dim pFeatureLayer As IFeatureLayer
                'create a polygon Watershed feature found
                ApConfigWork.apProgMgr.SetMsg("Adding graphics...")
                ' The graphic is named InteractiveWatershed so it can be found and removed by name
                ' if the user saves.
                ApConfigWork.apProgMgr.pUtils.AddGraphicPolygon(pTransGeom, ApConfigWork.apProgMgr.pMap, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, _
                                                                    esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "InteractiveWatershed", False, 0, True)

                Dim nRes As Integer = MsgBox("Do you want to save the watershed?", MsgBoxStyle.YesNo, m_caption)
                ' Declining keeps the preview graphic and skips storing.
                If nRes = MsgBoxResult.No Then
                    pView.Refresh()
                    Exit Sub
                End If

                ' Both preview graphics are cleared before storing so they do not overlap the
                ' stored features.
                ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "InteractiveWatershed")
                ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "DelineationPoint")
                frmDel.ShowDialog()
                If frmDel Is Nothing Then
                    Exit Sub
                ElseIf frmDel.bCancel Then
                    Exit Sub
                Else

                    sName = frmDel.txtName.Text
                    sDescription = frmDel.txtDescription.Text

                    Dim delineatedCatchmentOid As Integer
                    Dim globalWatershedPointOid As Integer

                    sMsg = ""
                    ' The stored features' object IDs come back through the two ByRef arguments,
                    ' and any text left in sMsg is treated as a failure.
                    ArcHydroOp.StoreDelineatedGlobalWatershed(m_cApLayers, hGWRtn, sName, sDescription, _
                                                         delineatedCatchmentOid, globalWatershedPointOid, _
                                                         ApConfigBasic.ProgDebugLevel, _
                                         Nothing, Nothing, _
                                         sMsg)
                    If sMsg <> "" Then
                        MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                    ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "DelineationPoint")

                    pFeatureLayer = m_cApLayers.GetApLayerByTagName("GlobalWatershed").pLayer
                    Dim pFeatureLayerPt As IFeatureLayer = m_cApLayers.GetApLayerByTagName("GlobalWatershedPoint").pLayer
                    Dim selectSet As IFeatureSelection
                    ' Assigning the layer to IFeatureSelection is a COM interface cast. The
                    ' selection is replaced by the single new feature in each of the two output
                    ' layers.
                    selectSet = pFeatureLayer
                    selectSet.Clear()
                    selectSet.SelectionSet.Add(delineatedCatchmentOid)
                    selectSet = pFeatureLayerPt
                    selectSet.Clear()
                    selectSet.SelectionSet.Add(globalWatershedPointOid)
                    ' Raising SelectionChanged notifies listeners of the map that the selection
                    ' was changed directly through the selection sets.
                    CType(ApConfigWork.apProgMgr.pMap, ISelectionEvents).SelectionChanged()
                End If
            End If

            ' These last steps run only on paths that finish without an early Exit Sub.
            ApConfigWork.apProgMgr.SetMsg("")
            pView.Refresh()

        Catch ex As Exception
            ' Errors go to the status message rather than a dialog, so a failed click does not
            ' interrupt the user.
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        Finally
            ' Finally also runs after each Exit Sub, so both dialogs are disposed on every path,
            ' including cancels and failures.
            If formSnapPoint IsNot Nothing Then
                formSnapPoint.Dispose()
            End If
            frmDel.Dispose()
            frmDel = Nothing
        End Try
    End Sub

#End Region

End Class
