Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApGlobal
Imports System.Runtime.InteropServices

Partial Public Class GDBHelper
	''' <summary>
	''' Walks the chain of joins on the layer and reports whether pTable2Check is the destination of
	''' any of them; returns False when there is no display table or on any error.
	''' </summary>
	Public Shared Function JoinTableExist(ByVal pFLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal pTable2Check As ESRI.ArcGIS.Geodatabase.ITable) As Boolean

		' Check to see if the table is already joined to the layer.

		Dim bAlreadyJoined As Boolean
		Dim sJoinedTables As String
		Dim pRelQueryTable As ESRI.ArcGIS.Geodatabase.IRelQueryTable
		Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
		Dim pDataSet2Check As ESRI.ArcGIS.Geodatabase.IDataset
		Dim pDataSet As ESRI.ArcGIS.Geodatabase.IDataset

		Try

			bAlreadyJoined = False
			pDataSet2Check = pTable2Check

			pTable = CType(pFLayer, ESRI.ArcGIS.Carto.IDisplayTable).DisplayTable
			If pTable Is Nothing Then Return False

			' Each join wraps the previous table as its SourceTable, so stepping through
			' SourceTable visits the joins from outermost to innermost.
			Do While TypeOf pTable Is ESRI.ArcGIS.Geodatabase.IRelQueryTable

				pRelQueryTable = CType(pTable, ESRI.ArcGIS.Geodatabase.IRelQueryTable)
				pDataSet = CType(pRelQueryTable.DestinationTable, ESRI.ArcGIS.Geodatabase.IDataset)

				' Only the dataset names are compared, so a same-named table from another
				' workspace also counts as joined.
				If pDataSet.Name = pDataSet2Check.Name Then
					bAlreadyJoined = True
					Exit Do
				Else
					sJoinedTables = sJoinedTables & pDataSet.Name & vbCrLf
				End If
				pTable = pRelQueryTable.SourceTable
			Loop

		Catch ex As System.Exception
		End Try

		Return bAlreadyJoined

	End Function

	''' <summary>
	''' With TargetLocation "C:\data\", TargetDataset "hydro.gdb" and Name "Streams" this returns
	''' "C:\data\hydro.gdb\Streams" and sets datapath to "C:\data\hydro.gdb"; on error it returns
	''' "".
	''' </summary>
	Public Shared Function GetApLayerFullPath(ByVal ApLayer As ApLayer, ByRef datapath As String) As String
		Dim filename As String
		Dim fullpath As String

		Try
			fullpath = ""
			datapath = ApLayer.TargetLocation
			' Only one trailing backslash is stripped, so the separator added next is not doubled.
			If datapath.EndsWith("\") Then datapath = datapath.Substring(0, datapath.Length - 1)
			filename = ApLayer.TargetDataset
			If filename <> "" Then datapath = datapath & "\" & filename
			If datapath.EndsWith("\") Then datapath = datapath.Substring(0, datapath.Length - 1)
			filename = ApLayer.Name
			fullpath = datapath & "\" & filename
		Catch ex As Exception

		End Try
		Return fullpath

	End Function

	''' <summary>
	''' Returns the OID of the first feature with a null in the field, 0 if none, and -99 on error.
	''' </summary>
	Public Shared Function CheckHydroID(ByVal pFC As IFeatureClass, ByVal iFieldIndex As Integer) As Long

		Dim pFeature As IFeature
		Dim pFCursor As IFeatureCursor

		' Check to see if we have any features with a null HydroID.
		Try
			pFCursor = pFC.Search(Nothing, False)
			CheckHydroID = 0
			pFeature = pFCursor.NextFeature
			Do While Not pFeature Is Nothing
				If IsDBNull(pFeature.Value(iFieldIndex)) Then
					CheckHydroID = pFeature.OID
					Exit Do
				Else
					pFeature = pFCursor.NextFeature
				End If
			Loop
		Catch ex As Exception
			CheckHydroID = -99
		Finally
			If Not pFCursor Is Nothing Then
				' Releasing the COM cursor here frees it at once instead of when the garbage
				' collector runs.
				Marshal.ReleaseComObject(pFCursor)
				pFCursor = Nothing
			End If
		End Try

	End Function

	''' <summary>
	''' Returns the first relationship class whose origin or destination alias equals sName exactly
	''' (case-sensitive), or Nothing if none matches or on error.
	''' </summary>
	Public Shared Function GetRelationshipByName(ByVal pFC As IFeatureClass, ByVal sName As String) As IRelationshipClass

		Try
			Dim pRelClasses As IEnumRelationshipClass
			Dim pRelClass As IRelationshipClass
			Dim pObjectClass As IObjectClass

			pRelClasses = pFC.RelationshipClasses(esriRelRole.esriRelRoleAny)
			pRelClass = pRelClasses.Next
			Do While Not pRelClass Is Nothing
				pObjectClass = pRelClass.OriginClass
				If Not pObjectClass Is Nothing Then
					If pObjectClass.AliasName = sName Then
						Exit Do
					Else
						pObjectClass = pRelClass.DestinationClass
						If Not pObjectClass Is Nothing Then
							If pObjectClass.AliasName = sName Then
								Exit Do
							End If
						End If
					End If
				End If
				pRelClass = pRelClasses.Next
			Loop

			GetRelationshipByName = pRelClass

		Catch ex As Exception

		End Try
		Return GetRelationshipByName

	End Function

