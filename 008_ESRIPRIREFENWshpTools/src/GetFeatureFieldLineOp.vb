' Takes a line feature from the supporting data and searches an input layer for the features whose
' shapes intersect it. With only an input layer, it writes a field value of the intersecting
' features into the parameter's Value. With an output layer or table as well, it deletes the
' output rows whose DRAINID field equals the line's HydroID. It then inserts one row or feature
' per intersecting feature, copying the fields that share a tag between input and output. Evaluate
' reads the line from the LFEATURE entry and hands it to GetFeatureFieldLine, which reads PROGMGR,
' adds its messages to the MSG entry, and returns 0 on success or 1 on any failed check or
' exception.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports System.Runtime.InteropServices
''' <summary>
''' The Guid and ProgId attributes give this class its COM identity, with ClassId as the class GUID;
''' ClassInterfaceType.None exposes it only through the interfaces it implements, such as
''' IWSHParamOp.
''' </summary>
<Guid(GetFeatureFieldLineOp.ClassId)> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.WSHPTools.GetFeatureFieldLineOp")> _
Public Class GetFeatureFieldLineOp
    Implements IWSHParamOp
    ''' <summary>
    ''' Holds the PROGMGR entry of the supporting data; each call to GetFeatureFieldLine that passes
    ''' the layer check assigns it again.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr


    Public Const ClassId As String = "dea7332d-0de7-413e-9497-5fc28bc883d1"
    Public Const InterfaceId As String = "5380d5da-db06-4219-a703-1f80204ec588"
    Public Const EventsId As String = "d6700b40-f32a-42eb-be5d-41e08416399b"

    ''' <summary>
    ''' Reads the line feature from the LFEATURE entry of the supporting data. Any exception here
    ''' returns 1.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, _
ByRef pRaster As IRaster, _
Optional ByRef pZonalRaster As IRaster = Nothing, _
Optional ByRef pPolygon As IPolygon = Nothing, _
Optional ByRef dSupportingData As dCollection = Nothing, _
Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim i As Short

        Dim pLFeature As IFeature

        Try
            i = 0

            ' dSupportingData defaults to Nothing, so calling without it throws here and the Catch
            ' returns 1; a line feature that is Nothing is reported by GetFeatureFieldLine
            ' instead.
            pLFeature = dSupportingData.GetValue("LFEATURE")

            ' The whole collection is passed so the callee can read PROGMGR and the existing MSG
            ' text, and then write MSG back.
            i = GetFeatureFieldLine(pApField, pLFeature, dSupportingData)
        Catch ex As Exception
            i = 1
        End Try
        Return i
    End Function


    Public Function GetGlobalParameter(ByRef pApField As ApField, _
Optional ByRef pRaster As IRaster = Nothing, _
Optional ByRef pZonalRaster As IRaster = Nothing, _
Optional ByRef pPolygon As IPolygon = Nothing, _
Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Dim i As Short

        ' i is never assigned, so this always returns 0.
        Return i
    End Function




    ''' <summary>
    ''' Returns 1 when a check fails or an exception is caught, else 0. The checks' text goes to the
    ''' MSG entry.
    ''' </summary>
    Private Function GetFeatureFieldLine(ByRef pApField As ApField, ByRef pLineFeature As IFeature, ByRef dSupportingData As dCollection) As Short
        Dim msg As String
        ' res is a progress marker: its last value appears in the exception message as "line=".
        ' For example, a failure while deleting the old output rows reports line= 505.
        Dim res As Short
        ' Nonzero once a check has failed. Finally turns it into a return of 1, and the Catch then
        ' adds no exception text.
        Dim bError As Short
        Dim pSFCursor As IFeatureCursor = Nothing
        Dim pOFeatureClass As IFeatureClass
        Dim pOTable As ITable
        Dim sErrMsg As String
        Dim pLayers As ApLayers
        Dim pILayer As ApLayer
        Dim pOLayer As ApLayer
        Dim pOApField As ApField
        Dim pIApField As ApField
        Dim sInpLayerTagName As String
        Dim sOutLayerTagName As String
        Dim pQFilter As IQueryFilter
        Dim pinSR As ISpatialReference
        Dim poutSR As ISpatialReference
        Dim pinputSR As ISpatialReference
        Dim bIsOTable As Boolean
        Dim lOField As Short
        Dim sIField As String
        Dim bNeedToProject As Boolean
        Dim sLineID As String
        Dim sCopyDrainIDField As String
        Dim pFeature2 As IFeature
        Dim lCopyDrainIDField As Short
        Dim pGeom2 As IGeometry
        Dim pGeom3 As IGeometry
        Dim pSpatFil As ISpatialFilter
        Dim pFeature As IFeature
        Dim pRow As IRow
        Dim pFcopydrainids As dCollection
        Dim lOFieldSrc As Short
        Dim pIFeatureClass As IFeatureClass
        Dim lLineIDField As Short
        Dim pCopydDrainIDField As ApField
        Dim sInputData As String
        Dim bUseMatchFid As Boolean = False
        Dim sFeatureID As String

        Try
            ' Every Exit Function inside this Try still runs Finally, which sets the result to 1
            ' when bError is set and stores msg in MSG.
            If pLineFeature Is Nothing Then
                bError = 1
                msg = dSupportingData.GetValueString("MSG", "") & vbCrLf & "Line feature used as input is not set."
                Exit Function
            End If

            res = 0
            pLayers = pApField.ApLayers

            res = 1 : GetFeatureFieldLine = 0 : bError = 0

            msg = dSupportingData.GetValueString("MSG", "")

            If pLayers Is Nothing Then
                bError = 1
                msg = msg & vbCrLf & _
                "GetFeature cannot be computed. Input Layer not defined in the XML."
                Exit Function
            End If

            res = 2
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            Dim pUtils As dUtils = pApProgmgr.pUtils

            res = 3

            ' Up to two layers always pass. Three layers pass only when one of them is tagged
            ' RelatedParams, and four or more always fail.
            If pApField.ApLayers.Count > 2 AndAlso Not (((pApField.ApLayers.Count = 3) And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing)) Then
                bError = 1
                msg = msg & vbCrLf & _
                "One input and one output layer needs to be defined in the XML."
                Exit Function
            End If

            ' The layer tagged RelatedParams is skipped. Every other layer is input or output by
            ' ForInput; if two share a role, the last one read wins.
            For Each pLayer As ApLayer In pApField.ApLayers.Values
                If Trim(UCase(pLayer.TagName)) <> Trim(UCase("RelatedParams")) Then
                    If pLayer.ForInput Then
                        sInpLayerTagName = pLayer.TagName
                    Else
                        sOutLayerTagName = pLayer.TagName
                    End If
                End If
            Next


            res = 4

            pILayer = pLayers.GetApLayerByTagName(sInpLayerTagName)
            If pILayer Is Nothing Then
                bError = 1
                msg = msg & vbCrLf & pApField.TagName & _
                " parameter cannot be computed. Input layer is not defined in the XML."
                Exit Function
            End If

            pIFeatureClass = CType(pILayer.pLayer, IFeatureLayer).FeatureClass
            pILayer.Fields.UpdateFieldsIndex(pIFeatureClass)


            ' With no output layer, sOutLayerTagName stays Nothing, which VB compares equal to "",
            ' so bUseMatchFid stays False and the function writes pApField.Value instead of
            ' copying rows.
            If sOutLayerTagName <> "" Then
                bUseMatchFid = True

                pOLayer = pLayers.GetApLayerByTagName(sOutLayerTagName)
                If pOLayer Is Nothing Then
                    bError = 1
                    msg = msg & vbCrLf & pApField.TagName & _
                    " parameter cannot be computed. Output layer is not defined in the XML."
                    Exit Function
                End If

                bIsOTable = False

                ' Both branches set pOTable, so later field lookups and deletes work through
                ' ITable. pOFeatureClass is only set for a feature-class output, which is why
                ' later code checks bIsOTable before using it.
                If pOLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                    pOTable = CType(pOLayer.pTable, ITable)
                    pOLayer.Fields.UpdateFieldsIndex(pOTable)
                    bIsOTable = True

                Else
                    pOFeatureClass = CType(pOLayer.pLayer, IFeatureLayer).FeatureClass
                    pOLayer.Fields.UpdateFieldsIndex(pOFeatureClass)
                    pOTable = pOFeatureClass
                End If
            End If


            Dim pOFieldObject As Object
            Dim spath As String = ""
            Dim qname As String = ";"
            Dim EqFname As String = "="
            Dim bAbbreviated As Boolean = False

            pApField.GetAdditionalParams(spath, qname, EqFname, bAbbreviated)


            res = 5
            pFcopydrainids = New dCollection

            ' Builds the copy map: each input field is located by Name, then by AliasName, and
            ' paired with the output field that has the same tag.
            For Each pIApField In pILayer.Fields.Values
                sIField = pIApField.Name
                sLineID = pIApField.TagName
                lOFieldSrc = pIFeatureClass.Fields.FindField(sIField)
                If lOFieldSrc < 0 Then
                    sIField = pIApField.AliasName
                    lOFieldSrc = pIFeatureClass.Fields.FindField(sIField)
                End If
                If bUseMatchFid AndAlso lOFieldSrc > -1 Then
                    ' HydroID and DrainID are left out of the map because the output DRAINID field
                    ' is filled from the line's HydroID instead.
                    If Trim(UCase(sLineID)) <> "HYDROID" And Trim(UCase(sLineID)) <> "DRAINID" Then
                        pOApField = pOLayer.Fields.GetApFieldByTagName(sLineID)
                        If Not pOApField Is Nothing Then
                            lOField = pOTable.FindField(pOApField.Name)
                            If lOField < 0 Then
                                lOField = pOTable.FindField(pOApField.AliasName)
                            End If
                            If lOField > -1 Then
                                ' The key is the source field index and the value is the output
                                ' index, as the copy loops read them back. For example, input
                                ' index 5 paired with output index 2 is stored under key "5" with
                                ' value "2".
                                pFcopydrainids.Add(CStr(lOField), CStr(lOFieldSrc))
                            End If
                        End If
                    End If
                End If
            Next



            res = 10

            If bUseMatchFid Then
                ' HydroID is looked up on the line feature by its literal field name, not through
                ' the tags in the XML.
                lLineIDField = pLineFeature.Fields.FindField("HydroID")
                If lLineIDField > -1 Then
                    If Not IsDBNull(pLineFeature.Value(lLineIDField)) Then
                        sFeatureID = pLineFeature.Value(lLineIDField)
                    Else
                        bError = 1
                        msg = msg & vbCrLf & "HydroID field is not populated for line feature with OID= " & pLineFeature.OID & "."
                        Exit Function
                    End If
                Else
                    bError = 1
                    msg = msg & vbCrLf & "HydroID field not found in input line feature class."
                    Exit Function
                End If


                res = 20
                'Make sure output has DrainID
                pCopydDrainIDField = pOLayer.Fields.GetApFieldByTagName("DRAINID")
                If pCopydDrainIDField Is Nothing Then pCopydDrainIDField = pOLayer.Fields.GetApFieldByTagName("DRAINID")

                If pCopydDrainIDField Is Nothing Then
                    bError = 1
                    msg = msg & vbCrLf & "A field tagged DRAINID must be defined in the output layer/table."
                    Exit Function
                End If

                If Not pCopydDrainIDField Is Nothing Then
                    sCopyDrainIDField = pCopydDrainIDField.Name
                    ' Name is tried first and AliasName second, the same order used for the mapped
                    ' fields.
                    lCopyDrainIDField = pOTable.FindField(sCopyDrainIDField)
                    If lCopyDrainIDField < 0 Then
                        sCopyDrainIDField = pCopydDrainIDField.AliasName
                        lCopyDrainIDField = pOTable.FindField(sCopyDrainIDField)
                    End If
                End If

                If lCopyDrainIDField < 0 Then
                    bError = 1
                    msg = msg & vbCrLf & "The field " & pCopydDrainIDField.Name & " is missing in the output layer/table " & pOLayer.Name & "."
                    Exit Function
                End If

                res = 30
                pQFilter = New QueryFilter
                ' HydroID 1234.6 gives Int(1234.6) = 1234 and a clause such as "DRAINID = 1234".
                ' Int rounds down, so -2.5 gives -3. A HydroID that is not numeric makes CDbl
                ' throw, which is reported as line= 30.
                pQFilter.WhereClause = sCopyDrainIDField & " = " & CType(Int(CDbl(sFeatureID)), String)
                res = 505
                ' Removes the rows copied for this line on any earlier run, so running it again
                ' for the same HydroID replaces those rows rather than adding duplicates.
                pOTable.DeleteSearchedRows(pQFilter)
            End If


            bNeedToProject = False

            With DirectCast(pIFeatureClass, IGeoDataset)
                ' ShapeCopy lets the geometry be projected without changing the line feature's own
                ' shape.
                pGeom2 = pLineFeature.ShapeCopy()
                pinSR = pGeom2.SpatialReference

                pinputSR = .SpatialReference
                ' Spatial references are compared only by name. If either one is Nothing, the line
                ' is searched in its own reference.
                If Not (pinSR Is Nothing) And Not (pinputSR Is Nothing) Then
                    If pinSR.Name <> pinputSR.Name Then
                        pGeom2.Project(pinputSR)
                    End If
                End If


                ' A table output has no geometry, so only a feature-class output is checked for a
                ' different spatial reference.
                If bUseMatchFid AndAlso Not bIsOTable Then
                    poutSR = DirectCast(pOFeatureClass, IGeoDataset).SpatialReference


                    If Not (pinputSR Is Nothing) And Not (poutSR Is Nothing) Then
                        If pinputSR.Name <> poutSR.Name Then
                            bNeedToProject = True
                        End If
                    End If

                End If

                res = 40
                pSpatFil = New SpatialFilter
                res = 50

                pSpatFil.Geometry = pGeom2

                pSpatFil.GeometryField = pIFeatureClass.ShapeFieldName
                pSpatFil.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                res = 60
                ' Recycling is False, so each NextFeature call returns its own feature object.
                pSFCursor = pIFeatureClass.Search(pSpatFil, False)
                pFeature = pSFCursor.NextFeature()
                res = 70
                Do While Not (pFeature Is Nothing)
                    If bUseMatchFid Then
                        If bIsOTable Then
                            pRow = pOTable.CreateRow
                            If IsNumeric(sFeatureID) Then
                                pRow.Value(lCopyDrainIDField) = Int(CDbl(sFeatureID))
                            End If
                            For Each pOFieldObject In pFcopydrainids.ReturnKeys
                                lOField = CShort(pFcopydrainids.GetValueString(CStr(pOFieldObject), ""))
                                lOFieldSrc = CShort(pOFieldObject)
                                ' Null source values are skipped, so the new row keeps that
                                ' field's default value.
                                If Not IsDBNull(pFeature.Value(lOFieldSrc)) Then
                                    pRow.Value(lOField) = pFeature.Value(lOFieldSrc)
                                End If
                            Next
                            pRow.Store()
                        Else
                            pFeature2 = pOFeatureClass.CreateFeature


                            If IsNumeric(sFeatureID) Then
                                pFeature2.Value(lCopyDrainIDField) = Int(CDbl(sFeatureID))
                            End If
                            pGeom3 = pFeature.ShapeCopy()


                            If bNeedToProject Then
                                ' The copied shape is given its source's reference before Project,
                                ' so it is converted from the input class's reference into the
                                ' output's.
                                pGeom3.SpatialReference = pFeature.Shape.SpatialReference
                                pGeom3.Project(poutSR)
                            End If

                            pFeature2.Shape = pGeom3

                            For Each pOFieldObject In pFcopydrainids.ReturnKeys
                                lOField = CShort(pFcopydrainids.GetValueString(CStr(pOFieldObject), ""))
                                lOFieldSrc = CShort(pOFieldObject)
                                If Not IsDBNull(pFeature.Value(lOFieldSrc)) Then
                                    pFeature2.Value(lOField) = pFeature.Value(lOFieldSrc)
                                End If
                            Next
                            pFeature2.Store()

                        End If
                    Else
                        ' lOFieldSrc still holds the index found for the last field in the mapping
                        ' loop. Each intersecting feature overwrites Value, so the last one
                        ' returned by the cursor wins. If nothing intersects, Value is left
                        ' unchanged.
                        sInputData = "" & pFeature.Value(lOFieldSrc)

                        pApField.Value = sInputData
                    End If



                    pFeature = pSFCursor.NextFeature()
                Loop

            End With

        Catch ex As Exception
            ' Exception text is added only when no check has already recorded its own message.
            If bError = 0 Then
                If msg = "" Then
                    msg = "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & CType(res, String) & "."
                Else
                    msg = msg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & CType(res, String) & "."
                End If
            End If

            GetFeatureFieldLine = 1

        Finally
            ' This covers the early exits, where the result would otherwise stay at its default of
            ' 0.
            If bError <> 0 Then GetFeatureFieldLine = 1
            If sErrMsg <> "" Then
                msg = msg & vbCrLf & sErrMsg
            End If

            If Not pSFCursor Is Nothing Then
                ' Releases the runtime callable wrapper's reference to the COM cursor now, instead
                ' of waiting for garbage collection.
                Marshal.ReleaseComObject(pSFCursor)
                pSFCursor = Nothing
            End If

            ' Runs on every path, including early exits and exceptions, so MSG always receives the
            ' accumulated text, which began as the existing MSG value.
            dSupportingData.SetValue(msg, "MSG")
        End Try
    End Function

End Class
