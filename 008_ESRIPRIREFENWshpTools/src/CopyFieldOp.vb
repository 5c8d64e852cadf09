' Fills an ApField's value by copying one attribute from the feature in a related feature layer
' whose DrainID matches the current feature's HYDROID. Evaluate handles the local watershed and
' GetGlobalParameter the global one. Each takes its feature from the supporting-data collection
' under a different key and passes it to CopyFieldValue, which does all the work. CopyFieldValue
' returns 0 when the value is written and 1 on failure, adding a line to the "MSG" entry of the
' supporting data. The supporting data must also carry the program manager under "PROGMGR".
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices

<ComClass(CopyFieldOp.ClassId, CopyFieldOp.InterfaceId, CopyFieldOp.EventsId)> _
<ProgId("ESRI.PRIREFEN.WSHPTools.CopyFieldOp")> _
Public Class CopyFieldOp
    Implements IWSHParamOp



#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs fix the class's COM identity for registration, so changing them breaks clients
    ''' already bound to the registered class.
    ''' </summary>
    Public Const ClassId As String = "cf13f9d1-7b79-4ff3-b7fd-be36b6c5c0cf"
    Public Const InterfaceId As String = "57602e9d-5c86-4b1c-8b92-46e9647e6b80"
    Public Const EventsId As String = "8b3aa2d9-c14c-46fd-8c7b-4a472df2a2ea"
