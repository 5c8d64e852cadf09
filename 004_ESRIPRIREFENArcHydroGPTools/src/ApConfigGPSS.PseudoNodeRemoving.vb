' Removes pseudo nodes from a stream network by walking upstream from each outlet line and merging
' every chain of lines joined end to end through a single inflow into one feature of a separate
' output class. PseudoNodeRemoving creates the empty output, maps the attribute fields, opens an
' edit session and starts a walk from each line whose upstream-trace field is negative.
' RemovingPseudoNodeUpstream recurses through the inflows and shares the visited-OID list, the
' processed and merged counters and exMessage with its caller. Arc Hydro tools then rebuild the
' node, ID and next-downstream attributes on the output, and the stream-without-pseudo-node layer
' is pointed at the result.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Display

Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports System.Math

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.LayerFields
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools

Partial Public Class ApConfigGPSS
    Inherits ApConfigGP

#Region "Remove assetments"
    Public Class VPoints
        Public lPoints As New List(Of VPoint)
        Public ZProfile As IPolyline
        Public OutPolyline As IPolyline
        Public HID As Integer
        Public OIDPolyline As Integer
        Public Area As Double
        Public AreaModified As Double
        Public AreaPoly As Double
        Public OutPointCount As Integer
        Public zMax As Double


    End Class

    Public Class VPoint
        Public index As Integer
        Public CanDelete As Boolean
        Public IsDeleted As Boolean
        Public AreaDelta As Double
        Public AreaAbs As Double
        Public AccArea0 As Double
        Public AccArea1 As Double
        Public MZ As Double
        Public MY As Double
    End Class

