' Computes the sinuosity of a stream reach for a parameter field. The reach's length along a line
' feature is divided by the straight distance between two fractional positions on that line.
' Evaluate and GetGlobalParameter both take the line stored under "LFEATURE" and pass it to
' ComputeSinuousity, which writes the result into the field's Value and returns 0 or 1. The
' message text under "MSG" in the supporting data is read first and written back at the end, so
' messages from earlier operations are carried forward.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' The GUID matches the ClassId constant below and, with the ProgId, identifies the class to COM.
''' </summary>
<Guid("7c076901-ffec-432b-8130-eacab62bb6a9")> _
<ProgId("ESRI.PRIREFEN.WSHPTools.SinuosityLineOp")> _
Public Class SinuosityLineOp
    Implements IWSHParamOp

    Private pApProgmgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr

#Region "ComRegion"
    ' ComClass Attribute requires parameters, ClassID, InterfaceID, and Events Values.
    ' NOTE:        You should use the new CoGuid utility to create your ClassId/InterfaceId
    ' Sample use:          CoGuid -NC 10
    '
    Public Const ClassId As String = "7c076901-ffec-432b-8130-eacab62bb6a9"
    Public Const InterfaceId As String = "d4566a7d-106e-46a5-98fd-b2e8a3484d3e"
    Public Const EventsId As String = "ea6dac96-da56-4118-b292-f7a4a68bf127"
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Expects the stream line under "LFEATURE" in the supporting data. Returns 0 on success and 1
    ''' when the computation fails or a setting is out of range.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Try
            Evaluate = 0

            ' If dSupportingData is Nothing this raises, and Evaluate returns 1 without touching
            ' "MSG"; failures inside ComputeSinuousity are reported there instead.
            Dim pLineFeature As IFeature = dSupportingData.GetValue("LFEATURE")
            Evaluate = ComputeSinuousity(pApField, pLineFeature, dSupportingData)

        Catch ex As Exception
            Return 1
        End Try
    End Function

    Public Function GetGlobalParameter(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Try
            GetGlobalParameter = 0

            Dim pLineFeature As IFeature = dSupportingData.GetValue("LFEATURE")
            GetGlobalParameter = ComputeSinuousity(pApField, pLineFeature, dSupportingData)

        Catch ex As Exception
            GetGlobalParameter = 1
        End Try
    End Function

    ''' <summary>
    ''' dSupportingData is late-bound as Object, so GetValueString and SetValue are resolved at run
    ''' time. Returns 0 whenever a value is written, -9999 included, and 1 on a bad ratio or an
    ''' exception.
    ''' </summary>
    Private Function ComputeSinuousity(ByRef pApField As ESRI.PRIREFEN.ApFramework.ApField, ByRef pLineFeature As ESRI.ArcGIS.Geodatabase.IFeature, ByRef dSupportingData As Object) As Short
        Dim sMessageText, sCheck As String
        Dim pPoint1, pPoint2 As IPoint
        Dim pLine As ICurve
        Dim pFeatureCursor As IFeatureCursor
        Dim dReachLength As Double
        Dim dSinuosity As Double
        Dim dStraightLength As Double
        Dim dDownPoint As Double
        Dim dUpPoint As Double
        Dim iHasError As Short

        Try
            ComputeSinuousity = 0
            iHasError = 0

            sMessageText = dSupportingData.GetValueString("MSG") 'Message From Previous Operation

            Dim pAddParam As dCollection = pApField.GetAdditionalParams()
            Dim sAddedParam As String

            ' Missing or non-numeric text gives 0 here and 1 for UPSTREAMPOINT, so by default the
            ' reach is the whole line.
            sAddedParam = pAddParam.GetValueString("DOWNSTREAMPOINT", "")
            If IsNumeric(sAddedParam) Then
                dDownPoint = CDbl(sAddedParam)
                If (dDownPoint < 0) Or (dDownPoint > 1) Then
                    iHasError = 1
                    sMessageText = sMessageText & vbNewLine & "DOWNSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                    ' Exit Function still runs the Finally block, so this message is stored. The
                    ' return value is 1.
                    ComputeSinuousity = 1
                    Exit Function
                End If
            Else
                dDownPoint = 0
            End If

            sAddedParam = pAddParam.GetValueString("UPSTREAMPOINT", "")
            If IsNumeric(sAddedParam) Then
                dUpPoint = CDbl(sAddedParam)
                If (dUpPoint < 0) Or (dUpPoint > 1) Then
                    iHasError = 1
                    sMessageText = sMessageText & vbNewLine & "UPSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                    ComputeSinuousity = 1
                    Exit Function
                End If
            Else
                dUpPoint = 1
            End If

            dReachLength = 0
            pLine = pLineFeature.ShapeCopy
            If Not pLine Is Nothing Then
                If pLine.IsEmpty = False Then
                    pPoint1 = New PointClass
                    ' With asRatio True, QueryPoint measures from the line's start, so 1 - ratio
                    ' turns an outlet-based ratio into a start-based one. Example: on a 1000-unit
                    ' line with DOWNSTREAMPOINT 0.2 and UPSTREAMPOINT 0.7, pPoint1 lies 300 units
                    ' from the start and pPoint2 800.
                    pLine.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - dUpPoint, True, pPoint1)

                    pPoint2 = New PointClass
                    pLine.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - dDownPoint, True, pPoint2)

                End If
            End If

            ' A Nothing or empty shape leaves the points as Nothing, so this line raises and the
            ' Catch block reports it. Only X and Y enter the distance.
            dStraightLength = Math.Sqrt((pPoint1.X - pPoint2.X) ^ 2 + (pPoint1.Y - pPoint2.Y) ^ 2)
            ' In the example this gives 1000 * |0.7 - 0.2| = 500, and a straight distance of 400
            ' yields 1.25. The absolute value allows UPSTREAMPOINT to be below DOWNSTREAMPOINT.
            dReachLength = pLine.Length * Math.Abs(dUpPoint - dDownPoint)
            If dStraightLength > 0 Then
                dSinuosity = dReachLength / dStraightLength
                pApField.Value = dSinuosity
            Else
                ' Equal ratios or coincident points give zero distance; -9999 is stored instead of
                ' dividing.
                pApField.Value = -9999
            End If

            ComputeSinuousity = 0
            Exit Function

        Catch ex As Exception
            ' The error text follows any earlier message on a new line, or stands alone when "MSG"
            ' was empty.
            ComputeSinuousity = 1
            If iHasError = 0 Then
                If sMessageText = "" Then
                    sMessageText = "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                Else
                    sMessageText = sMessageText & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else
                If sMessageText = "" Then
                    sMessageText = "Error when computing parameter " & pApField.TagName & ": " & sCheck & "."
                Else
                    sMessageText = sMessageText & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & sCheck & "."
                End If
            End If
        Finally
            ' Runs on every exit, including the early range-check exits.
            dSupportingData.SetValue(sMessageText, "MSG")

            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try
    End Function
End Class
