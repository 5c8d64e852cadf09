' Builds group basins by dissolving catchment polygons on their GroupID, or on HydroID when every
' catchment has a null GroupID. It then deletes the group with a null key and runs the HydroID
' assignment tool on the result. Next it walks each group basin to set IsTerminal = 1 on one
' catchment and one sink point, picked from the preferential nodes that intersect the basin and
' the preferential links among those nodes. Geoprocessing tools run through one GeoProcessor whose
' AddOutputsToMap setting is restored in Finally. Catchment and sink point edits happen inside an
' edit session that is reopened after every 5000 basins.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApUtilsGen
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices.Marshal

Partial Public Class ArcHydroOp

  ''' <summary>
  ''' Returns a status string: the success text, the warning when no dissolve key is usable, the
  ''' geoprocessing error text, the cancellation text or the exception text. On every path except
  ''' success, exMessage carries the same text.
  ''' </summary>
  Public Shared Function GenerateGroupBasinOld(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String
    Dim fcatchment As IFeatureClass
    Dim pFCatchmentLayer As ApLayer
    Dim fGroupBasin As IFeatureClass
    Dim pGroupBasinLayer As ApLayer
    Dim pGroupBasinLayerX As IFeatureLayer
    Dim gpUtils As IGPUtilities2
    Dim pPrevProg As Boolean
    Dim pGrpBasinFeatCur As IFeatureCursor = Nothing
    Dim feedbackPnt As IFeatureCursor = Nothing
    Dim feedbackPnt2 As IFeatureCursor = Nothing
    Dim feedbackPnt3 As IFeatureCursor = Nothing
    Dim feedbackSinkPnt As IFeatureCursor = Nothing
    Dim fullySearched As Boolean
    Dim progressor As IStepProgressor
    ' Counts the group basins handled since the last edit session restart.
    Dim HydroIDPreFn As Long
    ' Read as the match count after each GDBHelper.SpatialQuery call; its value picks the branch
    ' taken for a basin.
    Dim noEntriesFN As Long
    Dim apUtils As New ApFramework.ApUtilsGen
    Dim gp As GeoProcessor = New GeoProcessor

    Try
      gpUtils = New GPUtilities
      ' Kept so that Finally can put the caller's AddOutputsToMap setting back.
      pPrevProg = gp.AddOutputsToMap
      Dim fieldName As String
      Dim fDownCat As IFeature
      Dim pCatFeature As IFeature
      Dim pFeatureSinkPnt As IFeature
      Dim pFeature As IFeature

      ' Layers are found by tag. UpdateFieldsIndex refreshes the ApField index values that every
      ' later Value(...) read and write depends on.
      pFCatchmentLayer = apLayers.GetApLayerByTagName("Catchment")
      fcatchment = CType(pFCatchmentLayer.pLayer, IFeatureLayer).FeatureClass
      pFCatchmentLayer.Fields.UpdateFieldsIndex(CType(fcatchment, ITable))

      Dim catchmentHydroIDField As ApField
      catchmentHydroIDField = pFCatchmentLayer.Fields.GetApFieldByTagName("HYDROID")
      Dim catchmentGrpIDField As ApField
      catchmentGrpIDField = pFCatchmentLayer.Fields.GetApFieldByTagName("GROUPID")
      Dim catchmentIsTerminal As ApField
      catchmentIsTerminal = pFCatchmentLayer.Fields.GetApFieldByTagName("ISTERMINAL")

      Dim fSinkPoint As IFeatureClass
      Dim pSinkPointLayer As ApLayer
      pSinkPointLayer = apLayers.GetApLayerByTagName("SinkPoint")
      fSinkPoint = CType(pSinkPointLayer.pLayer, IFeatureLayer).FeatureClass
      pSinkPointLayer.Fields.UpdateFieldsIndex(CType(fSinkPoint, ITable))
      Dim sinkPointHydroIDField As ApField
      sinkPointHydroIDField = pSinkPointLayer.Fields.GetApFieldByTagName("HYDROID")

      Dim sinkPointIsTerminal As ApField
      sinkPointIsTerminal = pSinkPointLayer.Fields.GetApFieldByTagName("ISTERMINAL")


      Dim fPreNet As IFeatureClass
      Dim pPreNetLayer As ApLayer
      pPreNetLayer = apLayers.GetApLayerByTagName("PreferentialLink")
      fPreNet = CType(pPreNetLayer.pLayer, IFeatureLayer).FeatureClass
      pPreNetLayer.Fields.UpdateFieldsIndex(CType(fPreNet, ITable))
      Dim prenetFeatureID2 As ApField
      prenetFeatureID2 = pPreNetLayer.Fields.GetApFieldByTagName("FEATUREID2")

      Dim prenetFeatureID1 As ApField
      prenetFeatureID1 = pPreNetLayer.Fields.GetApFieldByTagName("FEATUREID1")
      Dim preNetFNID As ApField
      preNetFNID = pPreNetLayer.Fields.GetApFieldByTagName("FNID")

      Dim preNetTNID As ApField
      preNetTNID = pPreNetLayer.Fields.GetApFieldByTagName("TNID")

      Dim fPreNode As IFeatureClass
      Dim pPreNodeLayer As ApLayer
      pPreNodeLayer = apLayers.GetApLayerByTagName("PreferentialNode")
      fPreNode = CType(pPreNodeLayer.pLayer, IFeatureLayer).FeatureClass
      pPreNodeLayer.Fields.UpdateFieldsIndex(CType(fPreNode, ITable))

      Dim prenodeHydroIdId As ApField
      prenodeHydroIdId = pPreNodeLayer.Fields.GetApFieldByTagName("HYDROID")

      Dim prenodeDrainID As ApField
      prenodeDrainID = pPreNodeLayer.Fields.GetApFieldByTagName("DRAINID")

      Dim prenodeSinkIdId As ApField
      prenodeSinkIdId = pPreNodeLayer.Fields.GetApFieldByTagName("SINKID")

      ' The GroupBasin fields are used only by name, because Dissolve recreates the output class.
      ' Later lookups call FindField on the new class.
      pGroupBasinLayer = apLayers.GetApLayerByTagName("GroupBasin")
      pGroupBasinLayerX = CType(pGroupBasinLayer.pLayer, IFeatureLayer)
      Dim grpBasinHydroID As ApField
      grpBasinHydroID = pGroupBasinLayer.Fields.GetApFieldByTagName("HYDROID")
      Dim grpBasinGrpID As ApField
      grpBasinGrpID = pGroupBasinLayer.Fields.GetApFieldByTagName("GROUPID")


      Dim pGrpBasinFeature As IFeature
      Dim tableGroupBasin As ITable
      Dim noEntries As Long
      Dim Results As IVariantArray
      Dim gpResult As IGeoProcessorResult
      Dim qf As IQueryFilter


      ' An attribute index is added only when neither the field name nor name_Index already exists
      ' as an index. Any failure is swallowed and processing goes on without the index.
      Try
        If apUtils.FieldIndexExists(CType(fcatchment, ITable), catchmentGrpIDField.Name) = False And _
           apUtils.FieldIndexExists(CType(fcatchment, ITable), catchmentGrpIDField.Name & "_Index") = False Then

          Results = New VarArray
          Results.Add(pFCatchmentLayer.FullDataPathFC)
          Results.Add(catchmentGrpIDField.Name)
          Results.Add(catchmentGrpIDField.Name & "_Index")
          Results.Add("NON_UNIQUE")
          Results.Add("ASCENDING")
          gp.Execute("AddIndex_management", Results, trackcancel)
        End If
      Catch ex As Exception
      End Try

      ' Same index check for catchment HydroID, which is used in the equality queries inside the
      ' main loop.
      Try
        If apUtils.FieldIndexExists(CType(fcatchment, ITable), catchmentHydroIDField.Name) = False And _
    apUtils.FieldIndexExists(CType(fcatchment, ITable), catchmentHydroIDField.Name & "_Index") = False Then

          Results = New VarArray
          Results.Add(pFCatchmentLayer.FullDataPathFC)
          Results.Add(catchmentHydroIDField.Name)
          Results.Add(catchmentHydroIDField.Name & "_Index")
          Results.Add("NON_UNIQUE")
          Results.Add("ASCENDING")
          gp.Execute("AddIndex_management", Results, trackcancel)
        End If

      Catch ex As Exception
      End Try

      Try

        ' Same index check for sink point HydroID, which is queried by SinkID in the single node
        ' branch.
        If apUtils.FieldIndexExists(CType(fSinkPoint, ITable), sinkPointHydroIDField.Name) = False And _
    apUtils.FieldIndexExists(CType(fSinkPoint, ITable), sinkPointHydroIDField.Name & "_Index") = False Then

          Results = New VarArray
          Results.Add(pSinkPointLayer.FullDataPathFC)
          Results.Add(sinkPointHydroIDField.Name)
          Results.Add(sinkPointHydroIDField.Name & "_Index")
          Results.Add("NON_UNIQUE")
          Results.Add("ASCENDING")
          gp.Execute("AddIndex_management", Results, trackcancel)
        End If
      Catch ex As Exception
      End Try

      '/////////////////////////////////////////////////////////////////////////////
      'querying over GroupID= Null- Using shp file Or FGDB
      '/////////////////////////////////////////////////////////////////////////////

      'Check if Old catchment features with GroupID Is Null
      qf = New QueryFilter
      qf.WhereClause = catchmentGrpIDField.Name & " Is Null"
      ' Picks the dissolve key. For example, if 10 of 10 catchments have a null GroupID, HydroID
      ' is used and fullySearched is set. If only 7 of 10 are null, GroupID is used.
      If fcatchment.FeatureCount(qf) = fcatchment.FeatureCount(Nothing) Then
        'Check if Old catchment features with hydroid Is Null
        qf = New QueryFilter
        qf.WhereClause = catchmentHydroIDField.Name & " Is Null"
        If fcatchment.FeatureCount(qf) = fcatchment.FeatureCount(Nothing) Then
          ' Exit Try skips the rest of the work and goes straight to Finally, returning this
          ' warning.
          exMessage = "All features have Null value for GroupID and HydroID. Please group or assign HydroID and try again!"
          messages.AddWarning(exMessage)
          GenerateGroupBasinOld = exMessage
          Exit Try
        Else
          fieldName = catchmentHydroIDField.Name
          fullySearched = True
        End If
      Else
        fieldName = catchmentGrpIDField.Name
      End If

      If Not (messages Is Nothing) Then
        messages.AddMessage("Generating group basins..")
      End If

      ' Set to True so the dissolved output is added to the map; the saved value is restored in
      ' Finally.
      gp.AddOutputsToMap = True
      Results = New VarArray
      ' Dissolve arguments are input, output and dissolve field. Each distinct key value becomes
      ' one group basin feature.
      Results.Add(pFCatchmentLayer.FullDataPathFC)
      Results.Add(pGroupBasinLayer.FullDataPathFC)
      Results.Add(fieldName)

      gpResult = gp.Execute("Dissolve_management", Results, trackcancel)

      ' A severity below 2 means only messages or warnings were raised. Anything higher is treated
      ' as failure.
      If gpResult.MaxSeverity < 2 Then
        exMessage = ""
      Else
        exMessage = GDBHelper.ReturnGPMessages(gpResult)
        messages.AddError(2, exMessage)
        GenerateGroupBasinOld = exMessage
        Exit Try
      End If

      ' Reopened from its path because Dissolve has just written this class.
      fGroupBasin = gpUtils.OpenFeatureClassFromString(pGroupBasinLayer.FullDataPathFC)

      qf = New QueryFilter
      ' Catchments with a null key dissolve into one feature with a null key, and that feature is
      ' removed here. A failed delete is ignored.
      qf.WhereClause = fieldName & " Is Null"
      tableGroupBasin = CType(fGroupBasin, ITable)
      Try
        tableGroupBasin.DeleteSearchedRows(qf)
      Catch ex As Exception
      End Try

      ' When dissolving on HydroID, the key sits in the HydroID-named field. It is copied into a
      ' new LONG GroupID field before the HydroID assignment step below runs.
      If fullySearched = True Then
        'add the GroupID field to GroupBasin
        GDBHelper.AddFieldToObjectClass(pGroupBasinLayer.FullDataPathFC, grpBasinGrpID.Name, "LONG", exMessage, False)

        Results = New VarArray
        Results.Add(pGroupBasinLayer.FullDataPathFC)
        Results.Add(grpBasinGrpID.Name)
        ' A field reference in bracket form, so each row's GroupID takes its own HydroID value.
        Results.Add("[" & grpBasinHydroID.Name & "]")
        gp.Execute("CalculateField_management", Results, trackcancel)
      End If

      Results = New VarArray
      Results.Add(pGroupBasinLayer.FullDataPathFC)
      Results.Add("True")
      If Not (messages Is Nothing) Then
        messages.AddMessage("Assigning HydroID to group basins features")
      End If
      gpResult = gp.Execute("AssignHydroID_archydro", Results, trackcancel)

      If gpResult.MaxSeverity < 2 Then
        exMessage = ""
      Else
        exMessage = GDBHelper.ReturnGPMessages(gpResult)
        messages.AddError(2, exMessage)
        GenerateGroupBasinOld = exMessage
        Exit Try
      End If


      ' The basin count sets the progressor range, with one step per basin in the loop below.
      pGrpBasinFeatCur = fGroupBasin.Search(Nothing, False)
      pGrpBasinFeature = pGrpBasinFeatCur.NextFeature
      noEntries = fGroupBasin.FeatureCount(Nothing)

      ' CREATE PROGRESSBAR (STEP PROGRESSOR)-----------------------------------------

      Try
        ' The cancel tracker is used as a step progressor when it supports that. If the cast
        ' fails, the error is caught and progressor stays Nothing, so every progressor call is
        ' guarded.
        If Not trackcancel Is Nothing Then
          progressor = trackcancel
        End If
      Catch ex As Exception

      End Try
      If Not progressor Is Nothing Then
        progressor.MinRange = 0
        progressor.MaxRange = noEntries
        progressor.StepValue = 1
        progressor.Message = "Identifying terminal catchments.."
        progressor.Position = 0
        progressor.Show()
      End If
      '----------------------------------------------------------------------

      If Not messages Is Nothing Then
        messages.AddMessage("Identifying terminal catchments..")
      End If

      ' Edit session for the IsTerminal updates stored in the loop below.
      gpUtils.SetupEditSession(CType(fcatchment, ESRI.ArcGIS.Geodatabase.IClass))

      ' Declared as Object so that DBNull can be tested before any numeric comparison with -1.
      Dim DrainID As Object
      Dim SinkID As Object
      Dim downHydroID As Object
      While Not pGrpBasinFeature Is Nothing

        If Not trackcancel Is Nothing Then
          ' On cancel, the progressor is hidden and the edit session closed before leaving through
          ' Finally with the cancellation text.
          If Not trackcancel.Continue Then
            exMessage = "Operation cancelled by the user!"
            GenerateGroupBasinOld = exMessage
            If Not progressor Is Nothing Then
              progressor.Hide()
            End If
            gpUtils.CleanupEditSession(False)
            Exit Try
          End If
        End If

        ' Finds the preferential nodes that intersect the basin. One node is handled directly.
        ' More than one node triggers the link analysis. With zero nodes, the basin is only
        ' counted and stepped.
        feedbackPnt = GDBHelper.SpatialQuery(fPreNode, pGrpBasinFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, noEntriesFN, exMessage)
        If noEntriesFN = 1 Then
          fDownCat = feedbackPnt.NextFeature

          ' A DrainID or SinkID of -1 or null means no linked catchment or sink point.
          DrainID = fDownCat.Value(prenodeDrainID.index)
          SinkID = fDownCat.Value(prenodeSinkIdId.index)

          If Not (IsDBNull(DrainID)) Then
            If DrainID <> -1 Then
              qf = New QueryFilter
              ' DrainID is concatenated as a number into the HydroID equality query. Only the
              ' first match is flagged.
              qf.WhereClause = catchmentHydroIDField.Name & " = " & DrainID
              feedbackPnt3 = fcatchment.Search(qf, False)
              pCatFeature = feedbackPnt3.NextFeature
              If Not pCatFeature Is Nothing Then
                pCatFeature.Value(catchmentIsTerminal.index) = 1
                pCatFeature.Store()
              End If
              If Not feedbackPnt3 Is Nothing Then
                ReleaseComObject(feedbackPnt3)
                feedbackPnt3 = Nothing
              End If
            End If

            ' SinkID is looked at only inside the non-null DrainID branch. A null DrainID
            ' therefore leaves the sink point unflagged.
            If Not (IsDBNull(SinkID)) Then
              If SinkID <> -1 Then
                qf = New QueryFilter
                qf.WhereClause = sinkPointHydroIDField.Name & " = " & SinkID
                feedbackSinkPnt = fSinkPoint.Search(qf, False)
                pFeatureSinkPnt = feedbackSinkPnt.NextFeature
                If Not pFeatureSinkPnt Is Nothing Then
                  pFeatureSinkPnt.Value(sinkPointIsTerminal.index) = 1
                  pFeatureSinkPnt.Store()
                End If
                If Not feedbackSinkPnt Is Nothing Then
                  ReleaseComObject(feedbackSinkPnt)
                  feedbackSinkPnt = Nothing
                End If
              End If
            End If
          End If

        ElseIf noEntriesFN > 1 Then
          fDownCat = feedbackPnt.NextFeature
          ' Builds an SQL IN list, for example nodes with HydroID 12, 15 and 20 give "(12,15,20)".
          ' Nodes with a null HydroID, or a null or -1 DrainID, are left out.
          Dim idList As String = ""

          While Not fDownCat Is Nothing
            downHydroID = fDownCat.Value(prenodeHydroIdId.index)

            DrainID = fDownCat.Value(prenodeDrainID.index)

            If Not (IsDBNull(downHydroID)) And (Not (IsDBNull(DrainID)) AndAlso DrainID <> -1) Then
              If idList = "" Then
                idList = "(" & downHydroID
              Else
                idList = idList & "," & downHydroID
              End If
            End If

            fDownCat = feedbackPnt.NextFeature
          End While
          If idList <> "" Then

            Dim pfuid As Integer = 0

            idList = idList & ")"
            qf = New QueryFilter
            ' Selects only the links whose from node and to node are both in this basin's node
            ' set.
            qf.WhereClause = preNetFNID.Name & " IN " & idList & " AND " & preNetTNID.Name & " IN " & idList
            pfuid = fPreNet.FeatureCount(qf)
            feedbackPnt2 = fPreNet.Search(qf, False)
            ' fromList and toList are sets of node IDs, where each key equals its value.
            ' mapperFrom2IDX maps a to node to the OID of the first link found ending there.
            Dim mapperFrom2IDX As New Hashtable
            Dim fromList As New Hashtable
            Dim toList As New Hashtable

            If Not feedbackPnt2 Is Nothing Then
              If pfuid > 0 Then
                pFeature = feedbackPnt2.NextFeature()

                While Not pFeature Is Nothing
                  Dim preNetFN = pFeature.Value(preNetFNID.index)
                  Dim preNetTN = pFeature.Value(preNetTNID.index)

                  If Not IsDBNull(preNetFN) And Not IsDBNull(preNetTN) Then
                    ' Keys are converted with CLng so that the Long values tested in the For Each
                    ' below compare equal to the boxed keys.
                    If Not fromList.ContainsKey(CLng(preNetFN)) Then
                      fromList.Add(CLng(preNetFN), CLng(preNetFN))
                    End If
                    If Not toList.ContainsKey(CLng(preNetTN)) Then
                      toList.Add(CLng(preNetTN), CLng(preNetTN))
                    End If
                    If Not mapperFrom2IDX.ContainsKey(CLng(preNetTN)) Then
                      mapperFrom2IDX.Add(CLng(preNetTN), CLng(pFeature.OID))
                    End If
                  End If
                  pFeature = feedbackPnt2.NextFeature

                End While

                ' The outlet is a node that appears as a to node but never as a from node. For
                ' links 12→15 and 15→20, fromList is {12,15} and toList is {15,20}. Node 20 is the
                ' outlet, and its link 15→20 is loaded. Only the first outlet found is handled,
                ' since both exits leave the For.
                For Each thisNode As Long In toList.Keys
                  If Not fromList.ContainsValue(thisNode) Then
                    pFeature = fPreNet.GetFeature(mapperFrom2IDX(thisNode))
                    Dim pePoly As ICurve = pFeature.ShapeCopy
                    ' FeatureID2 names the catchment HydroID, with -1 falling back to FeatureID1.
                    ' A null FeatureID2 skips this node and tries the next one.
                    Dim fcFID = pFeature.Value(prenetFeatureID2.index)
                    If Not IsDBNull(fcFID) Then
                      If fcFID = -1 Then
                        fcFID = pFeature.Value(prenetFeatureID1.index)
                      End If

                      qf = New QueryFilter
                      qf.WhereClause = catchmentHydroIDField.Name & " = " & fcFID
                      feedbackPnt3 = fcatchment.Search(qf, False)
                      pCatFeature = feedbackPnt3.NextFeature
                      ' If no catchment has that HydroID, the search for this basin stops without
                      ' flagging anything.
                      If pCatFeature Is Nothing Then
                        Exit For
                      End If
                      pCatFeature.Value(catchmentIsTerminal.index) = 1
                      pCatFeature.Store()

                      ' The sink point is chosen by spatial containment within the terminal
                      ' catchment. Only the first one returned is flagged.
                      feedbackSinkPnt = GDBHelper.SpatialQuery(fSinkPoint, pCatFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, noEntriesFN, exMessage)
                      If Not feedbackSinkPnt Is Nothing Then
                        If noEntriesFN > 0 Then
                          pFeatureSinkPnt = feedbackSinkPnt.NextFeature

                          If Not pFeatureSinkPnt Is Nothing Then
                            pFeatureSinkPnt.Value(sinkPointIsTerminal.index) = 1
                            pFeatureSinkPnt.Store()
                          End If
                        End If
                      End If
                      Exit For
                    End If
                  End If
                Next

              ElseIf pfuid = 0 Then
                ' When no links join the basin's nodes, the catchment is found through the basin's
                ' GroupID (HydroID mode copied it earlier). A single match is flagged together
                ' with its contained sink point. Several matches only produce a warning.
                qf = New QueryFilter
                qf.WhereClause = fieldName & "=" & pGrpBasinFeature.Value(fGroupBasin.Fields.FindField(grpBasinGrpID.Name))
                If fcatchment.FeatureCount(qf) = 1 Then
                  feedbackPnt3 = fcatchment.Search(qf, False)
                  pCatFeature = feedbackPnt3.NextFeature
                  If Not pCatFeature Is Nothing Then
                    pCatFeature.Value(catchmentIsTerminal.index) = 1
                    pCatFeature.Store()
                    feedbackSinkPnt = GDBHelper.SpatialQuery(fSinkPoint, pCatFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains, noEntriesFN, exMessage)
                    If Not feedbackSinkPnt Is Nothing Then
                      If noEntriesFN > 0 Then
                        pFeatureSinkPnt = feedbackSinkPnt.NextFeature
                        If Not pFeatureSinkPnt Is Nothing Then
                          pFeatureSinkPnt.Value(sinkPointIsTerminal.index) = 1
                          pFeatureSinkPnt.Store()
                        End If
                      End If
                    End If
                  End If
                ElseIf fcatchment.FeatureCount(qf) > 1 Then
                  If Not (messages Is Nothing) Then
                    messages.AddWarning("IsTerminal was not assigned for the catchment and sinkpoint associated to GroupBasin with OID " & pGrpBasinFeature.OID & ".")
                  End If
                End If
              End If

            End If

            ' The per-basin tables are dropped so that the next basin starts empty.
            fromList = Nothing
            toList = Nothing
            mapperFrom2IDX = Nothing

          End If

        End If

        ' The cursors opened for this basin are released every iteration, so COM cursors do not
        ' pile up across thousands of basins.
        If Not feedbackPnt2 Is Nothing Then
          ReleaseComObject(feedbackPnt2)
          feedbackPnt2 = Nothing
        End If
        If Not feedbackPnt Is Nothing Then
          ReleaseComObject(feedbackPnt)
          feedbackPnt = Nothing
        End If
        If Not feedbackPnt3 Is Nothing Then
          ReleaseComObject(feedbackPnt3)
          feedbackPnt3 = Nothing
        End If
        If Not feedbackSinkPnt Is Nothing Then
          ReleaseComObject(feedbackSinkPnt)
          feedbackSinkPnt = Nothing
        End If
        ' The edit session is closed and reopened in batches. For example, with 12000 basins it
        ' restarts after basin 5000 and basin 10000, and the last 2000 are closed after the loop.
        HydroIDPreFn = HydroIDPreFn + 1
        If HydroIDPreFn = 5000 Then
          gpUtils.CleanupEditSession(False)
          gpUtils.SetupEditSession(CType(fcatchment, ESRI.ArcGIS.Geodatabase.IClass))
          HydroIDPreFn = 0
        End If


        If Not progressor Is Nothing Then
          progressor.Step()
        End If
        pGrpBasinFeature = pGrpBasinFeatCur.NextFeature
      End While
      If Not progressor Is Nothing Then
        progressor.Hide()
      End If

      ' Closes the session holding the edits from the last batch.
      gpUtils.CleanupEditSession(False)

      GenerateGroupBasinOld = "Generating group basins completed successfully!"
    Catch ex As Exception
      ' On an exception, the session is closed with True rather than the False used on other
      ' paths. The full exception text is returned.
      gpUtils.CleanupEditSession(True)
      exMessage = ex.ToString
      GenerateGroupBasinOld = ex.ToString
    Finally

      ' Finally runs after success, every Exit Try and every exception. It releases all cursors
      ' still held and restores the map output setting.
      If Not pGrpBasinFeatCur Is Nothing Then
        ReleaseComObject(pGrpBasinFeatCur)
        pGrpBasinFeatCur = Nothing
      End If
      If Not feedbackPnt2 Is Nothing Then
        ReleaseComObject(feedbackPnt2)
        feedbackPnt2 = Nothing
      End If
      If Not feedbackPnt Is Nothing Then
        ReleaseComObject(feedbackPnt)
        feedbackPnt = Nothing
      End If
      If Not feedbackSinkPnt Is Nothing Then
        ReleaseComObject(feedbackSinkPnt)
        feedbackSinkPnt = Nothing
      End If
      If Not feedbackPnt3 Is Nothing Then
        ReleaseComObject(feedbackPnt3)
        feedbackPnt3 = Nothing
      End If
      If Not gp Is Nothing Then
        gp.AddOutputsToMap = pPrevProg
      End If
      ' Pumps pending window messages, then forces a collection and waits for finalizers so the
      ' released COM objects are finalized before returning.
      System.Windows.Forms.Application.DoEvents()
      System.GC.Collect()
      System.GC.WaitForPendingFinalizers()

    End Try
  End Function

End Class