#Region "Summary Functions"

	Public Shared Function GetStatistics(ByVal dValues() As Double, ByVal numValues As Long, ByVal Operation As ApHydroConfig.ApSummarizeOperation) As Double
		Dim k As Long
		Dim MyStats As IGenerateStatistics
		Dim MyStatsResults As IStatisticsResults

		Dim bLastValueLikeCurrent As Boolean
		Dim dCurrentValue As Double
		Dim lLocation As Long
		Dim iModeOccurences As Integer
		Dim iLastOccurences As Integer

		' Tally up this attribute.
		Try

			MyStats = New BaseStatisticsClass
			MyStatsResults = MyStats

			' How many rows did we put in the dValues array?

			If numValues = 0 Then Exit Function
			If numValues = 1 Then
				' Return the only value if only one count is requested, or the value itself if
				' Min, Max, Mean are requested.
				If Operation <> ApHydroConfig.ApSummarizeOperation.ApCount Then
					GetStatistics = dValues(0)
				Else
					GetStatistics = 1
				End If
			End If

			If Operation <> ApHydroConfig.ApSummarizeOperation.ApMode And Operation <> ApHydroConfig.ApSummarizeOperation.ApMedian Then
				' Basic statistics
				MyStats.Reset(True)
				MyStats.SimpleStats = True
				' Sample statistics use the n-1 divisor, so 2,4,4,4,5,5,7,9 gives a standard
				' deviation of about 2.14, not 2.0.
				MyStats.Sample = True
				For k = 0 To numValues - 1
					MyStats.AddValue(dValues(k))
				Next k

				MyStats.FinalCompute()

				Select Case Operation
					Case ApHydroConfig.ApSummarizeOperation.ApSum
						dCurrentValue = MyStatsResults.Sum
					Case ApHydroConfig.ApSummarizeOperation.ApMin
						dCurrentValue = MyStatsResults.Minimum
					Case ApHydroConfig.ApSummarizeOperation.ApMax
						dCurrentValue = MyStatsResults.Maximum
					Case ApHydroConfig.ApSummarizeOperation.ApAverage
						dCurrentValue = MyStatsResults.Mean
					Case ApHydroConfig.ApSummarizeOperation.ApCount
						dCurrentValue = MyStatsResults.Count
					Case ApHydroConfig.ApSummarizeOperation.ApStandardDeviation
						dCurrentValue = MyStatsResults.StandardDeviation
				End Select
			Else
				' Mode and median work on the sorted values; the sort reorders the caller's array,
				' since an array passed ByVal still shares its elements.
				If Operation = ApHydroConfig.ApSummarizeOperation.ApMode Then

					' handle mode

					' pre-sort the array
					SimpleSort(dValues, numValues, True)

					' A streak counts repeated neighbours, so a value seen three times scores 2;
					' only a strictly larger count replaces the mode, so on a tie the smaller
					' value is kept.
					iLastOccurences = 0
					iModeOccurences = 0
					dCurrentValue = dValues(numValues - 1)
					For k = 1 To numValues - 1
						If dValues(k - 1) = dValues(k) Then
							If Not bLastValueLikeCurrent Then
								' this value is like the last one; a "streak" begins
								iLastOccurences = 1
							Else
								' this value is like the last two, the streak continues
								iLastOccurences = iLastOccurences + 1
							End If
							' Is this the most popular value so far?
							If iLastOccurences > iModeOccurences Then
								'If this value is now the most popular yet,
								'store its occurrence count...
								iModeOccurences = iLastOccurences
								' and store the value itself.
								dCurrentValue = dValues(k)
							End If
							bLastValueLikeCurrent = True
						Else
							bLastValueLikeCurrent = False
						End If
					Next k

				Else
					' Median
					' pre-sort the array
					SimpleSort(dValues, numValues, True)

					' Five sorted values return index 2; four values such as 1,3,4,8 return the
					' mean of indices 1 and 2, which is 3.5.
					If numValues Mod 2 > 0 Then
						'Value count is odd - simply return the center value.
						lLocation = CLng((numValues - 1) / 2)
						dCurrentValue = dValues(lLocation)
					Else
						'Value count is even - average the two center values.
						Dim dNumValues = CDbl(numValues)
						' numValues is even here, so n/2-1 and n/2 are whole numbers and CLng does
						' no rounding.
						Dim dLeftCenter As Double = dValues(CLng(dNumValues / 2 - 1))
						Dim dRightCenter As Double = dValues(CLng(dNumValues / 2))
						dCurrentValue = (dLeftCenter + dRightCenter) / 2
					End If
				End If
			End If

			GetStatistics = dCurrentValue

		Catch ex As Exception
			' Any error yields 0, the same as an empty input.
			GetStatistics = 0
		Finally
			MyStats = Nothing
			MyStatsResults = Nothing
		End Try

	End Function

	Public Shared Function KeyInCollection(ByRef theCollection As Collection, sKey As String) As Boolean
		'returns true if key is in collection
		Try
			Dim obj As Object
			' Reading a missing key from a Visual Basic Collection throws, which maps to False;
			' key lookup ignores case.
			obj = theCollection(sKey)
			Return True
		Catch
			Return False
		End Try
	End Function
	Public Shared Function LengthFractionOfEdgeByEID(ByVal lEdgeEID As Long, ByVal pGN As IGeometricNetwork) As Double
		Try
			Dim pNetEls As INetElements
			pNetEls = pGN.Network

			Dim dLinkLength As Double
			Dim dFeatureLength As Double
			Dim pJunctionID As Long
			Dim pLinkID As Long
			Dim pJunctionFlag As Long

			Dim pNetLinkFeature As ESRI.ArcGIS.Geodatabase.IFeature
			pNetLinkFeature = NetworkHelper.GetFeatureFromEID(lEdgeEID, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge, pGN)
			Dim pEdgeLinkFeature As ESRI.ArcGIS.Geodatabase.IEdgeFeature
			pEdgeLinkFeature = pNetLinkFeature

			pNetEls.QueryIDs(lEdgeEID, ESRI.ArcGIS.Geodatabase.esriElementType.esriETEdge, pJunctionID, pLinkID, pJunctionFlag)
			' The third value returned by QueryIDs is the element's sub ID, which selects this
			' edge element within a complex edge feature.
			dLinkLength = CType(pEdgeLinkFeature.GeometryForEdgeElement(pJunctionFlag), ESRI.ArcGIS.Geometry.IPolyline).Length
			dFeatureLength = CType(pNetLinkFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IPolyline).Length
			' For a 250 m element on a 1000 m feature this gives 0.25; a zero-length feature gives
			' a non-finite Double rather than an exception, and any exception returns 0.
			Return dLinkLength / dFeatureLength

		Catch ex As Exception

		End Try

	End Function
    ''' <summary>
    ''' Only selected features are read; matching relationship aliases is case-insensitive.
    ''' </summary>
    Public Shared Function AccumulateFieldValuesWeightedAverageFromRelationNew(ByVal pFLayer As IFeatureLayer, ByVal sSourceLayer As String, _
                ByVal sSourceField As String, ByVal sWeightedField As String, ByRef dAccumulate As Double) As Long

		Dim pCursor As IFeatureCursor

		Try

			Dim iSourceFieldIndex As Integer
			Dim iWeightedFieldIndex As Integer
			Dim pFS As IFeatureSelection
			Dim pObjSet As ISet
			Dim pOrigin As IFeature
			Dim pDest As IFeature
			Dim pObjectClassOrig As IObjectClass
			Dim pObjectClassDest As IObjectClass
			Dim pFC As IFeatureClass
			Dim pEnumRel As IEnumRelationshipClass
			Dim pRelClass As IRelationshipClass
			Dim pApUtilsGen As ApUtilsGen

			Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
			pApUtilsGen = New ApUtilsGen

			pFS = pFLayer
			pFC = pFLayer.FeatureClass
			pSelectionSet = pFS.SelectionSet
			Dim pSelSetCursor As ICursor
			Dim dSum As Double
			Dim dWeightedSum As Double

			' Get a new selection cursor.
			pSelectionSet.Search(Nothing, False, pSelSetCursor)
			pCursor = pSelSetCursor

			' Loop through the shapes in the subselection.

			pOrigin = pCursor.NextFeature
			Do While Not pOrigin Is Nothing

				pEnumRel = pOrigin.Class.RelationshipClasses(ESRI.ArcGIS.Geodatabase.esriRelRole.esriRelRoleAny)
				pRelClass = pEnumRel.Next
				Do While Not pRelClass Is Nothing
					pObjectClassOrig = pRelClass.OriginClass
					pObjectClassDest = pRelClass.DestinationClass
					If Not (pObjectClassOrig Is Nothing Or pObjectClassDest Is Nothing) Then
						' Our valid layer must be one of the two object classes.
						If UCase$(pObjectClassOrig.AliasName) = UCase$(sSourceLayer) Or _
						UCase$(pObjectClassDest.AliasName) = UCase$(sSourceLayer) Then
							pObjSet = pRelClass.GetObjectsRelatedToObject(pOrigin)
							pObjSet.Reset()
							If pObjSet.Count > 0 Then
								pDest = pObjSet.Next
								Do While Not pDest Is Nothing
									' Field indexes are looked up per related object because
									' different relationship classes can lead to different
									' classes.
									iSourceFieldIndex = pDest.Class.FindField(sSourceField)
									iWeightedFieldIndex = pDest.Class.FindField(sWeightedField)
									If Not IsDBNull(pDest.Value(iSourceFieldIndex)) Then
										If Not IsDBNull(pDest.Value(iWeightedFieldIndex)) Then
											dSum = dSum + (pDest.Value(iSourceFieldIndex) * _
											pDest.Value(iWeightedFieldIndex))
											dWeightedSum = dWeightedSum + pDest.Value(iWeightedFieldIndex)
										End If
									End If
									pDest = CType(pObjSet.Next(), IFeature)
								Loop
							End If
						End If
					End If
					pRelClass = pEnumRel.Next
				Loop
				pOrigin = pCursor.NextFeature
			Loop

			' Values 10 and 20 with weights 1 and 3 give (10+60)/4 = 17.5; when the total weight
			' is 0 dAccumulate is left unchanged.
			If dWeightedSum <> 0 Then
				dAccumulate = dSum / dWeightedSum
			End If

		Catch ex As Exception
			AccumulateFieldValuesWeightedAverageFromRelationNew = -1
		Finally
			If Not pCursor Is Nothing Then
				Marshal.ReleaseComObject(pCursor)
				pCursor = Nothing
			End If
		End Try

	End Function

	Public Shared Sub SimpleSort(ByVal SortArray() As Double, ByVal numRows As Long, ByVal Ascending As Boolean)

		Dim gap As Long
		Dim i As Long
		Dim limit As Long
		Dim switch As Long
		Dim sign As Integer

		Try

			If Ascending = True Then
				sign = 1
			Else
				sign = -1
			End If

			' Gaps halve down to 1, e.g. 10 rows use gaps 5, 2, 1; the final gap of 1 is a plain
			' bubble pass, so the result is fully sorted.
			gap = (numRows \ 2)
			Do Until gap <= 0
				limit = numRows - 1 - gap
				Do
					switch = 0
					For i = 0 To limit
						' Multiplying by sign turns the same comparison into a descending sort
						' when sign is -1.
						If SortArray(i) * sign > SortArray(i + gap) * sign Then
							Swap(SortArray(i), SortArray(i + gap))
							switch = i
						End If
					Next i
					' Each repeat only rescans up to the last swap, since pairs past it are
					' already in order for this gap.
					limit = switch - gap
				Loop Until switch = 0
				gap = gap \ 2
			Loop

		Catch
		End Try

	End Sub

	''' <summary>
	''' Untyped ByRef parameters are Object, so array elements are boxed and converted back to
	''' Double when written out.
	''' </summary>
	Private Shared Sub Swap(ByRef Var1, ByRef Var2)

		Dim Temp As Object
		Temp = Var1
		Var1 = Var2
		Var2 = Temp

	End Sub

#End Region

	Public Shared Sub GetCursorSelNoSel( _
	  ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, _
	  ByRef pCursor As ESRI.ArcGIS.Geodatabase.ICursor, _
	  Optional ByRef numRows As Long = 0, _
	  Optional ByRef UsingSelection As Boolean = False)

		Dim pTS As ITableSelection
		Dim vSelSet As ISelectionSet

		Try
			' Get the subselection if it exists

			If TypeOf pTable Is IFeatureLayer Or TypeOf pTable Is IStandaloneTable Then
				' If pTable is neither a feature layer nor a standalone table, pCursor and numRows
				' are left as passed in.
				pTS = pTable
				vSelSet = pTS.SelectionSet
				' With nothing selected the whole table is read and numRows is its full row count.
				If vSelSet.Count = 0 Then
					pCursor = pTable.Search(Nothing, False)
					numRows = pTable.RowCount(Nothing)
					UsingSelection = False
				Else
					' Deal with the possibility that there are selected shapes, but not
					' necessarily a subselection.
					vSelSet.Refresh()
					vSelSet.Search(Nothing, False, pCursor)
					numRows = vSelSet.Count
					UsingSelection = True
				End If
			End If

		Catch ex As Exception
		End Try

	End Sub

	Public Shared Function ReturnStandAlonetable(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal sTableName As String) As ESRI.ArcGIS.Carto.IStandaloneTable
		Try
			Dim pSATableColl As ESRI.ArcGIS.Carto.IStandaloneTableCollection
			Dim pSATable As ESRI.ArcGIS.Carto.IStandaloneTable
			pSATableColl = pMap
			For Index = 0 To pSATableColl.StandaloneTableCount - 1
				pSATable = pSATableColl.StandaloneTable(Index)
				' Invalid tables are skipped so their names are never compared; the match ignores
				' case.
				If pSATable.Valid Then
					If StrComp(sTableName, pSATable.Name, CompareMethod.Text) = 0 Then
						Return pSATable
					End If
				End If
			Next
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	Public Shared Function AccumulateFieldValuesObj(ByVal Operation As ApHydroConfig.ApSummarizeOperation, ByVal pObjSet As ISet, _
	ByVal sField As String, ByRef dAccumulate As Double) As Long

		Try
			' Cycle through the row list and sum up the values
			Dim pRow As IRow
			Dim iFieldIndex As Integer
			Dim dVals() As Double
			Dim numRows As Long
			pRow = pObjSet.Next
			' The field index comes from the first row, so every row in the set must share that
			' schema; an empty set fails here and returns -1.
			iFieldIndex = pRow.Fields.FindField(sField)
			Do While Not pRow Is Nothing

				' Now we have to add a value to the stack if it's not null.
				If Not IsDBNull(pRow.Value(iFieldIndex)) Then
					' Null values are skipped, so counts and means cover non-null values only.
					ReDim Preserve dVals(numRows)

					dVals(numRows) = pRow.Value(iFieldIndex)
					numRows = numRows + 1
				End If

				pRow = pObjSet.Next

			Loop

			dAccumulate = GetStatistics(dVals, numRows, Operation)
			AccumulateFieldValuesObj = 0
		Catch ex As Exception
			AccumulateFieldValuesObj = -1
		End Try

	End Function

	Public Shared Function AccumulateFieldValuesWeightedAverageObj(ByVal pObjSet As ISet, ByVal sSourceField As String, _
				   ByVal sWeightedField As String, ByRef dAccumulate As Double) As Long

		Try

			Dim iSourceFieldIndex As Integer
			Dim iWeightedFieldIndex As Integer
			Dim pRow As IRow
			Dim dSum As Double
			Dim dWeightedSum As Double

			pRow = pObjSet.Next
			' An empty set fails here and returns -1 with dAccumulate unchanged.
			iSourceFieldIndex = pRow.Fields.FindField(sSourceField)
			iWeightedFieldIndex = pRow.Fields.FindField(sWeightedField)
			Do While Not pRow Is Nothing

				' Add the weighted value to the sums if neither value is null.
				If Not IsDBNull(pRow.Value(iSourceFieldIndex)) Then
					If Not IsDBNull(pRow.Value(iWeightedFieldIndex)) Then
						dSum = dSum + (pRow.Value(iSourceFieldIndex) * _
						pRow.Value(iWeightedFieldIndex))
						dWeightedSum = dWeightedSum + pRow.Value(iWeightedFieldIndex)
					End If
				End If

				pRow = pObjSet.Next

			Loop

			' When the total weight is 0 dAccumulate keeps its previous value.
			If dWeightedSum <> 0 Then
				dAccumulate = dSum / dWeightedSum
			End If

			AccumulateFieldValuesWeightedAverageObj = 0

		Catch ex As Exception
			AccumulateFieldValuesWeightedAverageObj = -1
		End Try

	End Function

	''' <summary>
	''' Trace through a network by matching from and To nodes
	''' </summary>
	''' <param name="lineFeature">Input line feature</param>
	''' <param name="lineFC">Input line feature class</param>
	''' <param name="upstream">Trace upstream or downstream</param>
	''' <param name="fromNodeField">From node field</param>
	''' <param name="toNodeField">To node field</param>
	''' <param name="linkHash">Receives the object IDs of the traced features</param>
	''' <param name="exMessage">Receives the error text if the trace fails</param>
	''' <returns>True if the trace completed</returns>
	Public Shared Function TraceByFromNodeToNode(ByVal lineFeature As IFeature, ByVal lineFC As IFeatureClass, _
	  ByVal upstream As Boolean, ByVal fromNodeField As String, ByVal toNodeField As String, _
	  ByRef linkHash As Hashtable, ByRef exMessage As String) As Boolean
		Dim pFeatureCursor As IFeatureCursor
		Dim pNewFeature As IFeature
		Dim pJunctionFeature As IFeature
		Dim nodeHash As Hashtable

		Try
			Dim nodeValue As Object
			Dim pQueryFilter As IQueryFilter
			Dim nodeIndex As Integer
			Dim connectedHash As Hashtable
			Dim lJunctionFeatureOID As Long

			If upstream Then
				nodeIndex = lineFeature.Fields.FindField(fromNodeField)
			Else
				nodeIndex = lineFeature.Fields.FindField(toNodeField)
			End If
			lineFeature.Fields.FindField(toNodeField)

			' Okay, we have two better be fields or it'll never work.

			' Create a hash table to check for duplicate connectivity.
			nodeHash = New Hashtable

			' Add one to the count for the feature that is in question.
			nodeHash.Add(CLng(lineFeature.OID), lineFeature)

			' Walk through the records.

			connectedHash = New Hashtable
			' add one so you don't drop the original feature from the line layer.

			connectedHash = CType(nodeHash.Clone(), Hashtable)

			' The start feature is put in linkHash first so no match can queue it again; linkHash
			' must already be created by the caller.
			linkHash.Add(CLng(lineFeature.OID), CLng(lineFeature.OID))
			Dim lObjectID As Long
			Dim stopNow As Boolean = False
			While stopNow = False
				' Each round visits the current frontier; upstream it looks for lines whose to-node
				' equals a frontier feature's from-node value, so the trace moves to lines that end
				' where the frontier line starts. Downstream the two node fields swap roles.
				For Each lObjectID In nodeHash.Keys
					' Get the feature for that Object.
					lJunctionFeatureOID = lObjectID
					pJunctionFeature = CType(nodeHash.Item(lJunctionFeatureOID), IFeature)

					' Get a value so we can query the related records.
					nodeValue = pJunctionFeature.Value(nodeIndex)
					If Not IsDBNull(nodeValue) Then
						pQueryFilter = New QueryFilter

						' With a node value of 42 the filter reads "<toNodeField> = 42" upstream
						' ("<fromNodeField> = 42" downstream); the value is added unquoted.
						pQueryFilter.WhereClause = If(upstream, toNodeField, fromNodeField) & " = " & nodeValue
						pFeatureCursor = lineFC.Search(pQueryFilter, False)
						' Now we need to check to see if this relates to a feature we've already cataloged.   
						' Handles duplicate links or duplicate records that would produce unexpected
						' and difficult to find errors.
						pNewFeature = pFeatureCursor.NextFeature
						Do While Not pNewFeature Is Nothing
							' A line already in linkHash is never queued again, so duplicate
							' records or loops in the node graph cannot make the trace revisit
							' features.
							If Not linkHash.ContainsKey(CLng(pNewFeature.OID)) Then

								linkHash.Add(CLng(pNewFeature.OID), CLng(pNewFeature.OID))
								connectedHash.Add(CLng(pNewFeature.OID), pNewFeature)
							End If
							pNewFeature = pFeatureCursor.NextFeature
						Loop
						If Not pFeatureCursor Is Nothing Then
							Marshal.ReleaseComObject(pFeatureCursor)
							pFeatureCursor = Nothing
						End If
					End If
				Next

				connectedHash.Remove(CLng(pJunctionFeature.OID))

				If connectedHash.Count = 0 Then stopNow = True

				nodeHash = CType(connectedHash.Clone(), Hashtable)

			End While

			TraceByFromNodeToNode = True

		Catch ex As Exception
			' On failure exMessage gets the full exception text with stack trace, and linkHash
			' keeps every ID added before the error.
			exMessage = ex.ToString
			TraceByFromNodeToNode = False
		Finally
			nodeHash = Nothing
			If Not pFeatureCursor Is Nothing Then
				Marshal.ReleaseComObject(pFeatureCursor)
				pFeatureCursor = Nothing
			End If
		End Try
	End Function

End Class
