' Computes a watershed parameter from an equation stored under EQUATION in the field's additional
' parameters. Each method reads a numeric value for every field of the RelatedParams layer. It
' puts that value, in parentheses, in place of the parameter's tag name wherever the tag appears
' between delimiters in the equation. The resulting text is evaluated by a VBScript ScriptControl;
' if that throws, pyeval.py is run through Python when the script exists. Evaluate works on the
' local watershed using CAPFIELDS, GetGlobalParameter on the global watershed using MFEATURE.
' Failures are reported by appending text to the MSG entry of the supporting data.
Option Explicit On

Imports System
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices

''' <summary>
''' COM-registered implementation of IWSHParamOp; the three GUID constants identify its class,
''' interface and events to COM.
''' </summary>
<ProgId("ESRI.PRIREFEN.WSHPTools.DerivedParamOp"), ComClass(DerivedParamOp.ClassId, DerivedParamOp.InterfaceId, DerivedParamOp.EventsId)> _
Public Class DerivedParamOp
    Implements IWSHParamOp
    Public Const ClassId As String = "3be3b99b-521d-41c9-b445-69937127943b"
    Public Const InterfaceId As String = "1c3b745f-5bca-4fce-8469-63e2947fa71c"
    Public Const EventsId As String = "6c83d032-7d4f-4db0-94c5-8ab1dd388f0d"

