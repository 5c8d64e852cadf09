' Recalculates the 10-85 slope for watershed polygons in ArcMap. It works on the selected
' watersheds, or on all of them once the user confirms. For each watershed it finds the flow-path
' polyline and the two slope point features whose DRAINID equals the watershed HydroID. It
' projects the points onto the path, derives new elevations and a slope, and writes them back to
' the watershed, the points and the path. OnCreate stores the host application, and OnClick then
' loads the framework and config, resolves the layers through FindLayersR and runs
' Slope1085ReCalc. Slope1085ReCalc builds an old-versus-new value report that the user may view at
' the end.
Imports ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT
Imports System.Xml
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.WshpTools.ApConfigWSHP
Imports ESRI.PRIREFEN.ApHydro.Utils
Imports ESRI.PRIREFEN.ApHydro.UtilsNetwork
Imports ESRI.PRIREFEN.ArcHydroTools.ApUtils
Imports ESRI.PRIREFEN.ArcHydroTools.HydroGlobals


''' <summary> CmdNSSRecalcSlope. </summary>
<ComClass(CmdNSSRecalcSlope.ClassId, CmdNSSRecalcSlope.InterfaceId, CmdNSSRecalcSlope.EventsId), System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdNSSRecalcSlope")> Public Class CmdNSSRecalcSlope
    Inherits BaseCommand
    ''' <summary>
    ''' Document and focus map, refreshed on every click; the map receives the debug graphics and is
    ''' passed back when the watershed selection is restored.
    ''' </summary>
    Public m_pMxDoc As IMxDocument
    Public m_pMap As IMap 'ESRI.ArcGIS.Carto.IMap
    Public m_pEditor As IEditor
    Public m_pProgmgr As ApProgworkMgr
    Private m_sHelpTopic As String

    ''' <summary>
    ''' Field list read from config in FindLayersR, taken from the GAGEPARAMS node, or from
    ''' NSSFIELDS when that node is absent.
    ''' </summary>
    Private cApfields As ApFields

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs are handed to ComClass and become the COM identity of the command, so changing
    ''' them registers it as a different class.
    ''' </summary>
    Public Const ClassId As String = "058269ea-a725-4a66-8e0c-9da3addb18f6"
    Public Const InterfaceId As String = "1accb1e6-b24d-480d-b9fb-8c7ca315acb8"
    Public Const EventsId As String = "fe6d5cd8-ff24-4bec-9362-67e05abe1124"
#End Region

    ''' <summary>
    ''' Host application set by OnCreate; OnClick dereferences it, so a click without it raises an
    ''' exception that OnClick's handler shows in a message box.
    ''' </summary>
    Private m_application As IApplication


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap command
    ''' category.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction(), System.Runtime.InteropServices.ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces in the format string are literal braces, so a GUID g yields the key
        ' HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Mirror of registration: removes the class from the ArcMap command category under the same
    ''' CLSID key.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Sets the category, caption, message, tooltip and name shown for the command; an exception is
    ''' only traced, so construction still succeeds with whatever was set before it.
    ''' </summary>
    Public Sub New()
        Try
            'base properties
            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Recalculate 1085 Slope" 'localizable text

            m_message = m_caption   'localizable text See docs for requirement details
            m_toolTip = "Recalculate 1085 Slope" 'localizable text
            m_name = Me.GetType.Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The command is enabled only when the hook is an ArcMap application; with a null hook nothing
    ''' is stored and m_enabled keeps its default.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        If Not (hook Is Nothing) Then
            m_application = CType(hook, IApplication)
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            Dim testEnabled As Boolean = m_enabled
        End If
    End Sub


    ''' <summary>
    ''' Entry point: checks the framework, makes sure the config XML is loaded, resolves layers,
    ''' then recalculates and shows any message left in sMsg.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim cApLayers As ApLayers
        Try
            m_pMxDoc = m_application.Document 'ThisDocument
            m_pMap = m_pMxDoc.FocusMap

            ' Stops silently when the framework reports it is not loaded.
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then
                Return
            End If


            ' Loads the config file only when it is not already loaded, so repeated clicks reuse
            ' the loaded configuration.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If

            ' Bit test on the debug level: a level of 3 gives 3 And 2 = 2 and writes the log line,
            ' while a level of 1 gives 0 and skips it.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1, True, "", Nothing)
            End If

            Dim iMsg As Integer

            ' Return code drives the branch below: 1 ends quietly, 0 proceeds to the
            ' recalculation, and any other value shows sMsg through the framework message helper.
            iMsg = FindLayersR(cApLayers, sMsg)

            Select Case iMsg
                Case 1
                    Return
                Case 0

                    iMsg = Slope1085ReCalc(cApLayers, sMsg)
                    ' Slope1085ReCalc overwrites sMsg only on "no features" or an exception. A
                    ' user cancel returns -1 without touching it, so nothing new is shown.
                    If sMsg <> "" Then
                        MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                    End If

                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1)
            End Select


        Catch ex As Exception
            ' Any exception escaping the steps above, including a missing application, ends up
            ' here as a plain message box.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)

        End Try
    End Sub

    ''' <summary> Find Layers recursively. </summary>
    ''' <param name="cApLayers"> [out] List of Ap Layers. </param>
    ''' <param name="sMsg">      [out] Exception Message. </param>
    ''' <returns> An Integer. </returns>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer


        ' Stays 0 unless FindApLayers or the exception handler sets another code.
        Dim iMsg As Integer = 0


        Dim pApLayer As ApLayer

        Dim cApLayerFields As ApFields
        Dim nodeLayerNames As XmlNode


        Dim iUseCustForm As Integer
        Dim pApProgMgr As ApProgworkMgr

        Try
            ' Progress manager that reads function parameters from the loaded config.
            pApProgMgr = ApConfigWork.apProgMgr
            'this will list the given node(s) and all under it

            nodeLayerNames = ApConfigWork.pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApFields[@TagName='GAGEPARAMS']", "", "")

            ' Fallback lookup when the config has no ApFields node tagged GAGEPARAMS.
            If nodeLayerNames Is Nothing Then
                nodeLayerNames = pApProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "NSSParams", "ApFields[@TagName='NSSFIELDS']", "", "")
            End If

            ' Stored in the class field rather than returned.
            cApfields = pApProgMgr.GetApFields(nodeLayerNames)

            '--------------------
            cApLayers = New ApLayers
            pApLayer = cApLayers.Create("Watershed", True, ApLayer.ApLayerType.FeatureClassLayer, ApLayer.ApLayerCreation.ACCESSLayer, cApLayerFields, esriGeometryType.esriGeometryPolygon)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            '--need this one check/create/get 
            cApLayers = New ApLayers
            ' The collection is replaced here, so only the entries added from this point on are
            ' searched: the Watershed polygon layer, LongestFlowPath3D polyline, Slp1085Point
            ' point and RawDEM raster.
            pApLayer = cApLayers.Create("Watershed", True, ApLayer.ApLayerType.FeatureClassLayer, ApLayer.ApLayerCreation.ACCESSLayer, Nothing, esriGeometryType.esriGeometryPolygon)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            'need this for check/get - NO Create
            pApLayer = cApLayers.Create("LongestFlowPath3D", True, ApLayer.ApLayerType.FeatureClassLayer, ApLayer.ApLayerCreation.ACCESSLayer, Nothing, esriGeometryType.esriGeometryPolyline)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            'need this for check/get - NO Create
            pApLayer = cApLayers.Create("Slp1085Point", True, ApLayer.ApLayerType.FeatureClassLayer, ApLayer.ApLayerCreation.ACCESSLayer, Nothing, esriGeometryType.esriGeometryPoint)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            ' The DEM raster supplies the unit conversion, and elevations when the fallback path
            ' samples it.
            pApLayer = cApLayers.Create("RawDEM", True, ApLayer.ApLayerType.RasterLayer)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Flags every entry as an input layer to be located rather than produced.
            For Each pApLayer In cApLayers.Values
                pApLayer.ForInput = True
            Next

            ' Resolves each tag against the config node and the map, filling the pLayer of each
            ' entry and sMsg; its return value becomes the code OnClick branches on.
            iMsg = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption,
                                0, iUseCustForm, 1, 5, 100, 60, 0.8, 1, Nothing, 1)
        Catch ex As Exception
            ' Exceptions become code 2, which OnClick's Case Else shows with the FindLayers
            ' prefix.
            iMsg = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return iMsg
    End Function


    ''' <summary>
    ''' Recalculates and stores slope values for each watershed and reports old and new values. It
    ''' returns -1 on cancel, empty layer or exception, and otherwise the default 0 of an unassigned
    ''' Integer function.
    ''' </summary>
    Private Function Slope1085ReCalc(ByRef cApLayers As ApLayers, Optional ByRef exMessage As String = "") As Integer

        Dim pFL_WatershedFC As IFeatureClass
        Dim pFCFLP3D As IFeatureClass

        Dim pFLSlopePointFC As IFeatureClass
        Dim pFLRaster As IRaster
        Dim pFLRasterLayer As IRasterLayer

        Dim pSelectedWatersheds As ISelectionSet
        Dim pFLWatershedLayer As IFeatureLayer = Nothing
        Dim pFCursor As IFeatureCursor = Nothing
        Dim pFeatureWatershed As IFeature
        Dim pPApLayer As ApLayer
        Dim Cursor As MouseCursor = Nothing

        Dim lOutID As Long
        Dim sPnt10Fname As String
        Dim sPnt85Fname As String
        Dim dR10 As Double
        Dim dR85 As Double
        Dim bRight As Boolean
        Dim dfromCurve As Double
        Dim sMapTip As String
        Dim vMeasure As Object
        Dim pFeature As IFeature
        Dim sReportMsg As String
        Dim iCount As Integer
        Dim lMsg As Long
        Dim dHLength As Double
        Dim pPoint10 As IPoint
        Dim pPoint85 As IPoint
        Dim dSlope1085 As Double

        Dim dUnitVF As Double
        Dim dFinalZunitF As Double

        Try

            ' Tag names must match those added in FindLayersR, or the lookup yields no layer.
            pPApLayer = cApLayers.GetApLayerByTagName("Watershed")

            pFLWatershedLayer = pPApLayer.pLayer

            pFL_WatershedFC = pFLWatershedLayer.FeatureClass

            '------
            pFLSlopePointFC = CType(cApLayers.GetApLayerByTagName("Slp1085Point").pLayer, IFeatureLayer).FeatureClass
            pFCFLP3D = CType(cApLayers.GetApLayerByTagName("LongestFlowPath3D").pLayer, IFeatureLayer).FeatureClass
            pFLRasterLayer = cApLayers.GetApLayerByTagName("RawDEM").pLayer
            ' When the raster is Nothing, both conversion factors fall back to 1 below.
            pFLRaster = pFLRasterLayer.Raster

            pFL_WatershedFC = pFLWatershedLayer.FeatureClass

            ' Captured before processing: it chooses which watersheds are visited and is what
            ' Finally restores.
            pSelectedWatersheds = CType(pFLWatershedLayer, IFeatureSelection).SelectionSet

            Dim sLayerName As String

            sLayerName = pPApLayer.Name

            ' lMsg holds the selected count, or the whole feature count when nothing is selected.
            ' Zero features returns -1 with a message, and cancel returns -1 without one.
            lMsg = pSelectedWatersheds.Count
            If lMsg = 0 Then
                lMsg = pFL_WatershedFC.FeatureCount(Nothing)
                If lMsg > 0 Then
                    If MsgBox("No features are selected in layer " & sLayerName & "." & vbCrLf & _
                        "The 1085 slope will be recalculated for all features.", _
                        MsgBoxStyle.OkCancel, m_caption) = MsgBoxResult.Ok Then
                        ' Non-recycling cursor, so each returned feature is a separate object that
                        ' can be stored while iterating.
                        pFCursor = pFL_WatershedFC.Search(Nothing, False)
                    Else
                        Return -1
                    End If
                Else
                    'layer do not have features
                    exMessage = "No feature to process in layer: " & pPApLayer.Name & "."
                    Return -1

                End If

            Else
                pSelectedWatersheds.Search(Nothing, False, pFCursor)
            End If


            ' Always true here, since the zero-count cases already returned.
            If lMsg > 0 Then

                Dim pDM_WatershedTbl As IDataset = pFL_WatershedFC

                Dim pExtractParams As New WshpTools.ExtractParams
                ' dUnitVF scales Z into the *FT fields and dFinalZunitF scales raster cell values
                ' sampled by Identify.
                If Not pFLRaster Is Nothing Then
                    pExtractParams.GetDatasetLinearUnitConv(pFLRaster, "FT", dUnitVF, dFinalZunitF, "", "")
                Else
                    dUnitVF = 1
                    dFinalZunitF = 1
                End If

                pFeatureWatershed = pFCursor.NextFeature


                Dim pQFilter As IQueryFilter = New QueryFilterClass
                ' Each watershed gets either a recalculation or a report line naming what was
                ' missing. The one exception is a zero path distance, which adds nothing.
                While Not pFeatureWatershed Is Nothing
                    If Not Cursor Is Nothing Then
                        Cursor.SetCursor(2)
                    End If

                    ' Link key: the flow path and slope points carry this watershed's HydroID in
                    ' DRAINID, e.g. HydroID 57 gives the clause DRAINID=57.
                    lOutID = ApConfigWork.pApProgMgr.pUtils.GetHydroID(pFeatureWatershed, "HYDROID")

                    pQFilter.WhereClause = "DRAINID=" & CStr(lOutID)

                    Dim pFCFLP As IFeatureCursor = pFCFLP3D.Search(pQFilter, False)
                    ' Only the first matching flow path is used; the cursor is released at once so
                    ' it holds nothing open during the inner work.
                    pFeature = pFCFLP.NextFeature
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCFLP)

                    If Not pFeature Is Nothing Then

                        Dim pLFPCurve As IPolyline = pFeature.Shape

                        ' Same filter on the point class. The cursor is non-recycling because
                        ' pSlope10 and pSlope85 are kept after the cursor advances.
                        Dim pFCSlopes As IFeatureCursor = pFLSlopePointFC.Search(pQFilter, False)
                        Dim pFeatureSlope As IFeature = pFCSlopes.NextFeature
                        Dim pSlope10 As IFeature = Nothing
                        Dim pSlope85 As IFeature = Nothing

                        ' NAME is compared case-insensitively; if several points share a name, the
                        ' last one read wins.
                        While Not pFeatureSlope Is Nothing
                            sLayerName = ApConfigWork.pApProgMgr.pUtils.GetValue(pFeatureSlope, "NAME")
                            If UCase(sLayerName) = "10PNT" Then
                                pSlope10 = pFeatureSlope
                            ElseIf UCase(sLayerName) = "85PNT" Then
                                pSlope85 = pFeatureSlope
                            End If

                            pFeatureSlope = pFCSlopes.NextFeature()
                        End While
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCSlopes)

                        ' Both points are required; otherwise the watershed only gets a "no
                        ' associated 10 or/and 85 point" report line.
                        If Not pSlope10 Is Nothing And Not pSlope85 Is Nothing Then
                            pPoint10 = pSlope10.Shape
                            pPoint85 = pSlope85.Shape
                            ' At debug level above 1, the path and both points are drawn as map
                            ' graphics and the raw query results are shown in message boxes.
                            If ApConfigWork.pApProgMgr.GetProgDebug("", "") > 1 Then
                                ApConfigWork.pApProgMgr.pUtils.AddGraphicLine(pLFPCurve, m_pMap, 2, Nothing, 0, "line", False, 0, False)
                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pPoint10, m_pMap, 6, Nothing, 0, "pnt", False, 0, False)
                                ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pPoint85, m_pMap, 6, Nothing, 0, "pnt", False, 0, False)
                            End If
                            Dim p1085Point As IPoint = New Point
                            Dim p10Point As IPoint = New Point

                            ' asRatio=True makes dR10 and dR85 fractions of path length.
                            ' p1085Point receives the projection of the 10 point and p10Point that
                            ' of the 85 point, and the second call overwrites dfromCurve and
                            ' bRight.
                            pLFPCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint10, True, p1085Point, dR10, dfromCurve, bRight)
                            pLFPCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint85, True, p10Point, dR85, dfromCurve, bRight)
                            If ApConfigWork.pApProgMgr.GetProgDebug("", "") > 1 Then
                                MsgBox("dR10=" & dR10 & ", dr85=" & dR85 & vbCrLf &
                                       "dfromcurve=" & dfromCurve & ", bRightSide=")
                                MsgBox(p1085Point.X & ", " & p1085Point.Y & p1085Point.Z & vbCrLf &
                                       p10Point.X & ", " & p10Point.Y & ", " & p10Point.Z)
                            End If
                            ' Fallback: the stored points are used as they are, and their Z is
                            ' replaced by the DEM cell value under each point when one is found.
                            If p1085Point Is Nothing Or p10Point Is Nothing Then
                                p1085Point = pPoint10
                                p10Point = pPoint85

                                If Not pFLRaster Is Nothing Then

                                    Dim ipArray As IArray
                                    Dim pRasterIdObj As IRasterIdentifyObj

                                    ' Identify returns identify objects for the raster layer. Only
                                    ' a numeric MapTip from the first element is used, scaled by
                                    ' dFinalZunitF; otherwise Z stays unchanged.
                                    ipArray = CType(pFLRasterLayer, IIdentify).Identify(p1085Point)
                                    If Not ipArray Is Nothing Then
                                        If ipArray.Count > 0 Then
                                            pRasterIdObj = CType(ipArray.Element(0), IRasterIdentifyObj)
                                            If Not pRasterIdObj Is Nothing Then
                                                sMapTip = pRasterIdObj.MapTip
                                                If IsNumeric(sMapTip) Then
                                                    p1085Point.Z = CDbl(sMapTip) * dFinalZunitF
                                                End If
                                            End If
                                        End If
                                    End If

                                    ipArray = CType(pFLRasterLayer, IIdentify).Identify(p10Point)
                                    If Not ipArray Is Nothing Then
                                        If ipArray.Count > 0 Then
                                            pRasterIdObj = CType(ipArray.Element(0), IRasterIdentifyObj)
                                            If Not pRasterIdObj Is Nothing Then
                                                sMapTip = pRasterIdObj.MapTip
                                                If IsNumeric(sMapTip) Then
                                                    p10Point.Z = CDbl(sMapTip) * dFinalZunitF
                                                End If
                                            End If
                                        End If
                                    End If

                                End If
                            End If


                            Dim dR1085 As Double

                            ' Distance along the path between the two projections, e.g. length
                            ' 10000 with dR10=0.10 and dR85=0.85 gives 10000*0.75 = 7500; Abs
                            ' keeps it positive if the points are reversed.
                            dR1085 = System.Math.Abs(pLFPCurve.Length * (dR85 - dR10))


                            ' A zero distance would divide by zero, so the watershed is skipped
                            ' without a report line.
                            If dR1085 > 0 Then
                                iCount += 1
                                ' Rise over run, e.g. Z values 100 and 250 over 7500 give
                                ' (250-100)/7500 = 0.02, and the FM fields store 0.02*5280 =
                                ' 105.6.
                                dSlope1085 = (p10Point.Z - p1085Point.Z) / dR1085
                                'add report in repostFormat 
                                If iCount = 1 Then
                                    sReportMsg = "ReportFormat: [FieldName=OldValue,NewValue:FieldName=OldValue,NewValue etc]" & vbCrLf &
                                                CStr(iCount) & ". Layer " & pFL_WatershedFC.AliasName & " HydroID=" & ApConfigWork.pApProgMgr.pUtils.GetHydroID(pFeatureWatershed, "HYDROID") & vbCrLf

                                Else
                                    sReportMsg = sReportMsg & vbCrLf & CStr(iCount) & ". Layer " & pFL_WatershedFC.AliasName & " HydroID=" & ApConfigWork.pApProgMgr.pUtils.GetHydroID(pFeatureWatershed, "HYDROID") & vbCrLf
                                End If

                                ' Each pair is written as old,new: the current field value is read
                                ' before SetValue overwrites it.
                                sReportMsg = sReportMsg &
                              "SLP1085 =" & ApConfigWork.pApProgMgr.pUtils.GetValue(pFeatureWatershed, "SLP1085") & "," & dSlope1085 &
                                " : SLP1085FM=" & ApConfigWork.pApProgMgr.pUtils.GetValue(pFeatureWatershed, "SLP1085FM") & ", " & (dSlope1085 * 5280)
                                ' Store writes each watershed immediately, inside the loop.
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeatureWatershed, "SLP1085", dSlope1085)
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeatureWatershed, "SLP1085FM", (dSlope1085 * 5280))
                                pFeatureWatershed.Store()

                                sReportMsg = sReportMsg & vbCrLf & "Layer " & pFLSlopePointFC.AliasName
                                sReportMsg = sReportMsg & vbCrLf & "ELEV10 =" & ApConfigWork.pApProgMgr.pUtils.GetValue(pSlope10, "ELEV") & "," & p1085Point.Z &
                                    " : ELEV85=" & ApConfigWork.pApProgMgr.pUtils.GetValue(pSlope85, "ELEV") & ", " & p10Point.Z
                                ' The two points are moved onto their projections on the path, and
                                ' their ELEV is set to the new Z values.
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pSlope10, "ELEV", p1085Point.Z)
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pSlope85, "ELEV", p10Point.Z)
                                pSlope10.Shape = p1085Point
                                pSlope85.Shape = p10Point
                                pSlope10.Store()
                                pSlope85.Store()

                                sReportMsg = sReportMsg & vbCrLf & "Layer " & pFCFLP3D.AliasName
                                sReportMsg = sReportMsg & vbCrLf & "ELEV10=" & ApConfigWork.pApProgMgr.pUtils.GetValue(pFeature, "ELEV10") & "," & p1085Point.Z &
                                    ":ELEV85=" & ApConfigWork.pApProgMgr.pUtils.GetValue(pFeature, "ELEV85") & ", " & p10Point.Z
                                sReportMsg = sReportMsg & vbCrLf & "ELEV10FT=" & ApConfigWork.pApProgMgr.pUtils.GetValue(pFeature, "ELEV10FT") & "," & (p1085Point.Z * dUnitVF) &
                                    ":ELEV85FT=" & ApConfigWork.pApProgMgr.pUtils.GetValue(pFeature, "ELEV85FT") & ", " & (p10Point.Z * dUnitVF)
                                sReportMsg = sReportMsg & vbCrLf & "SLP1085=" & ApConfigWork.pApProgMgr.pUtils.GetValue(pFeature, "SLP1085") & "," & dSlope1085 &
                                    ":SLP1085FM=" & ApConfigWork.pApProgMgr.pUtils.GetValue(pFeature, "SLP1085FM") & ", " & dSlope1085 * 5280

                                ' The flow path gets the same elevations, the *FT copies
                                ' multiplied by dUnitVF, and the same slope as the watershed.
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeature, "ELEV10", p1085Point.Z)
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeature, "ELEV85", p10Point.Z)
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeature, "ELEV10FT", (p1085Point.Z * dUnitVF))
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeature, "ELEV85FT", (p10Point.Z * dUnitVF))

                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeature, "SLP1085", dSlope1085)
                                ApConfigWork.pApProgMgr.pUtils.SetValue(pFeature, "SLP1085FM", (dSlope1085 * 5280))
                                pFeature.Store()
                            End If


                        Else
                            ' This report entry is counted in iCount, so the header logic and
                            ' numbering stay consistent across all three outcomes.
                            iCount += 1

                            If iCount = 1 Then
                                sReportMsg = "ReportFormat: [FieldName=OldValue,NewValue:FieldName=OldValue,NewValue etc]" & vbCrLf

                            End If
                            sReportMsg = sReportMsg & vbCrLf & CStr(iCount) & ". Layer " & pFL_WatershedFC.AliasName & " " & pFL_WatershedFC.OIDFieldName & "=" & pFeatureWatershed.OID & " HydroID=" &
                                        ApConfigWork.pApProgMgr.pUtils.GetHydroID(pFeatureWatershed, "HYDROID") & ". No associated 10 or/and 85 point features found with DrainID=" & ApConfigWork.pApProgMgr.pUtils.GetHydroID(pFeatureWatershed, "HYDROID") & vbCrLf


                        End If
                    Else
                        ' No flow path shares this DRAINID; only a report line is added.
                        iCount += 1

                        If iCount = 1 Then
                            sReportMsg = "ReportFormat: [FieldName=OldValue,NewValue:FieldName=OldValue,NewValue etc]" & vbCrLf

                        End If
                        sReportMsg = sReportMsg & vbCrLf & CStr(iCount) & ". Layer " & pFL_WatershedFC.AliasName & " " & pFL_WatershedFC.OIDFieldName & "=" & pFeatureWatershed.OID & " HydroID=" &
                                    ApConfigWork.pApProgMgr.pUtils.GetHydroID(pFeatureWatershed, "HYDROID") & ". No associated Longest Flow Path feature found with DrainID=" & ApConfigWork.pApProgMgr.pUtils.GetHydroID(pFeatureWatershed, "HYDROID") & vbCrLf


                    End If

                    ' Advance last, after all edits to the current watershed are stored.
                    pFeatureWatershed = pFCursor.NextFeature()
                End While

            End If

            ' Shown after the loop whatever the outcomes; if every watershed was skipped for zero
            ' distance, the log has no content.
            If MsgBox("Recalculate 1085 Slope successfully completed. " & vbCrLf &
                                "Would you like to see the log? ", MsgBoxStyle.YesNo, m_caption) = MsgBoxResult.Yes Then

                ApConfigWork.pApProgMgr.pUtils.ShowMsgBox(sReportMsg, m_caption, Nothing, 1)

            End If

        Catch ex As Exception
            ' Full exception text goes back to OnClick, which shows it because it is non-empty.
            exMessage = "Detailed Error Message: " & ex.ToString()
            Slope1085ReCalc = -1
        Finally
            ' The watershed cursor is released here, so it is freed on success, on an early Return
            ' and on an exception alike.
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            ' The saved selection is passed back to ReApplySelection only when something had been
            ' selected.
            If Not pSelectedWatersheds Is Nothing Then

                If pSelectedWatersheds.Count > 0 Then
                    ReApplySelection(pFLWatershedLayer, pSelectedWatersheds, m_pMap, True)
                End If
            End If
        End Try

    End Function


End Class
