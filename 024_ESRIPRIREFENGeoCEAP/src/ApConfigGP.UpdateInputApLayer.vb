' Binds a geoprocessing input value to an ApLayer used by the progress framework, handling feature
' layers or classes, tables or table views, and raster layers or datasets. The value is decoded
' with GPUtilities into the underlying feature class, table or raster dataset, whose name and
' workspace path are written back into the layer and its configuration node. For feature and table
' inputs, the configured field definitions are merged with the caller's own fields. Each field's
' MustExist code then decides whether a missing field is reported as an error, reported as a
' warning, or created.
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices

Partial Public Class ApConfigGP
    Inherits ApConfig

#Region "Methods"
    ''' <summary>
    ''' Returns False only on a hard failure: an undecodable input, a missing layer definition or an
    ''' exception. Missing-field and AddFieldAO texts are only accumulated in exMessage or exWarning
    ''' while the function still returns True, so callers must inspect exMessage as well as the
    ''' result.
    ''' </summary>
    Public Shared Function UpdateInputApLayerWithData(ByRef apProgMgr As ApProgworkMgr, ByVal configNodeName As String, ByVal mapElementName As String, ByVal gpValue As IGPValue,
                                                      ByRef aplayer As ApLayer, ByRef exMessage As String, Optional ByRef exWarning As String = "") As Boolean

        Dim bSuccess As Boolean
        Dim aPLayerTemp As ApLayer
        Dim strTemp As String
        Dim pFeatureClass As IFeatureClass
        Dim strFeatureLayerName As String
        Dim strFeatureClassName As String
        Dim strWorkspacePathName As String
        Dim strFeatureDatasetName As String
        Dim pFDS As IFeatureDataset
        Dim apFields As ApFields
        Dim pRasterDs As IRasterDataset
        Dim pQFilter As IQueryFilter
        Dim pRasterLayer As IRasterLayer
        Dim pTable As ITable
        Dim apField As ApField
        Dim apFieldNew As ApField
        Dim ws As IWorkspace = Nothing
        Dim pFeatureLayer As IFeatureLayer
        Dim pFSel As IFeatureSelection
        Dim pUtilities As IGPUtilities2


        'datasets created during the execution of a tool will not be assigned any data path 
        'since they do not technically exist to have a data path.
        'Al layer in the progressbar need to be re-defined
        Dim toBeCalculated As Boolean = False

        Try
            ' An unset optional parameter counts as success and leaves aplayer untouched.
            If gpValue Is Nothing OrElse gpValue.IsEmpty Then
                Return True
            End If

            pUtilities = New GPUtilities

            ' Looks up the configured definition for this tag under the given node and map
            ' element. Its fields act as the base that the caller's fields are merged into.
            aPLayerTemp = GetApLayer(apProgMgr, configNodeName, mapElementName, aplayer.TagName, "", True)

            If aPLayerTemp Is Nothing Then
                aPLayerTemp = aplayer
                toBeCalculated = True
            Else
                ' The configured copy takes the caller's Index so the merged layer keeps its
                ' position.
                aPLayerTemp.Index = aplayer.Index
            End If

            If aPLayerTemp Is Nothing Then
                exMessage = exMessage & "Input layer not correctly set. Make sure you Arc Hydro Configuration XML is correctly set."
                Return False
            End If

            If TypeOf gpValue Is IGPFeatureLayer Or TypeOf gpValue Is IDEFeatureClass Then
                Try
                    ' Layer-type values decode directly to a layer. If DecodeLayer or the
                    ' FeatureClass read throws, pFeatureLayer is cleared so the fallback below
                    ' runs.
                    pFeatureLayer = pUtilities.DecodeLayer(gpValue)
                    pFSel = pFeatureLayer
                    pFeatureClass = pFeatureLayer.FeatureClass
                Catch ex As Exception
                    pFeatureLayer = Nothing
                End Try


                Try
                    If pFeatureLayer Is Nothing Then
                        ' Fallback: a new, unnamed-source FeatureLayer carries aplayer's name, and
                        ' DecodeFeatureLayer supplies the feature class. If this also throws,
                        ' pFeatureClass is cleared and the input is rejected below.
                        pFeatureLayer = New FeatureLayer
                        pFeatureLayer.Name = aplayer.Name
                        pUtilities.DecodeFeatureLayer(gpValue, pFeatureClass, pQFilter)
                    End If
                Catch ex As Exception
                    pFeatureClass = Nothing
                End Try


                If pFeatureClass IsNot Nothing Then
                    Dim pDataset As IDataset = pFeatureClass
                    ws = pDataset.Workspace
                    strFeatureClassName = pDataset.Name
                    strWorkspacePathName = ws.PathName

                    strFeatureLayerName = ws.PathName
                    pFDS = pFeatureClass.FeatureDataset
                    If pFDS Is Nothing Then
                        strFeatureDatasetName = ""
                    Else
                        strFeatureDatasetName = pFDS.Name
                    End If

                    ' Only the feature branch passes the feature dataset name, which is an empty
                    ' string for standalone classes.
                    UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, strFeatureClassName, strFeatureClassName, strWorkspacePathName, strFeatureDatasetName)

                    ' The decoded class is attached to whichever layer object was produced, either
                    ' decoded or freshly created, before it is stored on aplayer.
                    pFeatureLayer.FeatureClass = pFeatureClass

                    aplayer.pLayer = pFeatureLayer

                    apFields = aplayer.Fields
                    aPLayerTemp.TargetLocation = aplayer.TargetLocation
                    aPLayerTemp.Name = aplayer.Name


                    ' Required configured fields are promoted to code 3, so they are created when
                    ' absent. This is skipped when no configuration was found, because then the
                    ' fields are the caller's own.
                    For Each apField In aPLayerTemp.Fields.Values
                        If apField.Required AndAlso Not toBeCalculated Then
                            apField.MustExist = 3
                        End If
                    Next

                    ' Merge rule: caller fields unknown to the configuration are added. Known,
                    ' non-required fields take the caller's code. Required fields change only when
                    ' the caller asks for 1. For example, a required field promoted to 3 with
                    ' caller code 2 stays 3, but with caller code 1 it becomes 1, so a missing
                    ' field is reported instead of created.
                    For Each apField In apFields.Values
                        apFieldNew = aPLayerTemp.Fields.GetApFieldByTagName(apField.TagName)
                        If apFieldNew Is Nothing Then
                            apFieldNew = apField
                            aPLayerTemp.Fields.Add(apField, apField.TagName)
                        Else
                            If Not apFieldNew.Required Then
                                apFieldNew.MustExist = apField.MustExist
                            ElseIf apField.MustExist = 1 Then
                                apFieldNew.MustExist = apField.MustExist
                            End If
                        End If
                    Next

                    ' FindField returns -1 for a missing field. Code 1 appends an error, code 2
                    ' appends a warning, and code 3 tries to add the field through AddFieldAO.
                    For Each apField In aPLayerTemp.Fields.Values
                        If apField.MustExist = 1 Then
                            If pFeatureClass.FindField(apField.Name) = -1 Then
                                If exMessage <> "" Then
                                    ' A line break is inserted only when earlier text exists, so
                                    ' the message never starts with a blank line.
                                    exMessage = exMessage & vbCrLf & apField.Name & " does not exist for " & aPLayerTemp.TagName & "!"
                                Else
                                    exMessage = apField.Name & " does not exist for " & aPLayerTemp.TagName & "!"
                                End If
                            End If
                        ElseIf apField.MustExist = 2 Then
                            If pFeatureClass.FindField(apField.Name) = -1 Then
                                If exWarning <> "" Then
                                    exWarning = exWarning & vbCrLf & apField.Name & " does not exist for " & aPLayerTemp.TagName & "!"
                                Else
                                    exWarning = apField.Name & " does not exist for " & aPLayerTemp.TagName & "!"
                                End If
                            End If
                        ElseIf apField.MustExist = 3 Then
                            If pFeatureClass.FindField(apField.Name) = -1 Then
                                ' On failure, AddFieldAO's explanation in strTemp is appended to
                                ' the error text.
                                If Not AddFieldAO(pFeatureClass, aPLayerTemp, apField.TagName, strTemp) Then
                                    exMessage = exMessage & vbCrLf & strTemp
                                End If
                            End If
                        End If
                    Next

                    'To attach fields
                    aplayer.Fields = aPLayerTemp.Fields
                Else
                    ' Unlike the table and raster branches, this assignment replaces any text
                    ' already in exMessage instead of appending to it.
                    exMessage = "Input " & gpValue.GetAsText() & " not properly set."
                    Return False

                End If
            ElseIf TypeOf gpValue Is IGPTableView Or TypeOf gpValue Is IDETable Then

                ' The table and query filter are returned through ByRef arguments. pTable stays
                ' Nothing when decoding yields no table.
                pUtilities.DecodeTableView(gpValue, pTable, pQFilter)

                If pTable IsNot Nothing Then
                    Dim pDataset As IDataset = pTable
                    ws = pDataset.Workspace
                    strWorkspacePathName = ws.PathName
                    strFeatureClassName = pDataset.Name

                    UpdateApLayer(apProgMgr, aplayer, strFeatureClassName, strFeatureClassName, strWorkspacePathName)

                    UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, strFeatureClassName, strFeatureClassName, strWorkspacePathName)

                    aplayer.pTable = pTable

                    apFields = aplayer.Fields
                    aPLayerTemp.TargetLocation = aplayer.TargetLocation
                    aPLayerTemp.Name = aplayer.Name

                    ' Required fields are promoted to 3 unconditionally here, regardless of
                    ' toBeCalculated.
                    For Each apField In aPLayerTemp.Fields.Values
                        If apField.Required Then
                            apField.MustExist = 3
                        End If
                    Next

                    For Each apField In apFields.Values
                        apFieldNew = aPLayerTemp.Fields.GetApFieldByTagName(apField.TagName)
                        If apFieldNew Is Nothing Then
                            apFieldNew = apField
                            aPLayerTemp.Fields.Add(apField, apField.TagName)
                        Else
                            ' Required fields keep code 3 whatever the caller requests, unlike the
                            ' feature branch, which lets code 1 through.
                            If Not apFieldNew.Required Then
                                apFieldNew.MustExist = apField.MustExist
                            End If
                        End If
                    Next

                    For Each apField In aPLayerTemp.Fields.Values
                        ' For tables, codes 1 and 2 are both reported as errors, and the text is
                        ' always preceded by a line break.
                        If apField.MustExist = 2 OrElse apField.MustExist = 1 Then
                            If pTable.FindField(apField.Name) = -1 Then
                                exMessage = exMessage & vbCrLf & apField.Name & " does not exist for " & aPLayerTemp.TagName & "!"
                            End If
                        ElseIf apField.MustExist = 3 Then
                            If pTable.FindField(apField.Name) = -1 Then
                                If Not AddFieldAO(pTable, aPLayerTemp, apField.TagName, strTemp) Then
                                    exMessage = exMessage & vbCrLf & strTemp
                                End If
                            End If
                        End If
                    Next

                    'To attach fields
                    aplayer.Fields = aPLayerTemp.Fields
                Else
                    exMessage = exMessage & "Input " & gpValue.GetAsText() & " not properly set."
                    Return False
                End If

            End If

            ' This is a separate If rather than an ElseIf, so the raster test is evaluated after
            ' the feature and table branches.
            If TypeOf gpValue Is IGPRasterLayer Or TypeOf gpValue Is IDERasterDataset Then

                pUtilities.DecodeRasterLayer(gpValue, pRasterDs)

                If pRasterDs IsNot Nothing Then
                    Dim pDataset As IDataset = pRasterDs
                    strWorkspacePathName = pDataset.Workspace.PathName
                    strFeatureClassName = pDataset.Name
                    pRasterLayer = New RasterLayer
                    ' A new RasterLayer wraps the decoded dataset so aplayer holds a displayable
                    ' layer, as it does for features.
                    pRasterLayer.CreateFromDataset(pRasterDs)
                    aplayer.pLayer = pRasterLayer
                    UpdateApLayer(apProgMgr, aplayer, strFeatureClassName, strFeatureClassName, strWorkspacePathName)

                    UpdateApLayerAndNode(apProgMgr, configNodeName, mapElementName, aplayer, strFeatureClassName, strFeatureClassName, strWorkspacePathName)
                Else
                    exMessage = exMessage & "Input " & gpValue.GetAsText() & " not properly set."
                    Return False
                End If

            End If

            Return True

        Catch ex As Exception
            ' Replaces any accumulated messages with the full exception text.
            exMessage = ex.ToString
            Return False
        Finally
            ' Only the workspace held in ws is released; the feature and table branches set it,
            ' while the raster branch reads its workspace inline.
            If ws IsNot Nothing Then
                Marshal.ReleaseComObject(ws)
                ws = Nothing
            End If

        End Try

    End Function
#End Region

End Class