''' <summary>
''' Stores the local-watershed result in pApField.Value. dSupportingData is expected to hold MSG,
''' CAPFIELDS, PARAMDELIMITER, MOID and OID. The return value is 0 on every path, so callers must
''' inspect MSG to detect failure.
''' </summary>
Public Overloads Function Evaluate(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate

    Dim pApError As New ApFramework.ApError
    Dim lRetVal As Short
    Dim lErrorCode As Short
    Dim sMsg As String
    Dim sErrorMsg As String
    Dim sEquation As String

    Try
        ' lErrorCode records the stage reached: 0 while reading inputs, 1 for a missing or
        ' non-numeric related parameter, 2 once evaluation starts. The outer Catch chooses its
        ' message from it.
        lErrorCode = 0
        lRetVal = 0
        sErrorMsg = ""
        ' Earlier messages are kept so that new errors are appended to them rather than replacing
        ' them.
        sMsg = dSupportingData.GetValueString("MSG")

        Dim dParams As New ApFramework.dCollection
        Dim sParamName As String
        Dim dValue As Double
        dParams = pApField.GetAdditionalParams

        sEquation = dParams.GetValueString("EQUATION")

        'pass in index fields
        Dim pIndexFields As ApFramework.ApFields
        pIndexFields = dSupportingData.GetValue("CAPFIELDS")
        Dim sParamDelimeter As String = dSupportingData.GetValueString("PARAMDELIMITER")
        Dim sMaxCatchOID As String = dSupportingData.GetValueString("MOID")
        Dim sOID As String = dSupportingData.GetValueString("OID")
        Dim blIsLocalCat As Boolean = False
        ' The catchment counts as local when OID differs from MOID. For example, MOID "7" and OID
        ' "3" set blIsLocalCat to True, while equal strings leave it False.
        If (Not sMaxCatchOID = sOID) Then
            blIsLocalCat = True
        End If

        If Not pApField.ApLayers Is Nothing Then
            If Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                Dim pCondiserLayer As ApFramework.ApLayer
                pCondiserLayer = pApField.ApLayers.GetApLayerByTagName("RelatedParams")
                For Each pParamField As ApFramework.ApField In pCondiserLayer.Fields.Values
                    sParamName = pParamField.TagName
                    ' A related parameter that is absent from CAPFIELDS or not numeric aborts the
                    ' computation with the "not populated" message, so a partially substituted
                    ' equation is never evaluated.
                    If Not pIndexFields.GetApFieldByTagName(sParamName) Is Nothing Then
                        If Not IsNumeric(pIndexFields.GetApFieldByTagName(sParamName).Value) Then
                            lErrorCode = 1
                            sErrorMsg = "Value of supporting parameter " & sParamName & " is not populated."
                            Throw New Exception(sErrorMsg)
                        Else
                            dValue = pIndexFields.GetApFieldByTagName(sParamName).Value
                            If blIsLocalCat Then
                                ' For a local catchment, a supporting value of -9999 becomes the
                                ' result directly: substitution and evaluation are skipped and MSG
                                ' is left untouched. Outside the local case, -9999 is substituted
                                ' like any other number.
                                If dValue = -9999 Then
                                    pApField.Value = -9999
                                    GoTo Validate
                                End If
                            End If
                        End If
                    Else
                        lErrorCode = 1
                        sErrorMsg = "Value of supporting parameter " & sParamName & " is not populated."
                        Throw New Exception(sErrorMsg)
                    End If

                    ' A parameter whose delimited tag is absent from the equation is still
                    ' validated but changes nothing. Substitutions happen in the order of the
                    ' layer's Fields.Values.
                    If InStr(1, UCase(sEquation), UCase(sParamDelimeter & sParamName & sParamDelimeter)) > 0 Then
                        ' Replace uppercases the whole equation on every substitution, so
                        ' matching ignores case and the text stays uppercase from then on.
                        ' VBScript names are case-insensitive, so Eval is unaffected. With a
                        ' delimiter of "%" and DA = 12.5, "0.5*%da%^2" becomes "0.5*(12.5)^2".
                        sEquation = Replace(UCase(sEquation), UCase(sParamDelimeter & sParamName & sParamDelimeter), "(" & dValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                    End If


                Next
            End If
        End If


        ' Declared without a type so it can hold whatever Eval or runPython returns; the
        ' comparison with -99999 below is therefore late-bound.
        Dim sResult

        ' Set before evaluation, so any later exception, including one from the Python fallback or
        ' from storing the result, is reported as an expression evaluation error.
        lErrorCode = 2
        Try
            'use math script control
            Dim expressionScript = CreateObject("MSScriptControl.ScriptControl")
            expressionScript.Language = "VBScript"
            sResult = expressionScript.Eval(sEquation)
            expressionScript = Nothing
        Catch ex As Exception
            'python work around for equations not evaluating as expected
            sResult = -99999
            ' -99999 marks failure unless pyeval.py sits in the application path. In that case
            ' runPython's output becomes the result, with the quoted script path followed by the
            ' lowercased equation as arguments.
            If System.IO.File.Exists(ApConfig.AppPath() & "pyeval.py") Then
                Dim pyexecpath As String = """" & ApConfig.AppPath() & "pyeval.py"""
                sResult = ApConfigWSHP.runPython("C:\Python27\ArcGIS10.5\Pythonw.exe", pyexecpath & " " & LCase(sEquation))
            End If

        End Try

        ' A -99999 result from either route raises no exception: the message is appended to MSG,
        ' but the value is still written to pApField.Value below.
        If sResult = -99999 Then
            ' Only the first message in MSG names the local watershed; later ones are appended on
            ' new lines without it.
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed: Error when evaluating expression " & sEquation & "."
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": Error when evaluating expression " & sEquation & "."
            End If
            dSupportingData.SetValue(sMsg, "MSG")
        End If

        pApField.Value = sResult

    Catch ex As Exception
        ' Stage 0 reports the exception's own text, stage 2 the equation as substituted so far,
        ' and stage 1 the prepared "not populated" text.
        If lErrorCode = 0 Then
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & "."
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
            End If

        ElseIf lErrorCode = 2 Then
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed: Error when evaluating expression " & sEquation & "."
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": Error when evaluating expression " & sEquation & "."
            End If
        Else
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & sErrorMsg
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & sErrorMsg
            End If
        End If

        dSupportingData.SetValue(sMsg, "MSG")
    End Try

' Reached both by falling out of the Try and by the -9999 jump; it only sets the return value,
' which is 0.
Validate:
    Evaluate = lRetVal
End Function

''' <summary>
''' Stores the global-watershed result in pApField.Value, reading related values from the MFEATURE
''' feature. dSupportingData is expected to hold MSG, MFEATURE and PARAMDELIMITER. There is no -9999
''' shortcut here, and the return value is 0 on every path.
''' </summary>
Public Overloads Function GetGlobalParameter(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As ESRI.PRIREFEN.ApFramework.dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

    Dim lRetVal As Short
    Dim lErrorCode As Short
    Dim sMsg As String
    Dim sErrorMsg As String
    Dim sEquation As String
    lErrorCode = 0
    lRetVal = 0

    Try
        Dim pApError As New ApFramework.ApError
        sMsg = dSupportingData.GetValueString("MSG")

        Dim dParams As New ApFramework.dCollection
        Dim sParamName As String
        Dim dValue As Double
        dParams = pApField.GetAdditionalParams

        sEquation = dParams.GetValueString("EQUATION")



        Dim pInFeature As ESRI.ArcGIS.Geodatabase.IFeature
        pInFeature = dSupportingData.GetValue("MFEATURE")
        Dim sParamDelimeter As String = dSupportingData.GetValueString("PARAMDELIMITER")

        If Not pApField.ApLayers Is Nothing Then
            If Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                Dim pCondiserLayer As ApFramework.ApLayer
                pCondiserLayer = pApField.ApLayers.GetApLayerByTagName("RelatedParams")
                For Each pParamField As ApFramework.ApField In pCondiserLayer.Fields.Values
                    sParamName = pParamField.TagName
                    ' The feature is searched by the related field's Name, while its TagName
                    ' serves only as the token in the equation. A value that is not numeric, null
                    ' included, raises the "not populated" error.
                    If IsNumeric(pInFeature.Value(pInFeature.Fields.FindField(pParamField.Name))) Then
                        dValue = pInFeature.Value(pInFeature.Fields.FindField(pParamField.Name))
                    Else
                        lErrorCode = 1
                        sErrorMsg = "Value of supporting parameter " & sParamName & " is not populated."
                        Throw New Exception(sErrorMsg)
                    End If

                    If InStr(1, UCase(sEquation), UCase(sParamDelimeter & sParamName & sParamDelimeter)) > 0 Then
                        ' Same substitution as in Evaluate: the whole equation is uppercased on
                        ' each replacement, so matching ignores case.
                        sEquation = Replace(UCase(sEquation), UCase(sParamDelimeter & sParamName & sParamDelimeter), "(" & dValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
                    End If

                Next
            End If
        End If

        Dim sResult


        lErrorCode = 2

        Try
            Dim expressionScript = CreateObject("MSScriptControl.ScriptControl")
            expressionScript.Language = "VBScript"
            sResult = expressionScript.Eval(sEquation)
            expressionScript = Nothing

        Catch ex As Exception
            sResult = -99999
            If System.IO.File.Exists(ApConfig.AppPath() & "pyeval.py") Then
                Dim pyexecpath As String = """" & ApConfig.AppPath() & "pyeval.py"""
                sResult = ApConfigWSHP.runPython("C:\Python27\ArcGIS10.5\Pythonw.exe", pyexecpath & " " & LCase(sEquation))
            End If

        End Try


        ' Unlike Evaluate, this message is not stored here; the SetValue after Validate writes it.
        If sResult = -99999 Then
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the global watershed: Error when evaluating expression " & sEquation & "."
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": Error when evaluating expression " & sEquation & "."
            End If
        End If

        pApField.Value = sResult

    Catch ex As Exception
        If lErrorCode = 0 Then
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the global watershed: " & ex.Message & "."
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
            End If

        ElseIf lErrorCode = 2 Then
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the global watershed: Error when evaluating expression " & sEquation & "."
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": Error when evaluating expression " & sEquation & "."
            End If
        Else
            If sMsg = "" Then
                sMsg = "Error when computing parameter " & pApField.TagName & " for the global watershed: " & sErrorMsg
            Else
                sMsg = sMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & sErrorMsg
            End If
        End If

    End Try


Validate:
    ' Every path ends here, so MSG is written once for success, the -99999 case and each Catch
    ' branch; on success it is written back unchanged.
    dSupportingData.SetValue(sMsg, "MSG")
    GetGlobalParameter = lRetVal
End Function

End Class