#End Region
    ''' <summary>
    ''' Reassigned from "PROGMGR" on every CopyFieldValue call, so it always holds the manager from
    ''' the most recent call.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr

    ''' <summary>
    ''' Evaluate the value of additional parameters
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim pMFeature As IFeature
        Dim bglobal As Boolean = False
        Try
            Evaluate = 0
            ' The local feature is read from "LOCALFEATURE". An exception here or in
            ' CopyFieldValue returns 1, and anything raised in this method itself adds nothing to
            ' MSG.
            pMFeature = dSupportingData.GetValue("LOCALFEATURE")
            Evaluate = CopyFieldValue(pApField, pMFeature, dSupportingData, bglobal)

        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Evaluate the value of the field in a global watershed
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Dim pMFeature As IFeature
        ' bglobal changes only the "global"/"local" wording of the error text built in
        ' CopyFieldValue.
        Dim bglobal As Boolean = True
        Try
            GetGlobalParameter = 0
            ' The global pass reads its feature from "MFEATURE" instead of "LOCALFEATURE".
            pMFeature = dSupportingData.GetValue("MFEATURE")

            GetGlobalParameter = CopyFieldValue(pApField, pMFeature, dSupportingData, bglobal)

        Catch ex As Exception
            Return 1
        End Try
    End Function


    ''' <summary>
    ''' Get field value from the specified field in the matched feature in the related layer.
    '''  If the layer does not exist or there is no match, return errors.
    ''' </summary>
    Private Function CopyFieldValue(ByRef pApField As ApField, ByRef pMFeature As IFeature, ByRef dSupportingData As Object, Optional ByRef bglobal As Boolean = False) As Short
        Dim pApLayers As ApLayers
        Dim msgErr As Short
        Dim msg As String
        Dim sErrMsg As String
        Dim pUtils As Object

        Dim nIn As Integer

        Dim pApInputLayer As ApLayer
        Dim sSourceFieldName As String
        Dim nSourceFieldIndex As Integer

        Dim pQfilter As IQueryFilter
        Dim pInSearchCursor As IFeatureCursor
        Dim pSourceApField As ApField

        Try
            ' nIn marks progress and is reported as "lineposition" in the catch message, so an
            ' exception can be traced to the step that was running; keep the markers in order if
            ' steps move.
            nIn = 0
            pApLayers = pApField.ApLayers

            nIn = 1
            CopyFieldValue = 0
            msgErr = 0
            ' Starts from the existing MSG text, so each new error is appended to earlier messages
            ' and does not replace them.
            msg = dSupportingData.GetValueString("MSG")

            If pApLayers Is Nothing Then
                msgErr = 1
                msg = msg & vbNewLine & "One feature class must be defined in the XML."
                dSupportingData.SetValue(msg, "MSG")
                Return 1
            End If
            nIn = 2
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            pUtils = pApProgmgr.pUtils
            nIn = 3
            ' Two setups are accepted: exactly one layer, or two layers where one is tagged
            ' "RelatedParams". For example, two layers with neither tagged "RelatedParams" fail
            ' here.
            If pApField.ApLayers.Count <> 1 AndAlso Not (pApField.ApLayers.Count = 2 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing) Then
                msgErr = 1
                msg = msg & vbNewLine & "1 input layer is needed to retrieve the field value."
                dSupportingData.SetValue(msg, "MSG")
                Return 1
            End If

            Dim sApLayerName As String = ""
            Dim sInputLayerTagName As String = ""

            ' Picks the feature layer whose tag is not "RelatedParams", comparing trimmed and
            ' case-insensitively. If the only layer is "RelatedParams" or is not a feature layer,
            ' the tag stays empty and the next check fails.
            For Each pApInputLayer In pApField.ApLayers.Values
                sApLayerName = pApInputLayer.TagName
                If Trim(UCase(sApLayerName)) <> Trim(UCase("RelatedParams")) Then
                    If pApInputLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                        sInputLayerTagName = sApLayerName
                    End If
                End If

            Next pApInputLayer
            If sInputLayerTagName = "" Then
                msgErr = 1
                msg = msg & vbNewLine & "1 input layer is needed to copy the value from a field."
                dSupportingData.SetValue(msg, "MSG")
                Return 1
            End If

            pApInputLayer = pApLayers.GetApLayerByTagName(sInputLayerTagName)

            If pApInputLayer Is Nothing Then
                msgErr = 1
                msg = msg & vbNewLine & pApField.Name & " cannot be computed. Input feature layer " & sInputLayerTagName & " is not defined in the XML."
                dSupportingData.SetValue(msg, "MSG")
                Return 1
            End If
            Dim pInFeatureClass As IFeatureClass
            ' CType throws if the layer is not a feature layer, which is handled by the catch.
            ' Field indexes are refreshed against this class before Fields is used to resolve the
            ' source field.
            pInFeatureClass = CType(pApInputLayer.pLayer, IFeatureLayer).FeatureClass
            pApInputLayer.Fields.UpdateFieldsIndex(pInFeatureClass)
            nIn = 4
            Dim pParams As ApFramework.dCollection = pApField.GetAdditionalParams()
            nIn = 5
            ' FindField returns -1 when there is no HYDROID field, and reading Value(-1) then
            ' raises an error handled by the catch.
            Dim vSourceFeatInd As Short = pMFeature.Class.FindField("HYDROID")
            Dim SubbasinID As Object = pMFeature.Value(vSourceFeatInd)
            nIn = 6

            Dim pInCRFeature As IFeature
            nIn = 7
            pQfilter = New QueryFilter
            ' The ID is concatenated without quotes, so a HYDROID of 42 gives "DrainID = 42" and
            ' compares as a number.
            pQfilter.WhereClause = "DrainID = " & SubbasinID & ""
            pInSearchCursor = pInFeatureClass.Search(pQfilter, False)

            ' Only the first matching feature is used. If nothing matches, pInCRFeature is Nothing
            ' and reading its value later raises an error that goes to the catch.
            pInCRFeature = pInSearchCursor.NextFeature
            ' The filter and cursor are released as soon as the first feature is fetched. Setting
            ' them to Nothing stops the Finally block from releasing them a second time.
            If Not pQfilter Is Nothing Then
                Marshal.ReleaseComObject(pQfilter)
                pQfilter = Nothing
            End If
            If Not pInSearchCursor Is Nothing Then
                Marshal.ReleaseComObject(pInSearchCursor)
                pInSearchCursor = Nothing
            End If

            nIn = 8

            nSourceFieldIndex = -1
            ' The source field name comes from the field's additional parameters, not from the
            ' layer definition.
            sSourceFieldName = pParams.GetValueString("SOURCEFIELD")

            nIn = 9
            ' The column is resolved in order: tag lookup in the layer's field definitions, then
            ' that field's name, then its alias, and last the raw SOURCEFIELD text as a column
            ' name.
            If Trim(sSourceFieldName) <> "" Then
                nIn = 10
                If Not pApInputLayer.Fields Is Nothing Then
                    nIn = 11
                    pSourceApField = pApInputLayer.Fields.GetApFieldByTagName(sSourceFieldName)
                    nIn = 12
                    If Not pSourceApField Is Nothing Then
                        nSourceFieldIndex = pInFeatureClass.FindField(pSourceApField.Name)
                        nIn = 13
                        If nSourceFieldIndex = -1 Then
                            nSourceFieldIndex = pInFeatureClass.FindField(pSourceApField.AliasName)
                        End If
                    End If
                End If
                nIn = 14
                If nSourceFieldIndex = -1 Then nSourceFieldIndex = pInFeatureClass.FindField(sSourceFieldName)
                nIn = 15
                If nSourceFieldIndex = -1 Then
                    msgErr = 1
                    msg = msg & vbNewLine & "Source field " & If(pSourceApField Is Nothing, sSourceFieldName, pSourceApField.Name) & " not found in source feature layer " & pApInputLayer.Name & "."
                    dSupportingData.SetValue(msg, "MSG")
                    Return 1
                End If
                nIn = 16
                ' The attribute is copied as it is, without type conversion, into the target
                ' field.
                pApField.Value = pInCRFeature.Value(nSourceFieldIndex)
                nIn = 17
                nIn = 18
            Else
                msgErr = 1
                msg = msg & vbNewLine & "Source field name not defined in the XML."
                dSupportingData.SetValue(msg, "MSG")
                Return 1
            End If
            nIn = 19

        Catch ex As Exception
            ' When MSG was empty, the message names the watershed scope. Otherwise the new text is
            ' appended without it. Both forms carry the nIn stage.
            CopyFieldValue = 1
            Dim sWatershed As String
            If bglobal Then
                sWatershed = "global"
            Else
                sWatershed = "local"
            End If
            If msgErr = 0 Then
                If msg = "" Then
                    msg = "Error when computing parameter " & pApField.TagName & " for the " & sWatershed & " watershed: " & ex.Message & ": lineposition= " & nIn & "."
                Else
                    msg = msg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & ": lineposition= " & nIn & "."
                End If
            Else
                If msg = "" Then
                    msg = "Error when computing parameter " & pApField.TagName & " for the " & sWatershed & " watershed: " & sErrMsg & ": lineposition= " & nIn & "."
                Else
                    msg = msg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & sErrMsg & ": lineposition= " & nIn & "."
                End If
            End If
            dSupportingData.SetValue(msg, "MSG")
        Finally
            ' Releases the COM objects only if an exception struck between their creation and
            ' their early release above.
            If Not pInSearchCursor Is Nothing Then
                Marshal.ReleaseComObject(pInSearchCursor)
                pInSearchCursor = Nothing
            End If
            If Not pQfilter Is Nothing Then
                Marshal.ReleaseComObject(pQfilter)
                pQfilter = Nothing
            End If

        End Try
    End Function

End Class