#End Region

    Public Enum PatchProcessingType
        MultipleUnits = 0
        SingleUnitWithVolume = 1
        SingleUnitWithRadius = 2
    End Enum

    ''' <summary>
    ''' Members without explicit values count on from -1, so Success is 0, Warning 1 and
    ''' LayerNotFound 4. PseudoNodeRemoving returns Success (0) on its early exits and SystemErr
    ''' when a failure comes before any line is processed.
    ''' </summary>
    Public Enum EnumReturns
        'base returns

        SystemErr = -1
        Success 'everything is fine
        Warning
        MapIsNothing
        ConfigNodeNotFound
        LayerNotFound
        StopProcessing = 1001
        HucUnitNotFound = 1002

    End Enum


    ''' <summary>
    ''' Returns the number of lines processed, 0 from the early exits that report through messages,
    ''' or the negated count after an unexpected exception. The count covers outlets plus every
    ''' upstream line the recursion reaches, because fl is passed on as iProcessed. nLines receives
    ''' the input feature count and iMerged the number of merges. TraceFldOnDownStream names the
    ''' field holding a line's own ID, and TraceFldOnUpStream names the field pointing at the next
    ''' line downstream.
    ''' </summary>
    Public Shared Function PseudoNodeRemoving(ByRef cApLayers As ApLayers, _
                                        pFlowSplitMgr As ApFlowSplitMgr, _
                           ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                           ByRef messages As IGPMessages, _
                           ByRef nLines As Integer, _
                           ByRef iMerged As Integer, _
                           ByRef exMessage As String, _
                           Optional debugLevel As Integer = 0, _
                           Optional TraceFldOnDownStream As String = "HYDROID", _
                           Optional ByVal TraceFldOnUpStream As String = "NEXTDOWNID") As Integer

        ' Assigning the function name sets the value that the early 'Return PseudoNodeRemoving'
        ' exits return, which is Success (0), not the count kept in fl.
        PseudoNodeRemoving = EnumReturns.Success
        Dim fl As Integer = 0
        Dim gpUtil As IGPUtilities2 = New GPUtilitiesClass
        Dim gp As ESRI.ArcGIS.Geoprocessing.IGeoProcessor2 = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass
        ' These geoprocessor settings are saved here and restored in Finally, because they are
        ' changed just below for the tool calls.
        Dim AddOutputsToMapOrg As Boolean = gp.AddOutputsToMap
        Dim OverwriteOutputOrg As Boolean = gp.OverwriteOutput

        Dim iPr As ESRI.ArcGIS.esriSystem.IStepProgressor

        Dim pArgArr As IVariantArray
        Dim pApLayer As ApLayer
        Dim pFClass As IFeatureClass
        gp.AddOutputsToMap = False
        gp.OverwriteOutput = True
        If Not trackcancel Is Nothing Then
            ' The cast to IStepProgressor is tried inside Try. If trackcancel does not implement
            ' that interface, iPr stays Nothing and no progress is shown.
            Try
                iPr = trackcancel
            Catch
            End Try
        End If
        Try
            pApLayer = cApLayers.GetApLayerByTagName(LN_STREAM)
            pFClass = CType(pApLayer.pLayer, IFeatureLayer).FeatureClass

            Dim pFCSO As IFeatureClass
            pApLayer = cApLayers.GetApLayerByTagName(LN_StreamWithoutPseudoNode)
            messages.AddMessage(pApLayer.FullDataPathFC)
            Dim flname As String = pFClass.AliasName & "_0"
            pArgArr = New VarArray
            pArgArr.Add(pFClass)
            pArgArr.Add(flname)
            ' An OID < 0 filter selects no rows, so copying this layer creates an empty feature
            ' class with the input's schema at the output path.
            pArgArr.Add(pFClass.OIDFieldName & " < 0")
            gp.Execute("MakeFeatureLayer_management", pArgArr, Nothing)

            pArgArr = New VarArray
            pArgArr.Add(flname)
            pArgArr.Add(pApLayer.FullDataPathFC)
            gp.Execute("CopyFeatures_management", pArgArr, trackcancel)


            pFCSO = gpUtil.OpenFeatureClassFromString(pApLayer.FullDataPathFC)
            nLines = pFClass.FeatureCount(Nothing)
            Dim jj As Integer = 1
            Dim iStep As Integer = 100

            ' jj becomes the iMod interval at which the recursion checks for cancellation and
            ' updates the message. For example, 2540 lines give 2540/100 = 25.4, rounded to 25;
            ' 500 lines give 50; 100 or fewer give 1. If no progressor exists, jj stays 1 and the
            ' check runs after every processed line.
            If Not iPr Is Nothing Then
                If nLines > 1000 Then
                    jj = nLines / 100
                    iStep = 100
                ElseIf nLines > 100 Then
                    jj = nLines / 10
                    iStep = 10
                Else
                    iStep = nLines
                    jj = 1
                End If

                iPr.MinRange = 0
                iPr.MaxRange = iStep
                iPr.StepValue = 1
                iPr.Message = "Removing pseudo nodes on " & pFClass.AliasName

                iPr.Position = 0
                iPr.Show()

            End If

            ' Empty or missing names fall back to the NextDownID constant and HYDROID. The
            ' fallback fields are checked against the schema further down.
            If TraceFldOnUpStream = "" OrElse pFClass.Fields.FindField(TraceFldOnUpStream) < 0 Then
                TraceFldOnUpStream = FN_NEXTDOWNID
            End If
            If TraceFldOnDownStream = "" OrElse pFClass.Fields.FindField(TraceFldOnDownStream) < 0 Then
                TraceFldOnDownStream = "HYDROID"
            End If

            Dim cApFields As New ApFields
            Dim i As Integer

            ' Builds the attribute map used for every copy. Geometry, OID and length fields are
            ' skipped because they are not written through Value. Each remaining field keeps its
            ' source index in index and its position in the output class in FieldWidth.
            For i = 0 To pFClass.Fields.FieldCount - 1
                Dim pFieldt As esriFieldType
                Dim pField As IField = pFClass.Fields.Field(i)
                pFieldt = pField.Type
                If pFieldt <> esriFieldType.esriFieldTypeGeometry _
                    AndAlso pFieldt <> esriFieldType.esriFieldTypeGeometry _
                    AndAlso pFieldt <> esriFieldType.esriFieldTypeOID _
                    AndAlso (pFClass.LengthField Is Nothing OrElse pField.Name <> pFClass.LengthField.Name) Then
                    Dim AF As New ApField
                    AF.Name = pField.Name
                    AF.index = i
                    AF.FieldWidth = pFCSO.Fields.FindField(pField.Name)
                    cApFields.Add(AF, AF.Name)
                End If
            Next
            Dim iFldHID As Integer = pFClass.Fields.FindField(TraceFldOnDownStream)

            ' Both field checks run only when messages is available, and they exit with Success
            ' (0) after reporting. A field found at index 0 also fails the <= 0 test.
            If iFldHID <= 0 AndAlso Not messages Is Nothing Then
                exMessage = "Required field: " & TraceFldOnDownStream & " is not found in " & pFClass.AliasName
                messages.AddMessage(exMessage)
                Return PseudoNodeRemoving
            End If

            If pFClass.Fields.FindField(TraceFldOnUpStream) < 0 AndAlso Not messages Is Nothing Then
                exMessage = "Required field: " & TraceFldOnUpStream & " is not found in " & pFClass.AliasName
                messages.AddMessage(exMessage)
                Return PseudoNodeRemoving
            End If
            ' Every feature created or stored below, including the merged shapes, is written
            ' inside this edit session on the output class.
            gpUtil.SetupEditSession(pFCSO)
            Dim qf As IQueryFilter = New QueryFilter
            ' A negative downstream pointer means no line lies below, so each feature matched here
            ' is an outlet and the start of one upstream walk.
            qf.WhereClause = TraceFldOnUpStream & "< 0"
            Dim pCursor As IFeatureCursor = pFClass.Search(qf, False)
            Dim pFeature As IFeature

            ' lOIDs holds the OIDs of input lines already copied or merged. The recursion skips
            ' them, so a line reached by more than one path is used once.
            Dim lOIDs As New List(Of Integer)
            pFeature = pCursor.NextFeature
            Dim pPolyl As IPolyline
            Dim pFeatureAdded As IFeature

            While Not pFeature Is Nothing
                Try
                    fl = fl + 1
                    pPolyl = pFeature.ShapeCopy
                    If Not pPolyl Is Nothing Then


                        ' Bit 4 of debugLevel draws each outlet on the map as a blue graphic, and
                        ' bit 8 below writes one log line per feature.
                        If (debugLevel And 4) = 4 AndAlso Not pApProgMgr Is Nothing AndAlso Not pApProgMgr.pMap Is Nothing Then
                            Dim pColor As IRgbColor = New RgbColor
                            pColor.Blue = 255
                            pColor.Red = 10
                            pColor.Green = 10
                            pApProgMgr.pUtils.AddGraphicLine(pPolyl, pApProgMgr.pMap, 2, pColor, esriSimpleLineStyle.esriSLSSolid, "line", False, 0, False)
                        End If
                        lOIDs.Add(pFeature.OID)
                        Dim iHID As Integer = pFeature.Value(iFldHID)

                        'add new feature
                        pFeatureAdded = pFCSO.CreateFeature
                        Dim pa As ApField
                        For Each pa In cApFields.Values
                            ' The outlet is copied with all mapped attributes, and FEATUREID gets
                            ' its own ID from the downstream-trace field. Upstream lines merged
                            ' into it later leave this FEATUREID unchanged.
                            pFeatureAdded.Value(pa.FieldWidth) = pFeature.Value(pa.index)
                        Next
                        pApProgMgr.pUtils.SetValue(pFeatureAdded, "FEATUREID", iHID)
                        pFeatureAdded.Shape = pFeature.ShapeCopy
                        pFeatureAdded.Store()

                        If (debugLevel And 8) = 8 Then
                            ApConfig.Write2Log(fl & "," & pFeature.OID & ": HydroID,NextDownID=" & iHID & ", " & pApProgMgr.pUtils.GetValue(pFeature, TraceFldOnUpStream), False, -1, True, "", Nothing)
                        End If
                        ' The recursion extends the new feature upstream, passing fl as iProcessed
                        ' and jj as iMod. Its return value is not used here, so a loop error it
                        ' reports through messages does not stop the remaining outlets.
                        RemovingPseudoNodeUpstream( _
                                      pFeatureAdded, _
                                             iHID, _
                                             pFClass, _
                                             pFCSO, _
                                       pFlowSplitMgr, _
                                             cApFields, _
                                             iFldHID, _
                                             nLines, _
                                             fl, _
                                             iMerged, _
                                             lOIDs, _
                                                 jj, _
                                            trackcancel, iPr, messages, exMessage, debugLevel, TraceFldOnDownStream, TraceFldOnUpStream)
                        ' The recursion reports cancellation only through exMessage. It is shown
                        ' as a warning, and no further outlets are processed.
                        Dim bCancelled As Boolean = (exMessage = "Operation cancelled by the user!")
                        ' bCancelled is read before exMessage is cleared here. After a
                        ' cancellation the function returns Success (0), and Finally still
                        ' restores the settings and cleans up the edit session.
                        If exMessage <> "" AndAlso Not messages Is Nothing Then

                            messages.AddWarning(exMessage)
                            exMessage = ""
                        End If
                        If bCancelled Then Return PseudoNodeRemoving
                    Else

                        ' A null-shaped outlet ends the whole run with Success (0) when messages
                        ' is available. Without messages, the outlet is skipped and the next one
                        ' is read.
                        If Not messages Is Nothing Then
                            messages.AddMessage("Feature has null shape.  pFeature.OID=" & pFeature.OID & " in layer " & pFClass.AliasName)
                            Return PseudoNodeRemoving
                        End If
                    End If
                Catch ex As Exception
                    ' An exception from this outlet, or one rethrown by the recursion, is reported
                    ' as error -576 and ends the run. When messages is Nothing, the loop moves on
                    ' to the next outlet.
                    If Not messages Is Nothing Then
                        messages.AddError(-576, ex.ToString)
                        Return PseudoNodeRemoving
                    End If
                End Try
                pFeature = pCursor.NextFeature
            End While

            ' The tools run in order on the output: node IDs are regenerated from the merged
            ' geometry, HydroIDs are reassigned with overwrite, and next-downstream links are
            ' recomputed, each step using attributes set by the one before. FEATUREID keeps the
            ' input IDs written during the walk.
            Try
                pArgArr = New VarArray
                pArgArr.Add(pApLayer.FullDataPathFC)
                gp.Execute("GenerateFNodeTNode_archydro", pArgArr, trackcancel)

                pArgArr = New VarArray
                pArgArr.Add(pApLayer.FullDataPathFC)
                pArgArr.Add("OVERWRITE_YES")
                gp.Execute("AssignHydroID_archydro", pArgArr, trackcancel)

                pArgArr = New VarArray
                pArgArr.Add(pApLayer.FullDataPathFC)
                gp.Execute("FindNextDownstreamLine_archydro", pArgArr, trackcancel)

            Catch ex As Exception
                ' A failure here exits with Success (0) after reporting error -623, and the layer
                ' is not repointed.
                If Not messages Is Nothing Then
                    messages.AddError(-623, ex.ToString)
                    Exit Function
                End If

            End Try


            ' pApLayer still refers to the stream-without-pseudo-node layer, which now wraps the
            ' output class for later steps.
            Dim pFLayer As IFeatureLayer = New FeatureLayer
            pFLayer.FeatureClass = pFCSO
            pApLayer.pLayer = pFLayer

        Catch ex As Exception
            ' fl is negated to signal failure while keeping the count of lines processed before
            ' it. A failure before any line gives 0, which is replaced by SystemErr (-1).
            fl = fl * (-1)
            If fl = 0 Then fl = EnumReturns.SystemErr

            If Not messages Is Nothing Then
                messages.AddError(-568, "PseudoNodeRemoving: " & ex.ToString)
            End If
        Finally
            If Not iPr Is Nothing Then
                iPr.Hide()
            End If
            If Not gp Is Nothing Then
                gp.AddOutputsToMap = AddOutputsToMapOrg
                gp.OverwriteOutput = OverwriteOutputOrg
            End If
            If Not gpUtil Is Nothing Then
                gpUtil.CleanupEditSession(False)
            End If
            ' Forcing collection and finalizers helps release the COM wrappers for the cursors and
            ' features created during the walk.
            GC.Collect()
            GC.WaitForPendingFinalizers()

        End Try

        ' Reached on normal completion and after the outer Catch. The early Return statements
        ' bypass it and return Success (0).
        Return fl

    End Function

    ''' <summary>
    ''' Extends pFeatureCurrent upstream from the line whose ID is iHID. No unvisited inflow marks a
    ''' headwater, and nothing is done. A single inflow that is not a flow split is merged into
    ''' pFeatureCurrent, and the walk continues from it. A flow split, or two or more inflows, each
    ''' start a new output feature and a separate walk. Returns the inflows found, or Nothing after
    ''' a loop error or cancellation, and every caller passes that Nothing up. Exceptions are stored
    ''' in exMessage and rethrown.
    ''' </summary>
    Public Shared Function RemovingPseudoNodeUpstream( _
                               ByVal pFeatureCurrent As IFeature, _
                               ByVal iHID As Integer, _
                               ByRef pFCStream As IFeatureClass, _
                               ByRef pFCStreamOut As IFeatureClass, _
                               ByVal pFlowSplitMgr As ApFlowSplitMgr, _
                               ByRef cApFields As ApFields, _
                               ByVal iFldHID As Integer, _
                               ByRef iLines As Integer, _
                               ByRef iProcessed As Integer, _
                               ByRef iMerged As Integer, _
                               ByRef lOIDs As List(Of Integer), _
                               ByVal iMod As Integer, _
                               ByRef trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                               ByRef pStepPro As ESRI.ArcGIS.esriSystem.IStepProgressor, _
                               ByRef messages As IGPMessages, _
                               ByRef exMessage As String, _
                               ByVal debugLevel As Integer, _
                               Optional ByVal TraceFldOnDownStream As String = "HYDROID", _
                               Optional ByVal TraceFldOnUpStream As String = "NEXTDOWNID" _
                               ) As List(Of IFeature)
        Dim pFeatureList As New List(Of IFeature)
        Dim pCursor As IFeatureCursor
        Try
            Dim qf As IQueryFilter = New QueryFilter
            ' The ID is concatenated as a number, so with the default field and iHID = 57 the
            ' filter reads NEXTDOWNID=57.
            qf.WhereClause = TraceFldOnUpStream & "=" & iHID
            pCursor = pFCStream.Search(qf, False)
            Dim pFeature As IFeature
            pFeature = pCursor.NextFeature
            While Not pFeature Is Nothing
                ' Visited lines are skipped, so a line already copied or merged is never taken
                ' again as an inflow.
                If Not lOIDs.Contains(pFeature.OID) Then
                    pFeatureList.Add(pFeature)
                End If
                pFeature = pCursor.NextFeature
            End While
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            Dim iCount As Integer = pFeatureList.Count
            ' Example: outlet A (ID 10) becomes output feature F with FEATUREID 10. If only B (ID
            ' 11) points to 10, B is merged into F, F's ID becomes 11 and iMerged becomes 1. If
            ' only C (ID 12) points to 11, C is merged too and iMerged becomes 2. If D and E both
            ' point to 12, each becomes its own output feature.
            If iCount = 1 Then
                pFeature = pFeatureList(0)

                Dim iHIDNextDown As Integer = pFeature.Value(iFldHID)
                ' A flow-split line is written as its own feature, so the split stays a node in
                ' the output. Its FEATUREID is its own ID.
                If Not pFlowSplitMgr Is Nothing AndAlso pFlowSplitMgr.FlowSplits.ContainsKey(iHIDNextDown) Then
                    Dim pFeature1 As IFeature = pFCStreamOut.CreateFeature()
                    'it is flow split
                    For Each pa As ApField In cApFields.Values
                        pFeature1.Value(pa.FieldWidth) = pFeature.Value(pa.index)
                    Next
                    pFeature1.Shape = pFeature.ShapeCopy
                    iHIDNextDown = pFeature.Value(iFldHID)
                    pApProgMgr.pUtils.SetValue(pFeature1, "FEATUREID", iHIDNextDown)
                    pFeature1.Store()
                    iProcessed = iProcessed + 1
                    If (debugLevel And 8) = 8 Then
                        ApConfig.Write2Log(iProcessed & "," & pFeature.OID & ": HydroID,NextDownID=" & iHIDNextDown & ", " & pApProgMgr.pUtils.GetValue(pFeature, TraceFldOnUpStream), False, -1, True, "", Nothing)
                    End If
                    lOIDs.Add(pFeature.OID)

                    If RemovingPseudoNodeUpstream(pFeature1, iHIDNextDown, _
                                               pFCStream, pFCStreamOut, _
                                               pFlowSplitMgr, cApFields, iFldHID, iLines, iProcessed, iMerged, _
                                               lOIDs, iMod, trackCancel, pStepPro, messages, exMessage, debugLevel, TraceFldOnDownStream, TraceFldOnUpStream) Is Nothing Then
                        Return Nothing
                    End If
                Else
                    'add a line to the same feature
                    'set lines through pseudo nodes as one feature
                    Dim pPolylineInsert As IPolyline = pFeature.ShapeCopy
                    ' A null-shaped single inflow is neither merged nor marked visited, and the
                    ' walk ends on this branch.
                    If Not pPolylineInsert Is Nothing Then
                        If (debugLevel And 4) = 4 AndAlso Not pApProgMgr Is Nothing AndAlso Not pApProgMgr.pMap Is Nothing Then
                            pApProgMgr.pUtils.AddGraphicLine(pPolylineInsert, pApProgMgr.pMap, 2, Nothing, esriSimpleLineStyle.esriSLSSolid, "line", False, 0, False)
                        End If

                        iHIDNextDown = pFeature.Value(iFldHID)
                        If (debugLevel And 8) = 8 Then
                            Dim str As String = iProcessed & "," & pFeature.OID & ": HydroID,NextDownID=" & iHIDNextDown & ", " & pApProgMgr.pUtils.GetValue(pFeature, TraceFldOnUpStream)
                            ApConfig.Write2Log(str, False, -1, True, "", Nothing)
                        End If

                        ' The upstream vertices are inserted at position 0 of the current shape,
                        ' so the merged polyline runs from the upstream start to the downstream
                        ' end. Simplify runs with IsKnownSimple reset, and if it fails the
                        ' unsimplified shape is kept.
                        Dim pPolylineUp As IPolyline = pFeatureCurrent.Shape

                        CType(pPolylineUp, IPointCollection).InsertPointCollection(0, pPolylineInsert)
                        Try
                            Dim pTopo As ITopologicalOperator2 = pPolylineUp
                            pTopo.IsKnownSimple = False
                            pTopo.Simplify()

                        Catch ex As Exception

                        End Try

                        ' The merged feature takes the ID of its most upstream piece, which is the
                        ' ID the next call searches with. FEATUREID keeps the ID of the
                        ' downstream-most line in the chain.
                        pFeatureCurrent.Value(iFldHID) = pFeature.Value(iFldHID)
                        iMerged = iMerged + 1

                        iProcessed = iProcessed + 1

                        lOIDs.Add(pFeature.OID)

                        pFeatureCurrent.Shape = pPolylineUp
                        pFeatureCurrent.Store()

                        If RemovingPseudoNodeUpstream(pFeatureCurrent, iHIDNextDown, pFCStream, pFCStreamOut, pFlowSplitMgr, cApFields, iFldHID, _
                                                      iLines, iProcessed, iMerged, lOIDs, iMod, trackCancel, pStepPro, messages, exMessage, debugLevel, TraceFldOnDownStream, TraceFldOnUpStream) Is Nothing Then
                            Return Nothing
                        End If
                    End If
                End If
            ElseIf iCount > 1 Then
                Dim pFeatureAdd As IFeature
                Dim pFeature1 As IFeature
                Dim pa As ApField
                For Each pFeature1 In pFeatureList
                    pFeatureAdd = pFCStreamOut.CreateFeature()
                    For Each pa In cApFields.Values
                        pFeatureAdd.Value(pa.FieldWidth) = pFeature1.Value(pa.index)
                    Next
                    pFeatureAdd.Shape = pFeature1.ShapeCopy
                    iHID = pFeature1.Value(iFldHID)
                    pApProgMgr.pUtils.SetValue(pFeatureAdd, "FEATUREID", iHID)
                    pFeatureAdd.Store()
                    iProcessed = iProcessed + 1
                    If (debugLevel And 8) = 8 Then
                        ApConfig.Write2Log(iProcessed & "," & pFeature1.OID & ": HydroID,NextDownID=" & iHID & ", " & pApProgMgr.pUtils.GetValue(pFeature1, TraceFldOnUpStream), False, -1, True, "", Nothing)
                    End If
                    lOIDs.Add(pFeature1.OID)
                    ' If any branch returns Nothing, the remaining branches in this list are not
                    ' walked.
                    If RemovingPseudoNodeUpstream(pFeatureAdd, iHID, pFCStream, pFCStreamOut, pFlowSplitMgr, cApFields, iFldHID, _
                                                  iLines, iProcessed, iMerged, lOIDs, iMod, trackCancel, pStepPro, messages, exMessage, debugLevel, TraceFldOnDownStream, TraceFldOnUpStream) Is Nothing Then
                        Return Nothing
                    End If
                Next

            End If

            ' When the processed count exceeds the number of input lines, the message treats it as
            ' a probable loop, and Nothing propagates up to the outlet loop.
            If iProcessed > iLines Then
                Dim msg As String = "Processing " & iProcessed & " of " & iLines & " lines. " & iMerged & " pseudo nodes removed" & vbCrLf & "Possible dead loop - e.g., NextDownID pointing to the current feature itself"
                messages.AddError(-3962, msg)
                pFeatureList = Nothing
                Return Nothing
            ElseIf iProcessed Mod iMod = 0 Then
                Dim msg As String = "Processing " & iProcessed & " of " & iLines & " lines. " & iMerged & " pseudo nodes removed"
                If Not trackCancel Is Nothing Then
                    If Not trackCancel.Continue Then
                        ' Cancellation is signalled only by this exact text, and
                        ' PseudoNodeRemoving compares against it, so the two must change together.
                        exMessage = "Operation cancelled by the user!"
                        pFeatureList = Nothing
                        Return pFeatureList
                    Else
                        If Not pStepPro Is Nothing Then
                            pStepPro.Message = msg
                            GC.Collect()
                            ' Collection runs in step with progress to free COM wrappers from the
                            ' per-level searches.
                            GC.WaitForPendingFinalizers()

                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            ' The exception is kept in exMessage and rethrown, so callers stop the walk.
            exMessage = ex.ToString
            Throw
        Finally
            ' pCursor is set to Nothing after the earlier release, so this only releases a cursor
            ' left open by an exception.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        ' Callers only test the returned list against Nothing.
        Return pFeatureList
    End Function

End Class
