' The editing routines the Basin Merge, River Merge, Basin Split and HMS Schematic commands call from OnClick
' (their layers come from each command's own FindLayers): merge the selected subbasins or rivers into one
' feature, split the selected subbasin at the confluences of the rivers inside it, and draw the HMS schematic
' (HMSNode points and HMSLink lines) from the subbasin centroids and the river network.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Friend Module BasinRiverEdits

    ''' <summary>The selected features of a layer's feature class, by OID.</summary>
    Friend Function SelectedFeatures(ByVal pLayer As IFeatureLayer) As Hashtable
        Dim ht As New Hashtable
        Dim pSelection As ISelectionSet = CType(pLayer, IFeatureSelection).SelectionSet
        If pSelection Is Nothing Then Return ht
        Dim pCursor As ICursor = Nothing
        pSelection.Search(Nothing, False, pCursor)
        Dim pRow As IRow = pCursor.NextRow
        While pRow IsNot Nothing
            ht(pRow.OID) = pRow
            pRow = pCursor.NextRow
        End While
        Return ht
    End Function

    ''' <summary>The value of a field of a feature, or Nothing when the class has no such field.</summary>
    Friend Function FieldValue(ByVal pFeature As IFeature, ByVal sField As String) As Object
        Dim i As Integer = pFeature.Fields.FindField(sField)
        Return If(i < 0, Nothing, pFeature.Value(i))
    End Function

    Friend Sub SetFieldValue(ByVal pFeature As IFeature, ByVal sField As String, ByVal value As Object)
        Dim i As Integer = pFeature.Fields.FindField(sField)
        If i >= 0 Then pFeature.Value(i) = value
    End Sub

    ''' <summary>Runs an edit on the workspace of a feature class inside an edit session: saved when it returns True.</summary>
    Friend Function InEditSession(ByVal pFClass As IFeatureClass, ByVal edit As Func(Of Boolean)) As Boolean
        Dim pWorkspace As IWorkspace = CType(pFClass, IDataset).Workspace
        Dim pEdit As IWorkspaceEdit = CType(pWorkspace, IWorkspaceEdit)
        Dim bStarted As Boolean = Not pEdit.IsBeingEdited()
        If bStarted Then pEdit.StartEditing(False)
        pEdit.StartEditOperation()
        Dim bOK As Boolean = False
        Try
            bOK = edit()
        Finally
            If bOK Then pEdit.StopEditOperation() Else pEdit.AbortEditOperation()
            If bStarted Then pEdit.StopEditing(bOK)
        End Try
        Return bOK
    End Function

End Module

Partial Public Class BasinMerge

    ''' <summary>
    ''' Merges the selected subbasins (two or more) into one subbasin; the merged feature keeps the attributes of the
    ''' most downstream one (the one whose river's NEXTDOWNID leads out of the selection). 0 when merged, 1 when the
    ''' selection does not allow a merge (the user is told), 2 on failure.
    ''' </summary>
    Private Function mergeBasins(ByVal hmsFunctions As HMSFunctions, ByVal apLayers As ApLayers) As Integer
        Dim pSubbasinLayer As IFeatureLayer = CType(apLayers.GetApLayerByTagName("Subbasin").pLayer, IFeatureLayer)
        Dim htBasins As Hashtable = SelectedFeatures(pSubbasinLayer)
        If htBasins.Count < 2 Then
            MsgBox("Please select two or more adjacent subbasins to merge.", MsgBoxStyle.Information, m_caption)
            Return 1
        End If
        Dim pFClass As IFeatureClass = pSubbasinLayer.FeatureClass
        Dim features As New List(Of IFeature)
        For Each de As DictionaryEntry In htBasins
            features.Add(CType(de.Value, IFeature))
        Next
        ' the downstream subbasin first: its HYDROID is no other selected subbasin's downstream ID
        Dim ids As New List(Of String)
        For Each f As IFeature In features
            ids.Add(CStr(FieldValue(f, "HYDROID")))
        Next
        features.Sort(Function(a, b) (If(ids.Contains(CStr(FieldValue(a, "NEXTDOWNID"))), 1, 0)).CompareTo(If(ids.Contains(CStr(FieldValue(b, "NEXTDOWNID"))), 1, 0)))
        Dim bOK As Boolean = InEditSession(pFClass,
            Function()
                Dim pMerged As IFeature = features(0)
                For i As Integer = 1 To features.Count - 1
                    pMerged = hmsFunctions.doMergeFeature(pFClass, pMerged, features(i))
                    If pMerged Is Nothing Then Return False
                Next
                Return True
            End Function)
        If Not bOK Then
            MsgBox("The selected subbasins could not be merged.", MsgBoxStyle.Information, m_caption)
            Return 2
        End If
        Return 0
    End Function

End Class

Partial Public Class RiverMerge

    ''' <summary>
    ''' Merges the selected rivers (two or more, connected) of the River layer into one river through
    ''' HMSFunctions.mergeRivers; project points within the search tolerance of the merged river's ends are kept.
    ''' </summary>
    Private Sub mergeRivers(ByVal hmsFunctions As HMSFunctions, ByVal apLayers As ApLayers)
        Dim pRiverLayer As IFeatureLayer = CType(apLayers.GetApLayerByTagName("River").pLayer, IFeatureLayer)
        Dim pPointLayer As IFeatureLayer = CType(apLayers.GetApLayerByTagName("ProjectPoint").pLayer, IFeatureLayer)
        Dim htRivers As Hashtable = SelectedFeatures(pRiverLayer)
        If htRivers.Count < 2 Then
            MsgBox("Please select two or more connected rivers to merge.", MsgBoxStyle.Information, m_caption)
            Return
        End If
        hmsFunctions.mergeRivers(htRivers, pRiverLayer.FeatureClass, htRivers.Count, m_doc.SearchTolerance, pPointLayer.FeatureClass, -1)
        m_activeview.Refresh()
    End Sub

End Class

Partial Public Class BasinSplit

    ''' <summary>
    ''' Splits the selected subbasin (one) at the confluences inside it: each river in the subbasin that flows into
    ''' another river of the subbasin gets its own subbasin, cut just above that river's downstream end through
    ''' HMSFunctions.doRiverSplit. False when nothing was split (the user is told why).
    ''' </summary>
    Private Function doSplitBasin() As Boolean
        Dim layers As Object = Nothing
        If FindLayers(layers) <> 0 Then Throw New ApplicationException("Could not get input/output definition. Operation cancelled!")
        Dim apLayers As ApLayers = CType(layers, ApLayers)
        Dim pSubbasinLayer As IFeatureLayer = CType(apLayers.GetApLayerByTagName("Subbasin").pLayer, IFeatureLayer)
        Dim pRiverLayer As IFeatureLayer = CType(apLayers.GetApLayerByTagName("River").pLayer, IFeatureLayer)
        Dim htBasins As Hashtable = SelectedFeatures(pSubbasinLayer)
        If htBasins.Count <> 1 Then
            MsgBox("Please select one subbasin to split.", MsgBoxStyle.Information, m_caption)
            Return False
        End If
        Dim pBasin As IFeature = Nothing
        For Each de As DictionaryEntry In htBasins
            pBasin = CType(de.Value, IFeature)
        Next
        Dim htRivers As New Hashtable, htOrders As New Hashtable
        getHtRivers(pRiverLayer.FeatureClass.Search(Nothing, False), htRivers, htOrders, CType(pBasin.ShapeCopy, IPolygon))
        ' the rivers that flow into another river of the subbasin: the confluences to split at, each by a point on that
        ' river alone (twice the search tolerance above its end), as a user would click it
        Dim ids As New List(Of String)
        For Each de As DictionaryEntry In htRivers
            ids.Add(CStr(FieldValue(CType(de.Value, IFeature), "HYDROID")))
        Next
        Dim splitPoints As New List(Of IPoint)
        For Each de As DictionaryEntry In htRivers
            Dim pRiver As IFeature = CType(de.Value, IFeature)
            Dim pLine As IPolyline = CType(pRiver.ShapeCopy, IPolyline), pPoint As IPoint = New PointClass
            pLine.QueryPoint(esriSegmentExtension.esriNoExtension, pLine.Length - 2 * m_doc.SearchTolerance, False, pPoint)
            If ids.Contains(CStr(FieldValue(pRiver, "NEXTDOWNID"))) Then splitPoints.Add(pPoint)
        Next
        If splitPoints.Count = 0 Then
            MsgBox("The selected subbasin has no confluence to split at.", MsgBoxStyle.Information, m_caption)
            Return False
        End If
        Dim bAll As Boolean = True
        For Each pPoint As IPoint In splitPoints
            Dim htParams As New Hashtable
            htParams.Add(HMSConfig.C_APPROGMGR, ApConfigWork.apProgMgr)
            htParams.Add(HMSConfig.C_APPLICATION, m_app)
            htParams.Add(HMSConfig.C_MAP, m_map)
            htParams.Add(HMSConfig.C_MSG, "")
            htParams.Add(HMSConfig.C_NAME, "")
            htParams.Add(ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.eLayers), apLayers)
            htParams.Add("ISBATCH", True)
            htParams.Add("USERPNT", pPoint)
            htParams.Add("SEARCHDIST", m_doc.SearchTolerance)
            If Not HMSFunctions.doRiverSplit(htParams) Then
                bAll = False
                Dim sMsg As String = CStr(htParams(HMSConfig.C_MSG))
                If sMsg <> "" Then MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
            End If
        Next
        Return bAll
    End Function

End Class

Partial Public Class HMSSchematicTopo

    ''' <summary>
    ''' Draws the HMS schematic of the active project into HMSNode and HMSLink (emptied first): a junction node at the
    ''' downstream end of every river and a reach link along it, a basin node at every subbasin centroid and a basin
    ''' link from it to the downstream end of the river of its subbasin (the river whose DRAINID is the subbasin's
    ''' HYDROID). False with sErrMsg when the layers can't be had.
    ''' </summary>
    Private Function doSchematic(ByRef sErrMsg As String) As Boolean
        sErrMsg = ""
        If m_progMgr Is Nothing Then m_progMgr = ApConfigWork.apProgMgr
        Dim cApLayers As ApLayers = Nothing
        Select Case FindLayers(cApLayers)
            Case 1 : Return False
            Case 2
                sErrMsg = "Could not get input/output definition. Operation cancelled!"
                Return False
        End Select
        Dim fcRiver As IFeatureClass = CType(cApLayers.GetApLayerByTagName("River").pLayer, IFeatureLayer).FeatureClass
        Dim fcCentroid As IFeatureClass = CType(cApLayers.GetApLayerByTagName("Centroid").pLayer, IFeatureLayer).FeatureClass
        Dim fcNode As IFeatureClass = CType(cApLayers.GetApLayerByTagName("HMSNode").pLayer, IFeatureLayer).FeatureClass
        Dim fcLink As IFeatureClass = CType(cApLayers.GetApLayerByTagName("HMSLink").pLayer, IFeatureLayer).FeatureClass

        Return InEditSession(fcNode,
            Function()
                CType(fcNode, ITable).DeleteSearchedRows(Nothing)
                CType(fcLink, ITable).DeleteSearchedRows(Nothing)
                ' river outlets by DRAINID
                Dim outlets As New Hashtable
                Dim pCursor As IFeatureCursor = fcRiver.Search(Nothing, False)
                Dim pRiver As IFeature = pCursor.NextFeature
                While pRiver IsNot Nothing
                    Dim pLine As IPolyline = CType(pRiver.ShapeCopy, IPolyline)
                    Dim pNode As IFeature = fcNode.CreateFeature()
                    pNode.Shape = pLine.ToPoint
                    SetFieldValue(pNode, "HYDROID", FieldValue(pRiver, "HYDROID"))
                    SetFieldValue(pNode, "NODETYPE", HMSConfig.HMSNodeType.JunctionNode)
                    pNode.Store()
                    Dim pLink As IFeature = fcLink.CreateFeature()
                    Dim pReach As IPolyline = New Polyline
                    pReach.FromPoint = pLine.FromPoint
                    pReach.ToPoint = pLine.ToPoint
                    pLink.Shape = pReach
                    SetFieldValue(pLink, "HYDROID", FieldValue(pRiver, "HYDROID"))
                    SetFieldValue(pLink, "LINKTYPE", HMSConfig.HMSLinkType.ReachLink)
                    pLink.Store()
                    outlets(CStr(FieldValue(pRiver, "DRAINID"))) = pLine.ToPoint
                    pRiver = pCursor.NextFeature
                End While
                pCursor = fcCentroid.Search(Nothing, False)
                Dim pCentroid As IFeature = pCursor.NextFeature
                While pCentroid IsNot Nothing
                    Dim pPoint As IPoint = CType(pCentroid.ShapeCopy, IPoint)
                    Dim pNode As IFeature = fcNode.CreateFeature()
                    pNode.Shape = pPoint
                    SetFieldValue(pNode, "HYDROID", FieldValue(pCentroid, "DRAINID"))
                    SetFieldValue(pNode, "NODETYPE", HMSConfig.HMSNodeType.BasinNode)
                    pNode.Store()
                    Dim pOutlet As IPoint = CType(outlets(CStr(FieldValue(pCentroid, "DRAINID"))), IPoint)
                    If pOutlet IsNot Nothing Then
                        Dim pLink As IFeature = fcLink.CreateFeature()
                        Dim pConnector As IPolyline = New Polyline
                        pConnector.FromPoint = pPoint
                        pConnector.ToPoint = pOutlet
                        pLink.Shape = pConnector
                        SetFieldValue(pLink, "LINKTYPE", HMSConfig.HMSLinkType.BasinLink)
                        pLink.Store()
                    End If
                    pCentroid = pCursor.NextFeature
                End While
                Return True
            End Function)
    End Function

End Class
