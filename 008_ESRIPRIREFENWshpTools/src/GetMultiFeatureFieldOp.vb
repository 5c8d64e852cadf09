' Copies, for one watershed, each feature of a configured input layer that intersects the
' watershed into a configured output table or feature class, and tags each new row with the
' watershed's HydroID as its drain id. Evaluate and the public GetGlobalParameter differ only in
' which supporting-data entry supplies the watershed and whether an error names the local or
' global watershed. Both hand off to the private GetGlobalParameter overload. That overload checks
' the layer setup, maps source to destination field indexes by tag name, deletes earlier rows for
' the same drain id, then runs an intersect search and writes one output row per hit. Messages
' build up in the shared dCollection's MSG entry, and the return value is 0 on success and 1 on
' failure.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Forms

''' <summary>
''' The Guid and ProgId attributes, together with the constants below, set the COM identity under
''' which this operation is registered.
''' </summary>
<Guid("e7337d52-5d3a-404b-b2e7-dcb3bcd21a97")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.WSHPTools.GetMultiFeatureFieldOp")> _
Public Class GetMultiFeatureFieldOp
    Implements IWSHParamOp

    ''' <summary>
    ''' Assigned from the PROGMGR entry on every call that gets past the first layer check, so it
    ''' holds the manager from the most recent call.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr

#Region "COM IWSHParamOp Registration"
    ''' <summary>
    ''' ClassId repeats the Guid attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "e7337d52-5d3a-404b-b2e7-dcb3bcd21a97"
    Public Const InterfaceId As String = "1726f6ce-a409-43ba-8c6c-35350c43cbe5"
    Public Const EventsId As String = "b4fe4414-aca5-44e9-8759-158e05b17c36"
#End Region

    ''' <summary>
    ''' Created on May. 05, 2011
    ''' Copies the features intersecting the watershed for a multi-feature parameter.
    ''' The output is saved in the output layer/table fields.
    ''' pApField has to contain a multi-feature parameter  defined in the XML file
    ''' The XML has to defined an input and output layer
    ''' </summary>
    ''' <param name="pApField">Represents an AppField defined in the XML.</param>
    ''' <param name="pRaster">Currently no used, set it to nothing.</param>
    ''' <param name="pZonalRaster">Currently no used, set it to nothing.</param>
    ''' <param name="pPolygon">Currently no used, set it to nothing.</param>
    ''' <param name="dSupportingData">Contains collection of globally used objects, including the watershed feature and the message string.</param>
    ''' <param name="messages">Currently no used, set it to nothing.</param>
    ''' <returns>0 if successful and 1 if the function fails</returns>
    ''' <remarks>You need to have assigned an input layer/table and an output layer/table to each paramter.</remarks>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Try

            Evaluate = 0
            Dim pWshFeature As IFeature
            Dim bGlobal As Boolean = False

            ' If the LOCALFEATURE lookup or the cast throws, the Catch below returns 1 without
            ' writing to MSG.
            pWshFeature = _
                        CType(dSupportingData.GetValue("LOCALFEATURE"), IFeature)

            ' The LOCALFEATURE entry is used with bGlobal False, so errors are labelled "local".
            ' Exceptions are caught here and reported by returning 1.
            Evaluate = GetGlobalParameter(pApField, pWshFeature, dSupportingData, bGlobal)
        Catch ex As Exception
            Evaluate = 1
        End Try

    End Function

    ''' <summary>
    ''' Global counterpart of Evaluate: the watershed comes from the MFEATURE entry, and bGlobal
    ''' True makes an unprompted error message name the global watershed.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, _
            Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, _
            Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Try

            GetGlobalParameter = 0
            Dim pWshFeature As IFeature
            Dim bGlobal As Boolean = True
            pWshFeature = _
                        CType(dSupportingData.GetValue("MFEATURE"), IFeature)

            GetGlobalParameter = GetGlobalParameter(pApField, pWshFeature, dSupportingData, bGlobal)


        Catch ex As Exception
            GetGlobalParameter = 1
        End Try
    End Function

    ''' <summary>
    ''' Every validation failure sets nErrorNumber, appends to sMessage and leaves through Exit Try.
    ''' Finally then always writes MSG back and releases the search cursor, and the return value is
    ''' settled after the Try block.
    ''' </summary>
    Private Function GetGlobalParameter(ByRef pApField As ApField, ByRef pWshFeature As IFeature, _
                        ByRef dSupportingData As dCollection, Optional ByRef bGlobal As Boolean = False) As Short
        Dim sMessage As String
        Dim nResult As Short
        Dim sError As String
        Dim nErrorNumber As Integer
        Dim pInputFeatClass As IFeatureClass
        Dim pOutputFeatCls As IFeatureClass
        Dim nProgressOffset As Short
        Dim pFlowDirectionVector As IFeatureCursor
        Try
            Dim pApLayers As ApLayers
            Dim pApLayerInput As ApLayer
            Dim pApLayerOutput As ApLayer
            Dim pApLayer As ApLayer
            Dim sInputTagName As String
            Dim sOutputTagName As String
            ' nProgressOffset marks the step reached, and the Catch reports it as "line=". For
            ' example, an exception thrown by the spatial search is reported as line= 60.
            nProgressOffset = 0
            pApLayers = pApField.ApLayers
            nProgressOffset = 1
            nResult = 0
            nErrorNumber = 0
            ' Text already in MSG is kept and new messages are appended after a newline, so
            ' several parameters can share one message log.
            sMessage = CType(dSupportingData.GetValueString("MSG", ""), String)
            Dim pUtils As Object
            If (pApLayers Is Nothing) Then
                nErrorNumber = 1
                sMessage = sMessage & vbNewLine & "GetMultipleFeature cannot be computed. Input Layer not defined in the XML."
                ' Exit Try jumps to Finally, which still stores the message. nResult is set to 1
                ' after the Try when nErrorNumber is set, and in the Catch for exceptions.
                Exit Try
            Else
                nProgressOffset = 2
                pApProgmgr = CType(dSupportingData.GetValue("PROGMGR"), ApProgworkMgr)
                pUtils = pApProgmgr.pUtils
            End If

            nProgressOffset = 3
            ' Accepts exactly two layers, or three when one of them is tagged RelatedParams. For
            ' example, one layer, or three layers without that tag, stop here.
            If (pApField.ApLayers.Count <> 2 AndAlso Not (pApField.ApLayers.Count = 3 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing)) Then
                nErrorNumber = 1
                sMessage = sMessage & vbNewLine & "One input and one output layer needs to be defined in the XML."
                Exit Try
            Else
                ' Every layer not tagged RelatedParams is classed by ForInput. If several layers
                ' share a role, the last one enumerated wins.
                For Each pApLayer In pApField.ApLayers.Values
                    If Trim(UCase(pApLayer.TagName)) <> Trim(UCase("RelatedParams")) Then
                        If pApLayer.ForInput = True Then
                            sInputTagName = pApLayer.TagName
                        Else
                            sOutputTagName = pApLayer.TagName
                        End If
                    End If
                Next
            End If
            nProgressOffset = 4
            pApLayerInput = pApLayers.GetApLayerByTagName(sInputTagName)
            If pApLayerInput Is Nothing Then
                nErrorNumber = 1
                sMessage = sMessage & vbNewLine & pApField.TagName & " parameter cannot be computed. Input layer is not defined in the XML."
                Exit Try
            End If
            pInputFeatClass = CType(pApLayerInput.pLayer, IFeatureLayer).FeatureClass
            pApLayerInput.Fields.UpdateFieldsIndex(pInputFeatClass)

            pApLayerOutput = pApLayers.GetApLayerByTagName(sOutputTagName)
            If pApLayerOutput Is Nothing Then
                nErrorNumber = 1
                sMessage = sMessage & vbNewLine & pApField.TagName & " parameter cannot be computed. Output layer is not defined in the XML."
                Exit Try
            End If
            Dim pOutputTable As ITable
            Dim bHasOutputTable As Boolean = False
            ' A table output receives attribute rows only, and a layer output receives features
            ' with copied geometry. Either way pOutputTable is used for the field lookups and for
            ' deleting old rows.
            If pApLayerOutput.LayerType = ApLayer.ApLayerType.TableLayer Then
                pOutputTable = pApLayerOutput.pTable
                pApLayerOutput.Fields.UpdateFieldsIndex(pOutputTable)
                bHasOutputTable = True
            Else
                pOutputFeatCls = CType(pApLayerOutput.pLayer, IFeatureLayer).FeatureClass
                pApLayerOutput.Fields.UpdateFieldsIndex(pOutputFeatCls)
                pOutputTable = pOutputFeatCls

            End If



            Dim pNewApField As ApField
            Dim nDestiFieldIndex As Short
            Dim nSourceFieldIndex As Short
            Dim sSourceFieldName As String
            Dim sTagNameOutput As String
            Dim pApFieldOutput As ApField
            Dim dRelatedFields As dCollection
            Dim sDrainID As String
            Dim nHydroIDIndex As Short
            Dim oID As Object

            pApField.GetAdditionalParams()
            nProgressOffset = 5
            dRelatedFields = New dCollection()
            ' Each input field is located by name first, then by alias. It is paired with the
            ' output field that has the same tag, which is also found by name, then alias. Input
            ' fields with no match on either side are ignored.
            For Each pNewApField In pApLayerInput.Fields.Values
                sSourceFieldName = pNewApField.Name
                sTagNameOutput = pNewApField.TagName
                nSourceFieldIndex = pInputFeatClass.Fields.FindField(sSourceFieldName)
                If nSourceFieldIndex < 0 Then
                    sSourceFieldName = pNewApField.AliasName
                    nSourceFieldIndex = pInputFeatClass.Fields.FindField(sSourceFieldName)
                End If
                ' HydroID and DrainID tagged inputs are not copied, because the output drain id
                ' column is filled from the watershed's HydroID below.
                If nSourceFieldIndex > -1 AndAlso (Trim(UCase(sTagNameOutput)) <> "HYDROID" And Trim(UCase(sTagNameOutput)) <> "DRAINID") Then
                    pApFieldOutput = pApLayerOutput.Fields.GetApFieldByTagName(sTagNameOutput)
                    If Not pApFieldOutput Is Nothing Then
                        nDestiFieldIndex = pOutputTable.FindField(pApFieldOutput.Name)
                        If nDestiFieldIndex < 0 Then
                            nDestiFieldIndex = pOutputTable.FindField(pApFieldOutput.AliasName)
                        End If
                        If nDestiFieldIndex > -1 Then
                            ' Keyed by source index with the destination index as value. For
                            ' example, an input field at index 5 matched to output index 3 stores
                            ' key "5" with value "3", so each copy gets Value(3) = source
                            ' Value(5).
                            dRelatedFields.Add(CStr(nDestiFieldIndex), CStr(nSourceFieldIndex))
                        End If
                    End If
                End If

            Next
            nProgressOffset = 10
            ' The watershed's HydroID becomes the drain id. A missing field or a null value ends
            ' the run with an error.
            nHydroIDIndex = pWshFeature.Fields.FindField("HydroID")

            If nHydroIDIndex > -1 Then
                If Not IsDBNull(pWshFeature.Value(nHydroIDIndex)) Then
                    sDrainID = pWshFeature.Value(nHydroIDIndex)
                Else
                    nErrorNumber = 1
                    sMessage = sMessage & vbNewLine & "HydroID field is not populated for watershed feature with OID= " & pWshFeature.OID & "."
                    Exit Try
                End If
            Else
                nErrorNumber = 1
                sMessage = sMessage & vbNewLine & "HydroID field not found in input watershed feature class."
                Exit Try
            End If

            nProgressOffset = 20

            Dim nDrainIDFieldIndex As Short


            pApFieldOutput = pApLayerOutput.Fields.GetApFieldByTagName("DRAINID")

            If pApFieldOutput Is Nothing Then
                pApFieldOutput = pApLayerOutput.Fields.GetApFieldByTagName("DRAINID")
            End If
            If pApFieldOutput Is Nothing Then
                nErrorNumber = 1
                sMessage = sMessage & vbNewLine & "A field tagged DRAINID must be defined in the output layer/table."
                Exit Try
            End If

            If Not pApFieldOutput Is Nothing Then
                sSourceFieldName = pApFieldOutput.Name
                ' The name is tried before the alias. Whichever one matches stays in
                ' sSourceFieldName and names the column in the delete query below.
                nDrainIDFieldIndex = pOutputTable.FindField(sSourceFieldName)
                If nDrainIDFieldIndex < 0 Then
                    sSourceFieldName = pApFieldOutput.AliasName
                    nDrainIDFieldIndex = pOutputTable.FindField(sSourceFieldName)
                End If
            End If

            If nDrainIDFieldIndex < 0 Then
                nErrorNumber = 1
                sMessage = sMessage & vbNewLine & "The field " & pApFieldOutput.Name & " is missing in the output layer/table " & pApLayerOutput.Name & "."
                Exit Try
            End If


            nProgressOffset = 30
            Dim pQueryFilter As IQueryFilter


            pQueryFilter = New QueryFilter
            ' For example, a HydroID of "42" gives the clause "<drain id field> = 42". A value
            ' that CDbl cannot convert throws, and the Catch reports it with line= 30.
            pQueryFilter.WhereClause = sSourceFieldName & " = " & Int(CDbl(sDrainID))
            nProgressOffset = 505

            ' Removing rows for this drain id first means a rerun for the same watershed replaces
            ' its earlier output instead of adding duplicates.
            pOutputTable.DeleteSearchedRows(pQueryFilter)
            Dim bReprojectFeature As Boolean
            Dim pInputGeoDataset As IGeoDataset
            Dim pOutputGeoDataset As IGeoDataset

            bReprojectFeature = False
            pInputGeoDataset = CType(pInputFeatClass, IGeoDataset)
            ' For a table output, pOutputFeatCls is Nothing, so osp stays Nothing and no output
            ' reprojection is flagged.
            pOutputGeoDataset = CType(pOutputFeatCls, IGeoDataset)
            Dim insp As ISpatialReference
            Dim wsp As ISpatialReference
            Dim osp As ISpatialReference
            Dim pWshGeometry As IGeometry
            pWshGeometry = pWshFeature.ShapeCopy()
            insp = pWshGeometry.SpatialReference
            wsp = pInputGeoDataset.SpatialReference
            If Not pOutputGeoDataset Is Nothing Then
                osp = pOutputGeoDataset.SpatialReference
            End If
            ' Spatial references are compared by name only. The copied watershed geometry is
            ' projected into the input class's reference so the intersect test uses matching
            ' coordinates, and the stored watershed shape is left unchanged.
            If Not insp Is Nothing And Not wsp Is Nothing Then
                If (insp.Name <> wsp.Name) Then
                    pWshGeometry.Project(wsp)
                End If
            End If
            ' When input and output references differ by name, each copied geometry is projected
            ' into the output reference before it is stored.
            If Not wsp Is Nothing And Not osp Is Nothing Then
                If (wsp.Name <> osp.Name) Then
                    bReprojectFeature = True
                End If
            End If

            nProgressOffset = 40
            Dim pSpatrialFilter As ISpatialFilter
            pSpatrialFilter = New SpatialFilter
            nProgressOffset = 50
            pSpatrialFilter.Geometry = pWshGeometry
            pSpatrialFilter.GeometryField = pInputFeatClass.ShapeFieldName
            pSpatrialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            nProgressOffset = 60
            ' With recycling False, each NextFeature call returns a separate feature object, which
            ' can safely be read while new rows are created.
            pFlowDirectionVector = pInputFeatClass.Search(pSpatrialFilter, False)

            Dim pFlowDirectionFeature As IFeature
            pFlowDirectionFeature = pFlowDirectionVector.NextFeature
            nProgressOffset = 70
            If bHasOutputTable Then
                Dim pNewRow As IRow
                While Not pFlowDirectionFeature Is Nothing
                    pNewRow = pOutputTable.CreateRow

                    ' The drain id is truncated with Int before it is written. For example, "17.9"
                    ' is stored as 17.
                    If IsNumeric(sDrainID) Then
                        pNewRow.Value(nDrainIDFieldIndex) = Int(CDbl(sDrainID))
                    End If

                    ' Copies every mapped attribute. A null source value is skipped, which leaves
                    ' the new row's default in that column.
                    For Each oID In dRelatedFields.ReturnKeys()

                        nDestiFieldIndex = CShort(dRelatedFields.GetValueString(CStr(oID)))
                        nSourceFieldIndex = oID
                        If Not IsDBNull(pFlowDirectionFeature.Value(nSourceFieldIndex)) Then
                            pNewRow.Value(nDestiFieldIndex) = pFlowDirectionFeature.Value(nSourceFieldIndex)
                        End If
                    Next
                    pNewRow.Store()
                    pFlowDirectionFeature = pFlowDirectionVector.NextFeature
                End While
            Else
                Dim pNewFeature As IFeature
                Dim pNewGeometry As IGeometry
                While Not pFlowDirectionFeature Is Nothing
                    pNewFeature = pOutputFeatCls.CreateFeature()
                    If IsNumeric(sDrainID) Then
                        pNewFeature.Value(nDrainIDFieldIndex) = Int(CDbl(sDrainID))
                    End If
                    pNewGeometry = pFlowDirectionFeature.ShapeCopy
                    If bReprojectFeature Then
                        ' The source feature's reference is assigned before Project so the
                        ' projection starts from the input coordinates.
                        pNewGeometry.SpatialReference = pFlowDirectionFeature.Shape.SpatialReference
                        pNewGeometry.Project(osp)
                    End If
                    pNewFeature.Shape = pNewGeometry

                    For Each oID In dRelatedFields.ReturnKeys()


                        nDestiFieldIndex = CShort(dRelatedFields.GetValueString(CStr(oID)))
                        nSourceFieldIndex = oID
                        If Not IsDBNull(pFlowDirectionFeature.Value(nSourceFieldIndex)) Then
                            pNewFeature.Value(nDestiFieldIndex) = pFlowDirectionFeature.Value(nSourceFieldIndex)
                        End If
                    Next
                    ' Each feature is stored on its own as soon as it is built, so if a later
                    ' feature fails, the ones already written stay in the output.
                    pNewFeature.Store()
                    pFlowDirectionFeature = pFlowDirectionVector.NextFeature
                End While
            End If

            Exit Try
        Catch ex As Exception
            Dim sPrefix As String
            ' The global or local prefix only appears when MSG was empty. Validation errors
            ' already wrote their own message, so exception text is added only when nErrorNumber
            ' is still 0.
            If bGlobal Then
                sPrefix = "global"
            Else
                sPrefix = "local"
            End If
            If nErrorNumber = 0 Then
                If sMessage = "" Then
                    sMessage = "Error when computing parameter " & pApField.TagName & " for the " & sPrefix & " watershed: " & ex.Message & " line= " & nProgressOffset & "."
                Else
                    sMessage = sMessage & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & nProgressOffset & "."
                End If
            End If
            nResult = 1
        Finally

            If sError <> "" Then
                sMessage = sMessage & vbNewLine & sError
            End If


            ' The cursor is released here so it is freed whether the run succeeded, stopped on a
            ' validation check or threw.
            If Not pFlowDirectionVector Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFlowDirectionVector)
                pFlowDirectionVector = Nothing
            End If

            ' The accumulated message is written back on every path, including success.
            dSupportingData.SetValue(sMessage, "MSG")

        End Try

        ' Validation exits never reach the Catch, so this line is what turns them into a return
        ' value of 1.
        If nErrorNumber <> 0 Then nResult = 1
        Return nResult
    End Function

End Class
