' Aggregates watershed parameters for one global point delineation. It gathers the upstream
' polygons whose object IDs are listed in strROIDs. Then, for each required parameter that has a
' Parameter entry under the GlobalPointDelineation configuration node, it reads the XML attributes
' naming the input, output and weight fields and the operation. Depending on the operation it
' computes a range, copies a value from the local watershed feature, runs a custom operation
' object with an optional conversion expression, or hands the aggregation to
' ApConfigWSHP.GetGlobalParameter. Successful results are stored on pFeatureNew and, when the
' output field exists, copied back into the ApField values. Problems are appended as lines to
' updatemsg, and the return code is 0 on completion, 1 when an exception reaches the outer
' handler, and 20003 when none of the listed upstream polygons exist.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports System.ComponentModel
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApHydro
Imports atcUtility
Imports libStreamstatsDB

Partial Public Class ExtractParams

    'This function applies the field computations and aggregations for a point delineation and a given upstream polygon layer. pFeatureNew must be in the selection of pFCclone.
    Public Shared Function ComputeGlobalParametersInternal(ByVal pApProgMgr As ApProgworkMgr, ByVal cApFields As ApFields, _
    ByVal m_ConfigNodeName As String, ByVal pFeatureNew As IFeature, ByVal pFeatureNewLocal As IFeature, ByVal strROIDs As String, _
    ByVal pCUPolyFC As IFeatureClass, ByVal oApPourWshlayer As ApLayer, ByVal oApCUPolylayer As ApLayer, _
    ByRef updatemsg As String, ByVal dSupportingData As dCollection) As Integer

        Dim pFieldName_hsg, pFieldname_hucelev, pFieldName_Area2mi2 As String
        Dim pFieldName_Area, pFieldname_DrainArea As String

        ' tmprlt holds the status of the current parameter's computation; 0 means success, and any
        ' other value sends the parameter down the failure-report path.
        Dim tmprlt As Long

        Dim tmpfeature As IFeature
        Dim pFeatCursor As IFeatureCursor
        Dim defaultcode As Integer

        ' colROIds collects the tag names of parameters whose computation succeeded and whose
        ' feature was stored.
        Dim colROIds As dCollection
        ' colRelatedHUCs2 holds the upstream polygon features, keyed by their 1-based position in
        ' the search result, and every aggregation call receives it; it stays empty when strROIDs
        ' is empty.
        Dim colRelatedHUCs2 As dCollection
        Dim pXmlNode As Xml.XmlNode
        Dim pXmlNode2 As Xml.XmlNode
        Dim pXmlAttribute As Xml.XmlAttribute
        Dim pXmlAttributeCol As Xml.XmlNamedNodeMap
        Dim pFieldName_Operation As String
        Dim pFieldName_CustOpName As String
        Dim pWshParamOp As IWSHParamOp
        ' boolRequiredParams is True when the current parameter has a DerivedParams layer with at
        ' least one field. That switches the field checks, the warnings and the aggregation call
        ' to work per derived field.
        Dim boolRequiredParams As Boolean
        Dim pApFieldTmp As ApField
        Dim pApFields_Derived As ApFields

        ' executorcode tells the outer handler which phase was running: 5 while a conversion
        ' expression is being evaluated, 0 otherwise.
        Dim i, executorcode, tmpIDX, tmpIDX_LOCAL As Integer
        Dim tmpvalue As String
        Dim tmpExpression As String
        Dim tmpStrErrorMsg As String
        Dim strApFields As String
        ' Any exception in the body is caught below, which sets the return code to 1 and appends a
        ' message; parameters computed before the exception keep their stored values.
        Try
            colROIds = New dCollection
            colRelatedHUCs2 = New dCollection

            executorcode = 0
            defaultcode = 0

            ' With an empty strROIDs no polygon search runs, colRelatedHUCs2 stays empty and
            ' nothing is written to dSupportingData, yet the parameter loop still runs.
            If Not strROIDs = "" Then
                'Check a valid region of interest was found
                Dim pquerytmp As IQueryFilter = New QueryFilterClass
                ' strROIDs is pasted verbatim into an IN list, so it must be a comma-separated
                ' list of object IDs; "12,15,40" with an OID field named OBJECTID gives the clause
                ' OBJECTID in (12,15,40).
                pquerytmp.WhereClause = pCUPolyFC.OIDFieldName & " in (" & strROIDs & ")"
                ' Recycling is off, so each feature returned is a separate object that can be kept
                ' in the collection after the cursor moves on.
                pFeatCursor = pCUPolyFC.Search(pquerytmp, False)
                tmpfeature = pFeatCursor.NextFeature
                i = 1
                ' If none of the listed IDs match, the function stops with 20003 before any
                ' parameter is computed, and the message names the global watershed by its OID.
                If tmpfeature Is Nothing Then
                    updatemsg &= vbNewLine & "Global computation was not performed for global watershed " & pFeatureNew.OID & ". No upstreams HUCs found in layer " & oApCUPolylayer.AliasName & " with OIDs in " & strROIDs & "."
                    Return 20003
                Else
                    Do Until tmpfeature Is Nothing
                        ' Keys are the counter as text, so three matches are stored under "1", "2"
                        ' and "3" in search order.
                        colRelatedHUCs2.Add(tmpfeature, CStr(i))
                        i = i + 1
                        tmpfeature = pFeatCursor.NextFeature
                    Loop

                    ' The cursor is released as soon as the features are collected and set to
                    ' Nothing, so the Finally block does not release it a second time.
                    If Not pFeatCursor Is Nothing Then
                        Marshal.ReleaseComObject(pFeatCursor)
                        pFeatCursor = Nothing
                    End If

                    ' The upstream polygons are published under RELATEDHUCSDCOL so that custom
                    ' operation objects, which receive dSupportingData, can reach them.
                    dSupportingData.SetValue(colRelatedHUCs2, "RELATEDHUCSDCOL")
                End If
            End If

            ' Without a global feature there is nothing to write to, so all parameter work is
            ' skipped and 0 is returned unless the polygon search threw.
            If Not pFeatureNew Is Nothing Then
                ' The GlobalParameter node under this tool's configuration node holds the
                ' Parameter children, which are matched to fields by TagName below.
                pXmlNode = pApProgMgr.GetFunctionParamNode(m_ConfigNodeName, "GlobalPointDelineation", "GlobalParameter", "", "")
                ' colAggregatedParams records each required parameter that had a Parameter entry,
                ' so the check after this loop can report those that had none.
                Dim colAggregatedParams As New dCollection

                For Each papfield As ApField In cApFields.Values
                    ' Parameters not flagged Required are neither computed nor reported.
                    If papfield.Required Then

                        boolRequiredParams = False
                        pApFields_Derived = Nothing 'list of fields (also required) used to derive this parameter. If these fields exist, the computation will be triggered, if not only the Required parameter will be computed using the XML entries.
                        ' Both ApLayers and the DerivedParams layer are checked for Nothing before
                        ' Fields is read, since a parameter may have no layers at all.
                        If Not papfield.ApLayers Is Nothing AndAlso Not papfield.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                            pApFields_Derived = papfield.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                            If Not pApFields_Derived Is Nothing Then
                                If pApFields_Derived.Count > 0 Then
                                    boolRequiredParams = True
                                End If
                            End If
                        End If

                        ' The XPath predicate selects the Parameter child whose TagName attribute
                        ' equals the field's tag name; when none exists, the parameter is skipped
                        ' here and reported later as not defined in XML.
                        pXmlNode2 = pApProgMgr.XMLMgr.GetChildNodeByName(pXmlNode, "Parameter[@TagName='" & papfield.TagName & "']", True)
                        If Not pXmlNode2 Is Nothing Then


                            ' These flags record which configured fields are missing from the
                            ' upstream polygon class and are reset for each parameter; the first
                            ' set flag in the checks further down decides the single warning
                            ' issued.
                            Dim booInputField, booInputField1, booInputField2, booWeightedField As Boolean

                            booInputField = False
                            booInputField1 = False
                            pFieldName_Operation = ""
                            pFieldName_CustOpName = ""
                            strApFields = ""
                            booInputField2 = False
                            booWeightedField = False

                            pXmlAttributeCol = pXmlNode2.Attributes
                            If Not pXmlAttributeCol Is Nothing Then
                                For Each pXmlAttribute In pXmlAttributeCol
                                    ' Attribute names are trimmed and uppercased before
                                    ' comparison, so inputField and INPUTFIELD are treated alike;
                                    ' attributes with other names are ignored.
                                    Select Case Trim(UCase(pXmlAttribute.Name))
                                        Case "INPUTFIELD"
                                            'Added 20110411 to avoid adding a line in XML and keeping compatibility with WshedDelineationTools
                                            pFieldName_hsg = pXmlAttribute.Value
                                            ' For a plain parameter, a missing input field is an
                                            ' error. For a derived parameter, the input counts as
                                            ' missing only when some derived field is found in the
                                            ' polygon class under neither its name nor its alias.
                                            If pCUPolyFC.FindField(pFieldName_hsg) = -1 Then
                                                If boolRequiredParams = False Then
                                                    booInputField = True
                                                Else
                                                    booInputField = False
                                                    ' The loop stops at the first derived field that is
                                                    ' missing by both name and alias, since one such
                                                    ' field is enough to flag the parameter.
                                                    For Each pApFieldTmp In pApFields_Derived.Values
                                                        If pCUPolyFC.FindField(pApFieldTmp.Name) = -1 And pCUPolyFC.FindField(pApFieldTmp.AliasName) = -1 Then
                                                            booInputField = True
                                                            Exit For
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        ' INPUTFIELD1 is used only by the RANGE computation.
                                        Case "INPUTFIELD1"
                                            'Added 20110411 to avoid adding a line in XML and keeping compatibility with WshedDelineationTools
                                            pFieldname_hucelev = pXmlAttribute.Value
                                            If pCUPolyFC.FindField(pFieldname_hucelev) = -1 Then
                                                booInputField1 = False 'Do not report the warning message. It could interfere with other fields already populated.
                                            End If
                                        ' INPUTFIELD2 is passed only to the RANGE computation, but
                                        ' a missing field blocks this parameter whatever its
                                        ' operation.
                                        Case "INPUTFIELD2"
                                            'Added 20110411 to avoid adding a line in XML and keeping compatibility with WshedDelineationTools
                                            pFieldName_Area2mi2 = pXmlAttribute.Value
                                            If pCUPolyFC.FindField(pFieldName_Area2mi2) = -1 Then
                                                booInputField2 = True
                                            End If
                                        Case "OUTPUTFIELD"
                                            'Added 20110411 to avoid adding a line in XML and keeping compatibility with WshedDelineationTools
                                            pFieldname_DrainArea = pXmlAttribute.Value

                                            'Check if pFieldname_DrainArea is an attribute field; if so, look for the real name instead of the alias name. This check apparently is conducted
                                            ' within GetGlobalParameter but not with GetGlobalParameterRange. The alias was retrieved for setting the value of the computed parameter.
                                            pApFieldTmp = oApPourWshlayer.Fields.GetApFieldByTagName(papfield.TagName)
                                            ' The output name is resolved in order: by tag name on
                                            ' the pour watershed layer, then by the parameter's
                                            ' name on the global feature, then by its alias. The
                                            ' first match replaces the XML value.
                                            If Not pApFieldTmp Is Nothing Then
                                                pFieldname_DrainArea = pApFieldTmp.Name
                                            Else
                                                If pFeatureNew.Fields.FindField(papfield.Name) > -1 Then
                                                    pApFieldTmp = cApFields.GetApFieldByName(pFieldname_DrainArea)
                                                    pFieldname_DrainArea = papfield.Name
                                                ElseIf pFeatureNew.Fields.FindField(papfield.AliasName) > -1 Then
                                                    pApFieldTmp = cApFields.GetApFieldByName(pFieldname_DrainArea)
                                                    pFieldname_DrainArea = papfield.AliasName
                                                Else
                                                    ' When no output field is found, the XML value stays
                                                    ' as the output name and later lookups of it return
                                                    ' -1. EQUAL and CUSTTYPE then fail, and no value is
                                                    ' read back. For derived parameters the warning is
                                                    ' suppressed, since each derived call writes to the
                                                    ' derived field's own name instead.
                                                    If Not boolRequiredParams = True Then
                                                        updatemsg &= vbNewLine & "OutputField " & pFieldname_DrainArea & " not found in layer " & oApPourWshlayer.Name & "."
                                                    End If
                                                End If
                                            End If
                                        ' WEIGHTEDFIELD names the weight passed to
                                        ' GetGlobalParameter for plain and derived aggregations;
                                        ' if it is missing from the polygon class, the parameter
                                        ' is skipped with a warning.
                                        Case "WEIGHTEDFIELD"
                                            'Added 20110411 to avoid adding a line in XML and keeping compatibility with WshedDelineationTools
                                            pFieldName_Area = pXmlAttribute.Value
                                            If pCUPolyFC.FindField(pFieldName_Area) = -1 Then
                                                booWeightedField = True
                                            End If
                                        ' OPERATION selects the branch below: RANGE, EQUAL and
                                        ' CUSTTYPE are handled here, and any other value is passed
                                        ' through to GetGlobalParameter.
                                        Case "OPERATION"
                                            'Added 20110411 to avoid adding a line in XML and keeping compatibility with WshedDelineationTools
                                            pFieldName_Operation = pXmlAttribute.Value
                                        ' CUSTOPNAME is the type name of the object created for
                                        ' CUSTTYPE parameters.
                                        Case "CUSTOPNAME"
                                            pFieldName_CustOpName = pXmlAttribute.Value
                                    End Select
                                Next
                            End If

                            ' The tag name is recorded as soon as the XML entry is read, even if
                            ' the computation below fails, so the after-loop check concerns only
                            ' parameters absent from the XML.
                            colAggregatedParams.Add(papfield.TagName, papfield.TagName)

                            ' A missing INPUTFIELD is ignored for EQUAL and CUSTTYPE: EQUAL reads
                            ' that field from the local feature, and CUSTTYPE does not use it. For
                            ' every other operation it blocks the computation.
                            If booInputField = True And UCase(Trim(pFieldName_Operation)) <> "EQUAL" And UCase(Trim(pFieldName_Operation)) <> "CUSTTYPE" Then
                                If boolRequiredParams = False Then
                                    If updatemsg = "" Then
                                        updatemsg = "InputField " & pFieldName_hsg & " not found in layer " & oApCUPolylayer.Name & "."
                                    Else
                                        updatemsg = updatemsg & vbNewLine & "InputField " & pFieldName_hsg & " not found in layer " & oApCUPolylayer.Name & "."
                                    End If
                                Else
                                    If updatemsg = "" Then
                                        updatemsg = "Input field(s) for derived parameters associated to parameter " & papfield.Name & " not found in layer " & oApCUPolylayer.Name & "."
                                    Else
                                        updatemsg = updatemsg & vbNewLine & "Input field(s) for derived parameters associated to parameter " & papfield.Name & " not found in layer " & oApCUPolylayer.Name & "."
                                    End If
                                End If

                            ElseIf booInputField1 = True Then
                                If updatemsg = "" Then
                                    updatemsg = "InputField1 " & pFieldname_hucelev & " not found in layer " & oApCUPolylayer.Name & "."
                                Else
                                    updatemsg = updatemsg & vbNewLine & "InputField1 " & pFieldname_hucelev & " not found in layer " & oApCUPolylayer.Name & "."
                                End If

                            ElseIf booInputField2 = True Then
                                If updatemsg = "" Then
                                    updatemsg = "InputField2 " & pFieldName_Area2mi2 & " not found in layer " & oApCUPolylayer.Name & "."
                                Else
                                    updatemsg = updatemsg & vbNewLine & "InputField2 " & pFieldName_Area2mi2 & " not found in layer " & oApCUPolylayer.Name & "."
                                End If

                            ElseIf booWeightedField = True Then
                                If updatemsg = "" Then
                                    updatemsg = "WeightedField " & pFieldName_Area & " not found in layer " & oApCUPolylayer.Name & "."
                                Else
                                    updatemsg = updatemsg & vbNewLine & "WeightedField " & pFieldName_Area & " not found in layer " & oApCUPolylayer.Name & "."
                                End If
                            Else
                                ' Operation names are trimmed and uppercased before each
                                ' comparison, so " range" selects RANGE.
                                If UCase(Trim(pFieldName_Operation)) = "RANGE" Then
                                    tmprlt = ApConfigWSHP.GetGlobalParameterRange(colRelatedHUCs2, pFeatureNew, cApFields, pFieldname_hucelev, pFieldName_Area2mi2, pFieldname_DrainArea, False)
                                ElseIf UCase(Trim(pFieldName_Operation)) = "EQUAL" Then
                                    ' EQUAL copies the local watershed's input-field value into
                                    ' the global feature's output field; if either field is
                                    ' missing, tmprlt stays -1 and the failure message is raised.
                                    tmpIDX = pFeatureNew.Class.FindField(pFieldname_DrainArea)
                                    tmpIDX_LOCAL = pFeatureNewLocal.Class.FindField(pFieldName_hsg)
                                    tmprlt = -1
                                    If Not tmpIDX_LOCAL = -1 And Not tmpIDX = -1 Then
                                        pFeatureNew.Value(tmpIDX) = pFeatureNewLocal.Value(tmpIDX_LOCAL)
                                        tmprlt = 0
                                    End If
                                ElseIf UCase(Trim(pFieldName_Operation)) = "CUSTTYPE" Then
                                    ' CUSTTYPE needs the output field on the global feature;
                                    ' without it, or without a CUSTOPNAME, tmprlt stays -1 and the
                                    ' parameter is reported as failed.
                                    tmpIDX = pFeatureNew.Class.FindField(pFieldname_DrainArea)
                                    tmprlt = -1
                                    If tmpIDX <> -1 Then
                                        If Trim(pFieldName_CustOpName) = "" Then
                                            If updatemsg = "" Then
                                                updatemsg = "Custom operation CUSTOPNAME not defined in the XML for the parameter " & _
                                                pFieldname_DrainArea & ". This parameter will not be computed."
                                            Else
                                                updatemsg = updatemsg & vbNewLine & "Custom operation CUSTOPNAME not defined in the XML for the parameter " & _
                                                pFieldname_DrainArea & ". This parameter will not be computed."
                                            End If
                                        Else
                                            Try
                                                ' Creation errors are swallowed here so the
                                                ' name-rewriting retry below can run.
                                                pWshParamOp = ApConfigBasic.TryToCreateObject(pFieldName_CustOpName)
                                            Catch ex As Exception
                                                pWshParamOp = Nothing
                                            End Try

                                            If pWshParamOp Is Nothing Then
                                                Try
                                                    ' For example, a CUSTOPNAME of WshpTools9.MyOp is
                                                    ' uppercased and rewritten to
                                                    ' ESRI.PRIREFEN.WshpTools.MYOP before the second
                                                    ' attempt; the rewritten name is also the one shown
                                                    ' if that attempt fails.
                                                    If UCase(pFieldName_CustOpName).Contains("WSHPTOOLS9") Then
                                                        'Try a second chance to create the object. It is needed when the XML has been written using TTypes as "UCase(strTTypeRaw).Contains("WSHPTOOLS9")"
                                                        'It will fail for ArcGIS 9.3 and above if the TType is written using "UCase(strTTypeNew).Contains("ESRI.PRIREFEN.WSHPTOOLS")"
                                                        pFieldName_CustOpName = Replace(UCase(pFieldName_CustOpName), "WSHPTOOLS9", "ESRI.PRIREFEN.WshpTools")
                                                        pWshParamOp = ApConfigBasic.TryToCreateObject(pFieldName_CustOpName)
                                                    End If
                                                Catch ex As Exception
                                                    pWshParamOp = Nothing
                                                End Try
                                            End If

                                            If pWshParamOp Is Nothing Then
                                                If updatemsg = "" Then
                                                    updatemsg = "Custom operation " & pFieldName_CustOpName & " used to compute parameter " & _
                                                    pFieldname_DrainArea & " not found. This parameter will not be computed."
                                                Else
                                                    updatemsg = updatemsg & vbNewLine & "Custom operation " & pFieldName_CustOpName & " used to compute parameter " & _
                                                    pFieldname_DrainArea & " not found. This parameter will not be computed."
                                                End If
                                            Else
                                                With pWshParamOp
                                                    ' The custom object receives only the ApField and
                                                    ' the supporting data, with the upstream polygons
                                                    ' under RELATEDHUCSDCOL. Its return value becomes
                                                    ' tmprlt, and the result is then read from
                                                    ' papfield.Value.
                                                    tmprlt = .GetGlobalParameter(papfield, Nothing, Nothing, Nothing, dSupportingData)
                                                    ' The CONVERSION entry is read from the field's
                                                    ' additional parameters with ";" and "=" as
                                                    ' delimiters; tmpStrErrorMsg holds this expression,
                                                    ' not an error text.
                                                    tmpStrErrorMsg = papfield.GetAdditionalParams("", ";", "=", False).GetValueString("CONVERSION", "")
                                                    If Not Trim(tmpStrErrorMsg) = "" Then
                                                        'Added 20150116, compute the conversion expression for computing the parameter. For instance, convert meter to miles.
                                                        tmpExpression = papfield.Value
                                                        If tmpExpression Is Nothing Then tmpExpression = ""
                                                        tmpExpression = Replace(tmpExpression, ",", ".") 'Avoid reading commas as decimal separator
                                                        ' The whole expression is uppercased, and every
                                                        ' occurrence of the tag name is replaced by the
                                                        ' computed value, including occurrences inside
                                                        ' longer words. With tag DRNAREA, value 2,5 and
                                                        ' CONVERSION drnarea*0.3861, the text becomes
                                                        ' 2.5*0.3861.
                                                        tmpStrErrorMsg = Replace(UCase(tmpStrErrorMsg), UCase(papfield.TagName), tmpExpression)
                                                        Try
                                                            ' The expression is evaluated through the late-bound
                                                            ' MSScriptControl COM object, which must be
                                                            ' registered on the machine; if creation fails,
                                                            ' control goes to the catch below and the no-data
                                                            ' value is used.
                                                            Dim results = CreateObject("MSScriptControl.ScriptControl")
                                                            ' Until the evaluation ends, any exception that reaches the outer
                                                            ' handler is reported as an error in this conversion
                                                            ' expression, with the expression text, rather than
                                                            ' as a general failure.
                                                            executorcode = 5
                                                            results.Language = "VBScript"
                                                            ' Eval returns the VBScript result, so 2.5*0.3861
                                                            ' yields 0.96525, which becomes the parameter value.
                                                            tmpvalue = results.Eval(tmpStrErrorMsg)
                                                            papfield.Value = tmpvalue
                                                        Catch ex As Exception
                                                            ' -99999 is the no-data value used when VBScript
                                                            ' evaluation fails and no Python fallback script
                                                            ' exists.
                                                            tmpvalue = CStr(-99999) 'NoDataValue
                                                            ' If pyeval.py exists in the application folder, the
                                                            ' expression is lowercased and passed on its command
                                                            ' line through the interpreter at the fixed path;
                                                            ' whatever runPython returns becomes the parameter
                                                            ' value.
                                                            If System.IO.File.Exists(ApConfig.AppPath & "pyeval.py") Then
                                                                Dim strPyFile As String
                                                                strPyFile = """" & ApConfig.AppPath & "pyeval.py"""
                                                                tmpvalue = ApConfigWSHP.runPython("C:\Python27\ArcGIS10.5\Pythonw.exe", strPyFile & " " & LCase(tmpStrErrorMsg))
                                                                papfield.Value = tmpvalue
                                                            Else
                                                                papfield.Value = tmpvalue
                                                            End If

                                                        End Try
                                                        executorcode = 0
                                                    End If
                                                    ' Concatenating with an empty string turns Nothing
                                                    ' into empty text, so an empty or missing result
                                                    ' leaves the output field unchanged rather than
                                                    ' clearing it.
                                                    If Not Trim(papfield.Value & "") = "" Then
                                                        pFeatureNew.Value(tmpIDX) = papfield.Value
                                                    End If
                                                End With
                                            End If
                                        End If
                                    End If
                                Else
                                    ' For a plain parameter, one call aggregates INPUTFIELD from
                                    ' the upstream polygons into OUTPUTFIELD using the weight and
                                    ' operation; strApFields is cleared first, and its content
                                    ' after the call is appended to any failure message.
                                    If boolRequiredParams = False Then
                                        strApFields = ""
                                        tmprlt = ApConfigWSHP.GetGlobalParameter(colRelatedHUCs2, pFeatureNewLocal, pFeatureNew, pFieldName_hsg, pFieldname_DrainArea, pFieldName_Area, pFieldName_Operation, False, strApFields)
                                    Else
                                        ' For a derived parameter, each derived field is
                                        ' aggregated into itself, with its name as both input and
                                        ' output, and tmprlt keeps only the status of the last
                                        ' call.
                                        For Each pApFieldTmp In pApFields_Derived.Values
                                            tmprlt = ApConfigWSHP.GetGlobalParameter(colRelatedHUCs2, pFeatureNewLocal, pFeatureNew, pApFieldTmp.Name, pApFieldTmp.Name, pFieldName_Area, pFieldName_Operation, False, "")
                                        Next
                                    End If
                                End If

                                ' On success the global feature is stored immediately, so each
                                ' parameter is persisted before the next one is computed.
                                If tmprlt = 0 Then
                                    pFeatureNew.Store()
                                    colROIds.Add(papfield.TagName, papfield.TagName)

                                    ' The stored value is read back into the ApField so callers
                                    ' see what was written; if the output field does not exist,
                                    ' the ApField keeps whatever the computation left in it.
                                    tmpIDX = pFeatureNew.Class.FindField(pFieldname_DrainArea)
                                    If Not tmpIDX = -1 Then
                                        papfield.Value = pFeatureNew.Value(tmpIDX)
                                    End If
                                Else
                                    ' On failure the parameter value is cleared, so callers see an
                                    ' empty value for a parameter that was not computed.
                                    If Not papfield Is Nothing Then
                                        papfield.Value = ""
                                    End If
                                    If updatemsg = "" Then
                                        updatemsg = "Computation of parameter " & pFieldname_DrainArea & " failed during the global aggregation. Check that all the fields used for the aggregation exist and are populated."
                                    Else
                                        updatemsg = updatemsg & vbNewLine & "Computation of parameter " & pFieldname_DrainArea & " failed during the global aggregation. Check that all the fields used for the aggregation exist and are populated."
                                    End If
                                    ' The weighting note is appended on every failure, whatever
                                    ' the operation.
                                    updatemsg = updatemsg & vbNewLine & "Note: If you are performing a weighted average, you need to also select the parameter used as weight (e.g. AREA2MI)."
                                    If Not strApFields = "" Then
                                        updatemsg = updatemsg & vbNewLine & strApFields
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' This second pass warns about each required parameter whose tag name was never
                ' added to colAggregatedParams, meaning it had no Parameter entry in the XML.
                For Each papfield As ApField In cApFields.Values
                    If papfield.Required Then
                        ' GetValueString returns the given default for a missing key, which is how
                        ' an absent entry is detected.
                        If colAggregatedParams.GetValueString(papfield.TagName, "") = "" Then
                            'raise an error telling the user the parameter has not been computed since it has not been included in the XML file.
                            If updatemsg = "" Then
                                updatemsg = "Parameter " & papfield.TagName & " not defined in XML for aggregation."
                            Else
                                updatemsg = updatemsg & vbNewLine & "Parameter " & papfield.TagName & " not defined in XML for aggregation."
                            End If
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
            ' Any exception sets the result to 1; the message text depends on whether a conversion
            ' expression was being evaluated.
            defaultcode = 1
            If executorcode = 5 Then
                If updatemsg = "" Then
                    updatemsg = "Error when evaluating conversion expression " & tmpStrErrorMsg & "."
                Else
                    updatemsg = updatemsg & vbNewLine & "Error when evaluating conversion expression " & tmpStrErrorMsg & "."
                End If
            Else
                If updatemsg = "" Then
                    updatemsg = "ComputeGlobalParameters:" & Err.Description & "."
                Else
                    updatemsg = updatemsg & vbNewLine & "ComputeGlobalParameters:" & Err.Description & "."
                End If
            End If

        Finally
            ' Releases the cursor if an exception occurred between the search and the early
            ' release above.
            If Not pFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
        End Try

        ' The return code stays 0 even when updatemsg holds warnings about missing fields or
        ' failed parameters, so callers must inspect updatemsg to see them.
        Return defaultcode

    End Function

End Class
