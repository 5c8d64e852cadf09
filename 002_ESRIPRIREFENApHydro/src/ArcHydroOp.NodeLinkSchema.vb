Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>-Arc Hydro methods for processing SchemaNetwork layers-</summary>
Partial Public Class ArcHydroOp


#Region "SchemaNode/SchemaLink Generation"

    ''' <summary>
    ''' Builds the schematic network in two passes. First, each SchemaPoly basin is linked to its
    ''' outlet junction (link type 1). Then each SchemaJunction is linked to its NextDownID junction
    ''' (link type 2). Returns 20000 on cancel and otherwise the default 0. Errors and the
    ''' skipped-feature warning come back only through exMessage.
    ''' </summary>
    Public Shared Function GenerateNodeLinkSchema(ByVal apLayers As ApFramework.ApLayers, ByVal debug As Integer, _
                                                  ByRef trackcancel As esriSystem.ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As Integer
        Dim pStepProgressor As esriSystem.IStepProgressor
        Dim pGPUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim lErr As Integer
        Dim lCount As Long
        Dim lMaxLoop As Long
        Dim sMsg As String
        Dim warningMsg As String
        Dim count = 0

        Dim pHydroJct As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pHydroJctFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pNextHydroJct As ESRI.ArcGIS.Geodatabase.IFeature
        Dim vLinkFlowType As Object
        Dim vFromNodeID As Object
        Dim pFromNode As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFromNodeCirc As ESRI.ArcGIS.Geometry.IArea
        Dim pFromPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pNextFromNodeCirc As ESRI.ArcGIS.Geometry.IArea
        Dim newLink As ESRI.ArcGIS.Geometry.ILine
        Dim newLinkToNode As Object
        Dim pToNode As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pToPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pNextToPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pLinks As ESRI.ArcGIS.Geometry.ISegmentCollection
        Dim vNextFromID As Object
        Dim vNextToID As Object

        Dim pHydroJctFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pHydroJctFeatureC As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pNextHydroJctFeatureC As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim _file As System.IO.StreamWriter

        Try
            Dim pUtilsGen As New ApFramework.ApUtilsGen()

            sMsg = ""
            lErr = 0
            pFeatureClass = Nothing
            pStepProgressor = Nothing
            pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            ''''''''''''''''''''''''''''''''''''''''''''''
            'Set up collections
            Dim SchemaNodes As ApFramework.dCollection
            Dim SchemaNodeIDs As ApFramework.dCollection
            Dim NextLink As Object

            SchemaNodes = New ApFramework.dCollection
            SchemaNodeIDs = New ApFramework.dCollection

            ''''''''''''''''''''''''''''''''''''''''
            'SchemaPoly layer specifics
            Dim bHasSchemaPoly = False
            Dim pSchemaPolyFeatureClass As IFeatureClass
            Dim psFields As ApFramework.ApField
            Dim lSchemaPoly_HydroIDFld As Integer, lSchemaPoly_JunctionIDFld As Integer

            Dim pSchemaPolyLayer As ApFramework.ApLayer
            pSchemaPolyLayer = apLayers.GetApLayerByTagName("SchemaPoly")
            ' SchemaPoly is optional; without it only the junction-to-junction pass runs.
            If (pSchemaPolyLayer IsNot Nothing AndAlso pSchemaPolyLayer.pLayer IsNot Nothing) Then
                bHasSchemaPoly = True

                pSchemaPolyFeatureClass = CType(pSchemaPolyLayer.pLayer, IFeatureLayer).FeatureClass
                psFields = pSchemaPolyLayer.Fields.GetApFieldByTagName("HYDROID")
                lSchemaPoly_HydroIDFld = pSchemaPolyFeatureClass.FindField(psFields.Name)
                psFields = pSchemaPolyLayer.Fields.GetApFieldByTagName("JUNCTIONID")
                lSchemaPoly_JunctionIDFld = pSchemaPolyFeatureClass.FindField(psFields.Name)

            Else
                bHasSchemaPoly = False
            End If

            ''''''''''''''''''''''''''''''''''''''''''''
            'SchemaJunction layer specifics
            Dim pSchemaJunctionLayer As ApFramework.ApLayer
            pSchemaJunctionLayer = apLayers.GetApLayerByTagName("SchemaJunction")
            ' Unlike SchemaPoly, the junction, node and link layers are not checked. A missing one
            ' throws, and the catch block reports it through exMessage.
            Dim pSchemaJunctionFeatureClass As IFeatureClass = CType(pSchemaJunctionLayer.pLayer, IFeatureLayer).FeatureClass

            Dim SchemaJunction_HydroIDFld As Integer
            Dim psField As ApFramework.ApField = pSchemaJunctionLayer.Fields.GetApFieldByTagName("HYDROID")
            ' psField keeps the SchemaJunction HYDROID field; both passes use its name to look up
            ' a junction by HydroID.
            SchemaJunction_HydroIDFld = pSchemaJunctionFeatureClass.FindField(psField.Name)

            Dim SchemaJunction_NextDownIDFld As Integer
            Dim psNextDownIDField As ApFramework.ApField = pSchemaJunctionLayer.Fields.GetApFieldByTagName("NEXTDOWNID")
            SchemaJunction_NextDownIDFld = pSchemaJunctionFeatureClass.FindField(psNextDownIDField.Name)

            Dim SchemaJunction_SchemaRoleFld As Integer
            Dim psSchemaRoleField As ApFramework.ApField = pSchemaJunctionLayer.Fields.GetApFieldByTagName("SCHEMAROLE")
            SchemaJunction_SchemaRoleFld = -1
            ' When the SCHEMAROLE field is absent, FindField leaves this at -1 and the role filter
            ' below is not applied.
            SchemaJunction_SchemaRoleFld = pSchemaJunctionFeatureClass.FindField(psSchemaRoleField.Name)

            Dim pHydroJctFeatureClassN As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim lNextHydroJctID As Long
            Dim pHydroJctQueryFilter As IQueryFilter

            ''''''''''''''''''''''''''''''''''''''''''''''
            'SchemaNode layer specifics
            Dim pSchemaNodeLayer As ApFramework.ApLayer
            pSchemaNodeLayer = apLayers.GetApLayerByTagName("SchemaNode")
            Dim pSchemaNodeFeatureClass As IFeatureClass = CType(pSchemaNodeLayer.pLayer, IFeatureLayer).FeatureClass

            Dim SchemaNode_FeatureIDFld As Integer
            Dim psSchemaNodeField As ApFramework.ApField = pSchemaNodeLayer.Fields.GetApFieldByTagName("FEATUREID")
            SchemaNode_FeatureIDFld = pSchemaNodeFeatureClass.FindField(psSchemaNodeField.Name)

            Dim SchemaNode_SrcTypeFld As Integer
            psSchemaNodeField = pSchemaNodeLayer.Fields.GetApFieldByTagName("SRCTYPE")
            SchemaNode_SrcTypeFld = pSchemaNodeFeatureClass.FindField(psSchemaNodeField.Name)

            Dim SchemaNode_HydroIDFld As Integer
            psFields = pSchemaNodeLayer.Fields.GetApFieldByTagName("HYDROID")
            SchemaNode_HydroIDFld = pSchemaNodeFeatureClass.FindField(psFields.Name)

            '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            'SchemaLink layer specifics
            Dim pSchemaLinkLayer As ApFramework.ApLayer
            pSchemaLinkLayer = apLayers.GetApLayerByTagName("SchemaLink")
            Dim pSchemaLinkFeatureClass As IFeatureClass = CType(pSchemaLinkLayer.pLayer, IFeatureLayer).FeatureClass

            Dim SchemaLink_LinkTypeFld As Integer
            psFields = pSchemaLinkLayer.Fields.GetApFieldByTagName("LINKTYPE")
            SchemaLink_LinkTypeFld = pSchemaLinkFeatureClass.FindField(psFields.Name)

            Dim SchemaLink_FromNodeIDFld As Integer
            psFields = pSchemaLinkLayer.Fields.GetApFieldByTagName("FROMNODEID")
            SchemaLink_FromNodeIDFld = pSchemaLinkFeatureClass.FindField(psFields.Name)

            Dim SchemaLink_ToNodeIDFld As Integer
            psFields = pSchemaLinkLayer.Fields.GetApFieldByTagName("TONODEID")
            SchemaLink_ToNodeIDFld = pSchemaLinkFeatureClass.FindField(psFields.Name)

            ''''''''''''''''''''''''''''''''''''''''''''''''''
            Dim pUniqueIDGen As New ApUniqueIDMgr.ApUIDGen()

            'Track features that can't find an upstream/downstream node
            Dim errCount As Long
            errCount = 0

            ' Node and link features are created inside this edit session. It is closed with False
            ' on normal completion and with True on cancel or from the catch block.
            pGPUtilities.SetupEditSession(pSchemaLinkFeatureClass)
            Dim logFilePath As String
            Try
                ' If trackcancel does not also implement IStepProgressor, the cast fails and is
                ' ignored. Cancellation still works, but no progress is shown.
                If Not trackcancel Is Nothing Then pStepProgressor = trackcancel
            Catch ex As Exception

            End Try

            logFilePath = System.IO.Path.GetTempPath() & "\SchemaGeneration.log"

            ' Every skipped feature is written here by ObjectID, and the path is returned in the
            ' warning message.
            _file = ApFramework.ApConfigBasic.OpenTextFileAsWriterStream(logFilePath, IO.FileMode.Create)

            Dim pCentroidPt As ESRI.ArcGIS.Geometry.IPoint
            Dim pBasinJct As ESRI.ArcGIS.Geometry.IPoint
            Dim basinLink As ESRI.ArcGIS.Geometry.ILine
            Dim lBasinHydroID As Long
            Dim lBasinJctHydroID As Long
            Dim lSchemaJctHydroID As Long
            Dim counter As Long

            ' For all basin polygons in the SchemaPoly Layer, find the matching node in the SchemaJunction Layer
            If bHasSchemaPoly Then
                lCount = CType(pSchemaPolyFeatureClass, ITable).RowCount(Nothing)
                ' Set the properties of the Step Progressor
                If Not pStepProgressor Is Nothing Then
                    ' Ranges are set only when the class has rows; the message is updated either
                    ' way.
                    If lCount > 0 Then
                        pStepProgressor.MaxRange = lCount
                        pStepProgressor.MinRange = 1
                        pStepProgressor.Message = "Looping through basins"
                        pStepProgressor.StepValue = 1
                        pStepProgressor.Position = 0
                    End If
                    pStepProgressor.Message = "Finding links for " & pSchemaPolyFeatureClass.AliasName
                End If

                pCentroidPt = New ESRI.ArcGIS.Geometry.PointClass()
                basinLink = New ESRI.ArcGIS.Geometry.LineClass()

                ' False gives a non-recycling cursor, so the current basin feature stays valid
                ' while the junction lookup cursor is read.
                pHydroJctFeatureCursor = pSchemaPolyFeatureClass.Search(Nothing, False)


                pHydroJctFeat = pHydroJctFeatureCursor.NextFeature()
                counter = 0

                _file.WriteLine("Processing " & pSchemaPolyFeatureClass.AliasName)

                While Not pHydroJctFeat Is Nothing
                    counter += 1
                    If Not trackcancel Is Nothing Then
                        If Not trackcancel.Continue Then
                            pGPUtilities.CleanupEditSession(True)
                            exMessage = "Operation cancelled by the user!"
                            GenerateNodeLinkSchema = 20000
                            ' Exit Function still runs the Finally block, which hides the
                            ' progressor, releases the cursors and closes the log.
                            Exit Function
                        End If
                    End If

                    If IsDBNull(pHydroJctFeat.Value(lSchemaPoly_HydroIDFld)) Then
                        _file.WriteLine("HydroID is Null for OID = " & pHydroJctFeat.OID)
                        errCount += 1
                        ' Every skip jumps to cont rather than Continue, because cont releases the
                        ' lookup cursor and advances the outer cursor and progressor; bypassing it
                        ' would loop forever on the same feature.
                        GoTo cont
                    Else
                        lBasinHydroID = pHydroJctFeat.Value(lSchemaPoly_HydroIDFld)
                    End If


                    If IsDBNull(pHydroJctFeat.Value(lSchemaPoly_JunctionIDFld)) Then
                        ' A null JunctionID becomes -1, so a stored -1 is treated the same as null
                        ' and the basin is skipped.
                        lBasinJctHydroID = -1
                    Else
                        lBasinJctHydroID = pHydroJctFeat.Value(lSchemaPoly_JunctionIDFld)
                    End If

                    If lBasinJctHydroID = -1 Then
                        _file.WriteLine("JunctionID is Null for OID = " & pHydroJctFeat.OID)
                        errCount += 1
                        GoTo cont
                    End If

                    pHydroJctQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter()
                    ' The ID is numeric, so it is concatenated without quotes. Example: with a
                    ' field named HydroID and a JunctionID of 42, the clause is "HydroID = 42".
                    pHydroJctQueryFilter.WhereClause = psField.Name & " = " & lBasinJctHydroID & ""

                    pNextHydroJctFeatureC = pSchemaJunctionFeatureClass.Search(pHydroJctQueryFilter, False)
                    ' Only the first match is used if several junctions share the HydroID.
                    pNextHydroJct = pNextHydroJctFeatureC.NextFeature()

                    If pNextHydroJct Is Nothing Then
                        _file.WriteLine("No matching junction found in SchemaJunction for OID = " & pHydroJctFeat.OID)
                        errCount += 1
                        GoTo cont
                    End If

                    'Set up the point and lines
                    pCentroidPt = CType(pHydroJctFeat.Shape, ESRI.ArcGIS.Geometry.IArea).Centroid
                    pToPoint = CType(pNextHydroJct.Shape, ESRI.ArcGIS.Geometry.IPoint)

                    basinLink = New ESRI.ArcGIS.Geometry.LineClass()
                    basinLink.PutCoords(pCentroidPt, pToPoint)

                    pLinks = New ESRI.ArcGIS.Geometry.PolylineClass()
                    pLinks.AddSegment(CType(basinLink, ESRI.ArcGIS.Geometry.ISegment), Type.Missing, Type.Missing)

                    'Check for HydroID field
                    If IsDBNull(pNextHydroJct.Value(SchemaJunction_HydroIDFld)) Then
                        _file.WriteLine("HydroID is Null for SchemaJunctionm with OID = " & pNextHydroJct.OID)
                        errCount += 1
                        GoTo cont
                    Else
                        lSchemaJctHydroID = pNextHydroJct.Value(SchemaJunction_HydroIDFld)
                    End If

                    'Check for basinID Key
                    If SchemaNodeIDs.GetValueString(lBasinHydroID, "") = "" Then
                        'Add the node
                        SchemaNodeIDs.Add("1", lBasinHydroID)
                        ' SchemaNodeIDs only records which HydroIDs already have a node; its
                        ' "1"/"2" values are never read back. SchemaNodes maps the source HydroID
                        ' to the new node's HYDROID, which links then use as from/to IDs. Source
                        ' type 1 marks a basin node.
                        NextLink = SchemaNodeAdd(pSchemaNodeFeatureClass, SchemaNode_FeatureIDFld, SchemaNode_HydroIDFld, SchemaNode_SrcTypeFld, lBasinHydroID, 1, pCentroidPt, pUniqueIDGen)
                        SchemaNodes.Add(NextLink, lBasinHydroID)
                    Else
                        NextLink = SchemaNodes.GetValueString(lBasinHydroID, "")
                    End If

                    'Check for SchemaJunction HydroID Key
                    If SchemaNodeIDs.GetValueString(lSchemaJctHydroID, "") = "" Then
                        'Add the node
                        SchemaNodeIDs.Add("2", lSchemaJctHydroID)
                        ' Several basins can drain to one junction, so the junction node is
                        ' created once and reused afterwards. Source type 2 marks a junction node.
                        vNextFromID = SchemaNodeAdd(pSchemaNodeFeatureClass, SchemaNode_FeatureIDFld, SchemaNode_HydroIDFld, SchemaNode_SrcTypeFld, lSchemaJctHydroID, 2, pToPoint, pUniqueIDGen)
                        SchemaNodes.Add(vNextFromID, lSchemaJctHydroID)
                    Else
                        vNextFromID = SchemaNodes.GetValueString(lSchemaJctHydroID, "")
                    End If

                    'Linetype 1, create link between basin and jct within basin
                    SchemaLinkAdd(pSchemaLinkFeatureClass, SchemaLink_LinkTypeFld, SchemaLink_FromNodeIDFld, _
                        SchemaLink_ToNodeIDFld, NextLink, vNextFromID, 1, pLinks, pUniqueIDGen)

' Reached both normally and by every skip in this pass; the inner cursor is released here each
' iteration so cursors do not accumulate.
cont:
                    If Not pNextHydroJctFeatureC Is Nothing Then
                        Marshal.ReleaseComObject(pNextHydroJctFeatureC)
                        pNextHydroJctFeatureC = Nothing
                    End If

                    pHydroJctFeat = pHydroJctFeatureCursor.NextFeature()
                    If Not pStepProgressor Is Nothing Then
                        pStepProgressor.Step()
                        pStepProgressor.Message = "Finding basin link " & counter & ".. Hit Esc to Cancel"
                    End If

                End While
                'End of For each basin polygon in the SchemaPoly layer
                If Not pHydroJctFeatureCursor Is Nothing Then
                    Marshal.ReleaseComObject(pHydroJctFeatureCursor)
                    pHydroJctFeatureCursor = Nothing
                End If
            End If 'End of if statement for existence of SchemaPoly

            ' For all flow junctions in the SchemaJunction Layer containing a NextDownID, update SchemaLink
            lCount = CType(pSchemaJunctionFeatureClass, ITable).RowCount(Nothing)
            ' Set the properties of the Step Progressor
            If Not pStepProgressor Is Nothing Then
                If lCount > 0 Then
                    pStepProgressor.MaxRange = lCount
                    pStepProgressor.MinRange = 1
                    pStepProgressor.Message = "Looping through junctions"
                    pStepProgressor.StepValue = 1
                    pStepProgressor.Position = 0
                End If
                pStepProgressor.Message = "Finding links for " & pSchemaJunctionFeatureClass.AliasName
            End If

            Dim pJctQueryFilter As IQueryFilter
            pJctQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter()
            ' Only junctions that name a downstream junction are visited, and where SCHEMAROLE
            ' exists, rows with role 0 are excluded. Example: "NextDownID <> -1 and SchemaRole <>
            ' 0".
            pJctQueryFilter.WhereClause = psNextDownIDField.Name & " <> " & -1 & ""
            If SchemaJunction_SchemaRoleFld <> -1 Then
                pJctQueryFilter.WhereClause = pJctQueryFilter.WhereClause & " and " & psSchemaRoleField.Name & " <> " & 0 & ""
            End If

            pHydroJctFeatureCursor = pSchemaJunctionFeatureClass.Search(pJctQueryFilter, False)

            pHydroJctFeat = pHydroJctFeatureCursor.NextFeature()
            counter = 0

            While Not pHydroJctFeat Is Nothing
                counter += 1
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        pGPUtilities.CleanupEditSession(True)
                        exMessage = "Operation cancelled by the user!"
                        GenerateNodeLinkSchema = 20000
                        Exit Function
                    End If
                End If

                If IsDBNull(pHydroJctFeat.Value(SchemaJunction_NextDownIDFld)) Then
                    ' Same -1 sentinel as in the basin pass; null and -1 are both logged as
                    ' missing.
                    lNextHydroJctID = -1
                Else
                    lNextHydroJctID = pHydroJctFeat.Value(SchemaJunction_NextDownIDFld)
                End If

                If lNextHydroJctID = -1 Then
                    _file.WriteLine("NextDownID is Null for SchemaJunction with OID = " & pHydroJctFeat.OID)
                    errCount += 1
                    ' Like cont above, finishloop releases the lookup cursor and advances the
                    ' outer cursor and progressor.
                    GoTo finishloop
                End If

                pHydroJctQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter()
                pHydroJctQueryFilter.WhereClause = psField.Name & " = " & lNextHydroJctID & ""

                pHydroJctFeatureC = pSchemaJunctionFeatureClass.Search(pHydroJctQueryFilter, False)

                pNextHydroJct = pHydroJctFeatureC.NextFeature()
                If pNextHydroJct Is Nothing Then
                    _file.WriteLine("No matching junction in SchemaJunction for OID = " & pHydroJctFeat.OID)
                    errCount += 1
                    GoTo finishloop
                End If

                ' ShapeCopy gives the link endpoints their own geometry rather than the stored
                ' features' shapes.
                pFromPoint = pHydroJctFeat.ShapeCopy
                pToPoint = pNextHydroJct.ShapeCopy
                newLink = New ESRI.ArcGIS.Geometry.LineClass()

                newLink.PutCoords(pFromPoint, pToPoint)

                pLinks = New ESRI.ArcGIS.Geometry.PolylineClass()
                pLinks.AddSegment(CType(newLink, ESRI.ArcGIS.Geometry.ISegment), Type.Missing, Type.Missing)

                'Search for existing FromNode and ToNode
                If IsDBNull(pHydroJctFeat.Value(SchemaJunction_HydroIDFld)) Then
                    _file.WriteLine("HydroID is Null for SchemaJunction with OID = " & pHydroJctFeat.OID)
                    errCount += 1
                    GoTo finishloop
                End If
                lSchemaJctHydroID = pHydroJctFeat.Value(SchemaJunction_HydroIDFld)
                ' This re-reads the HydroID of the junction found by that same ID, so the key is
                ' unchanged. It is used to find or create the to-node.
                lNextHydroJctID = pNextHydroJct.Value(SchemaJunction_HydroIDFld)

                ' A junction may already have a node from the basin pass or from an earlier
                ' junction, which keeps one node per HydroID across both passes.
                If SchemaNodeIDs.GetValueString(lSchemaJctHydroID, "") = "" Then
                    SchemaNodeIDs.Add("1", lSchemaJctHydroID)
                    NextLink = SchemaNodeAdd(pSchemaNodeFeatureClass, SchemaNode_FeatureIDFld, SchemaNode_HydroIDFld, SchemaNode_SrcTypeFld, lSchemaJctHydroID, 2, pFromPoint, pUniqueIDGen)
                    SchemaNodes.Add(NextLink, lSchemaJctHydroID)
                Else
                    NextLink = SchemaNodes.GetValueString(lSchemaJctHydroID, "")
                End If

                If SchemaNodeIDs.GetValueString(lNextHydroJctID, "") = "" Then
                    SchemaNodeIDs.Add("2", lNextHydroJctID)
                    newLinkToNode = SchemaNodeAdd(pSchemaNodeFeatureClass, SchemaNode_FeatureIDFld, SchemaNode_HydroIDFld, SchemaNode_SrcTypeFld, lNextHydroJctID, 2, pToPoint, pUniqueIDGen)
                    SchemaNodes.Add(newLinkToNode, lNextHydroJctID)
                Else
                    newLinkToNode = SchemaNodes.GetValueString(lNextHydroJctID, "")
                End If

                'Linetype 2, processing the connection between junctions (all flow junctions)
                SchemaLinkAdd(pSchemaLinkFeatureClass, SchemaLink_LinkTypeFld, SchemaLink_FromNodeIDFld, _
                    SchemaLink_ToNodeIDFld, NextLink, newLinkToNode, 2, pLinks, pUniqueIDGen)
finishloop:
                If Not pHydroJctFeatureC Is Nothing Then
                    Marshal.ReleaseComObject(pHydroJctFeatureC)
                    pHydroJctFeatureC = Nothing
                End If

                pHydroJctFeat = pHydroJctFeatureCursor.NextFeature()
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Finding junction link " & counter & ".. Hit Esc to Cancel"
                End If

            End While

            'End of For each FlowJunction in the SchemaJunction layer
            If Not pHydroJctFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pHydroJctFeatureCursor)
                pHydroJctFeatureCursor = Nothing
            End If


            ' Reached only when both passes complete; cancellation and exceptions leave the
            ' function before this point.
            pGPUtilities.CleanupEditSession(False)

            'Send warning back to the caller as exception message
            If errCount > 0 Then
                ' Set only when something was skipped, and it overwrites nothing else, since
                ' exMessage is otherwise not assigned on success.
                warningMsg = "Warning: Some features were not processed.  Downstream feature for them could not be determined." & vbCrLf
                warningMsg = warningMsg & "The ObjectIDs for these features have been written to " & logFilePath
                exMessage = warningMsg
            End If

        Catch ex As Exception

            pGPUtilities.CleanupEditSession(True)

            exMessage = ex.Message
        Finally
            If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()

            If Not pHydroJctFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pHydroJctFeatureCursor)
                pHydroJctFeatureCursor = Nothing
            End If
            If Not pHydroJctFeatureC Is Nothing Then
                Marshal.ReleaseComObject(pHydroJctFeatureC)
                pHydroJctFeatureC = Nothing
            End If
            If Not pNextHydroJctFeatureC Is Nothing Then
                Marshal.ReleaseComObject(pNextHydroJctFeatureC)
                pNextHydroJctFeatureC = Nothing
            End If


            If (_file IsNot Nothing) Then
                _file.Close()
                _file = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Creates one SchemaNode at a copy of pPoint and returns the value stored in iHydroIDFld. Any
    ''' exception is passed on to the caller.
    ''' </summary>
    Private Shared Function SchemaNodeAdd(ByVal pSchemaNodeFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
    ByVal iFeatureIDFld As Integer, ByVal iHydroIDFld As Integer, ByVal iSrcTypeFld As Integer, ByVal lFeatureID As Long, _
    ByVal iSrcType As Integer, ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef apUniqueIDGen As ApUniqueIDMgr.ApUIDGen) As Object
        Try
            Dim lNewSchemaNode As ESRI.ArcGIS.Geodatabase.IFeature
            Dim jetID As Integer

            'Check for HydroID field
            Dim hydroIDField As Integer
            ' This uses the tagged field passed in as iHydroIDFld. A fresh unique ID is only
            ' generated and written when that field exists.
            hydroIDField = iHydroIDFld

            'Generate the JETID key if the HYDROID field was defined
            If hydroIDField > -1 Then
                jetID = apUniqueIDGen.GetUniqueIDWK(pSchemaNodeFeatureClass.AliasName, "HYDROID", pSchemaNodeFeatureClass, 1, "", "")
            End If

            lNewSchemaNode = pSchemaNodeFeatureClass.CreateFeature
            Dim pNewNodePt As ESRI.ArcGIS.Geometry.IPoint
            pNewNodePt = New ESRI.ArcGIS.Geometry.PointClass()

            ' Only X and Y are copied into a new point, so the node does not share the caller's
            ' geometry object and carries no Z or M.
            pNewNodePt.X = pPoint.X
            pNewNodePt.Y = pPoint.Y

            With lNewSchemaNode
                .Value(iFeatureIDFld) = lFeatureID
                .Value(iSrcTypeFld) = iSrcType

                ' Shape the Node
                .Shape = pNewNodePt

                'Update the HYDROID field if it is defined
                If hydroIDField > -1 Then
                    .Value(hydroIDField) = jetID
                End If

            End With

            ' The return value is read after Store, so it reflects the HYDROID as saved.
            lNewSchemaNode.Store()

            'Return the HYDROID of the new SchemaNode
            SchemaNodeAdd = lNewSchemaNode.Value(iHydroIDFld)

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates one SchemaLink between two node IDs with the given link type. It returns nothing,
    ''' and the callers ignore the result; exceptions are passed on to the caller.
    ''' </summary>
    Public Shared Function SchemaLinkAdd(ByVal pSchemaLinkFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
    ByVal iLinkTypeFld As Integer, ByVal iFromNodeIDFld As Integer, ByVal iToNodeIDFld As Integer, _
     ByVal vFromNode As Object, ByVal vToNode As Object, ByVal iLinkType As Integer, _
     ByVal pPolyline As ESRI.ArcGIS.Geometry.IPolyline, ByRef apUniqueIDGen As ApUniqueIDMgr.ApUIDGen) As Object

        Try
            Dim lNewSchemaLink As ESRI.ArcGIS.Geodatabase.IFeature
            Dim jetID As Integer

            'Check for HydroID field
            Dim hydroIDField As Integer
            ' The literal "HYDROID" field decides whether a unique ID is generated.
            hydroIDField = pSchemaLinkFeatureClass.FindField("HYDROID")

            'Generate the JETID key if the HYDROID field was defined
            If hydroIDField > -1 Then
                jetID = apUniqueIDGen.GetUniqueIDWK(pSchemaLinkFeatureClass.AliasName, "HYDROID", pSchemaLinkFeatureClass, 1, "", "")
            End If

            lNewSchemaLink = pSchemaLinkFeatureClass.CreateFeature()
            With lNewSchemaLink
                .Value(iLinkTypeFld) = iLinkType
                .Value(iFromNodeIDFld) = vFromNode
                .Value(iToNodeIDFld) = vToNode

                ' Callers pass an ISegmentCollection built from a new Polyline, which is accepted
                ' here as IPolyline.
                .Shape = pPolyline

                'Update the HYDROID field if it is defined
                If hydroIDField > -1 Then
                    .Value(hydroIDField) = jetID
                End If

            End With

            lNewSchemaLink.Store()

        Catch ex As Exception
            Throw
        End Try

    End Function
#End Region
End Class
